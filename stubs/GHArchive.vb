' Stand-in for the host (Grasshopper's file and clipboard archive), which does not exist on Linux:
' a document saved to XML and opened again, and objects copied and pasted as new objects.
Imports System.Drawing
Imports System.Globalization
Imports System.Xml.Linq
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.Geometry

Namespace Grasshopper.Kernel
    Public NotInheritable Class GH_DocumentIO
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>Writes every object of the document to the file.</summary>
        Public Shared Sub Save(doc As GH_Document, path As String)
            ' The file gets this class's own XML layout of objects, parameters, sources, data and
            ' chunk items, not a Grasshopper archive, so Grasshopper cannot open these files and
            ' this class cannot read Grasshopper's .gh or .ghx files.
            Archive(doc.Objects).Save(path)
        End Sub

        ''' <summary>Opens a file as a new document; its objects are told the document was loaded.</summary>
        Public Shared Function Open(path As String) As GH_Document
            Dim doc As New GH_Document()
            Restore(doc, XElement.Load(path), False)
            doc.RaiseContextChanged(GH_DocumentContext.Loaded)
            Return doc
        End Function

        ''' <summary>The selected objects as an archive for the clipboard.</summary>
        Public Shared Function Copy(doc As GH_Document) As String
            ' Only the selected objects are archived, and the text goes back to the caller; the
            ' system clipboard is never touched here, whereas Grasshopper's copy puts the archive
            ' on the clipboard.
            Return Archive(doc.Objects.Where(Function(o) o.Attributes IsNot Nothing AndAlso o.Attributes.Selected).ToList()).ToString()
        End Function

        ''' <summary>Adds the copied objects as new ones: new ids, pivots moved, wires kept among themselves.</summary>
        Public Shared Function Paste(doc As GH_Document, archive As String) As List(Of IGH_DocumentObject)
            Dim added = Restore(doc, XElement.Parse(archive), True)
            doc.NewSolution(False)
            Return added
        End Function

        Private Shared Function ParamsOf(o As IGH_DocumentObject) As IEnumerable(Of KeyValuePair(Of String, IGH_Param))
            Dim c = TryCast(o, GH_Component)
            If c Is Nothing Then Return {New KeyValuePair(Of String, IGH_Param)("self", CType(o, IGH_Param))}
            Return c.Params.Input.Select(Function(p) New KeyValuePair(Of String, IGH_Param)("in", p)).
                Concat(c.Params.Output.Select(Function(p) New KeyValuePair(Of String, IGH_Param)("out", p)))
        End Function

        Private Shared Function Archive(objects As IList(Of IGH_DocumentObject)) As XElement
            Dim root As New XElement("document")
            For Each o In objects
                Dim pv = o.Attributes.Pivot
                Dim x As New XElement("object", New XAttribute("kind", o.ComponentGuid), New XAttribute("id", o.InstanceGuid),
                                      New XAttribute("nick", o.NickName), New XAttribute("x", pv.X.ToString(Inv)), New XAttribute("y", pv.Y.ToString(Inv)))
                Dim ns = TryCast(o, GH_NumberSlider)
                If ns IsNot Nothing Then
                    x.Add(New XElement("slider", New XAttribute("min", ns.Slider.Minimum), New XAttribute("max", ns.Slider.Maximum),
                                       New XAttribute("decimals", ns.Slider.DecimalPlaces), New XAttribute("value", ns.Slider.Value)))
                End If
                For Each kv In ParamsOf(o)
                    Dim p = kv.Value
                    Dim px As New XElement("param", New XAttribute("side", kv.Key), New XAttribute("type", p.ComponentGuid), New XAttribute("id", p.InstanceGuid),
                                           New XAttribute("name", p.Name), New XAttribute("nick", p.NickName), New XAttribute("desc", If(p.Description, "")),
                                           New XAttribute("optional", p.Optional), New XAttribute("access", p.Access))
                    For Each s In p.Sources : px.Add(New XElement("source", s.InstanceGuid)) : Next
                    ' Only Brep, Plane, line or polyline curve, Point, Number, Interval and
                    ' Boolean values get written; GooToXml gives Nothing for any other goo and
                    ' that value is left out, while Grasshopper writes every persistent value
                    ' through that value's own serialization.
                    For Each g In CType(p, IGH_ParamData).PersistentItems()
                        Dim d = GooToXml(g)
                        If d IsNot Nothing Then px.Add(d)
                    Next
                    x.Add(px)
                Next
                Dim chunk As New GH_Chunk()
                o.Write(chunk)
                ' Only the chunk's top-level items are written, each as invariant text tagged with
                ' its type name; ParseItem reads back Boolean, Int32 and Double and parses
                ' anything else as a Guid, while Grasshopper's chunks nest and hold many more item
                ' types.
                x.Add(New XElement("chunk", chunk.Items.Select(Function(i) New XElement("item", New XAttribute("key", i.Key),
                                                                                     New XAttribute("type", i.Value.GetType().Name), If(TypeOf i.Value Is Double, CDbl(i.Value).ToString("R", Inv), Convert.ToString(i.Value, Inv))))))
                root.Add(x)
            Next
            Return root
        End Function

        Private Shared Function Restore(doc As GH_Document, root As XElement, asCopy As Boolean) As List(Of IGH_DocumentObject)
            Dim types = ObjectTypes()
            Dim newIds As New Dictionary(Of Guid, Guid)
            Dim ids = Function(old As Guid) As Guid
                          If Not asCopy Then Return old
                          If Not newIds.ContainsKey(old) Then newIds(old) = Guid.NewGuid()
                          Return newIds(old)
                      End Function
            Dim params As New Dictionary(Of Guid, IGH_Param)
            Dim wires As New List(Of KeyValuePair(Of IGH_Param, Guid))
            Dim added As New List(Of IGH_DocumentObject)
            For Each x In root.Elements("object")
                Dim t As Type = Nothing
                If Not types.TryGetValue(Guid.Parse(x.@kind), t) Then Continue For
                Dim o = CType(Activator.CreateInstance(t), IGH_DocumentObject)
                o.InstanceGuid = ids(Guid.Parse(x.@id))
                o.NickName = x.@nick
                Dim offset = If(asCopy, 30.0F, 0.0F)
                o.Attributes.Pivot = New PointF(Single.Parse(x.@x, Inv) + offset, Single.Parse(x.@y, Inv) + offset)
                Dim sx = x.Element("slider")
                If sx IsNot Nothing Then
                    Dim sl = CType(o, GH_NumberSlider).Slider
                    sl.Minimum = Decimal.Parse(sx.@min, Inv) : sl.Maximum = Decimal.Parse(sx.@max, Inv)
                    sl.DecimalPlaces = Integer.Parse(sx.@decimals, Inv) : sl.Value = Decimal.Parse(sx.@value, Inv)
                End If
                RestoreParams(o, x, types, ids, params, wires)
                Dim chunk As New GH_Chunk()
                For Each i In x.Element("chunk").Elements("item")
                    chunk.Items(i.@key) = ParseItem(i.@type, i.Value)
                Next
                o.Read(chunk)
                doc.AddObject(o, False)
                added.Add(o)
            Next
            ' Wires from params outside the pasted or opened set are dropped.
            For Each w In wires
                Dim src As IGH_Param = Nothing
                If params.TryGetValue(ids(w.Value), src) Then w.Key.AddSource(src)
            Next
            Return added
        End Function

        ''' <summary>Gives the object the saved parameters: those that match by type and nickname are kept,
        ''' the others (a variable component's added inputs and outputs) are created.</summary>
        Private Shared Sub RestoreParams(o As IGH_DocumentObject, x As XElement, types As Dictionary(Of Guid, Type), ids As Func(Of Guid, Guid),
                                         params As Dictionary(Of Guid, IGH_Param), wires As List(Of KeyValuePair(Of IGH_Param, Guid)))
            Dim c = TryCast(o, GH_Component)
            For Each side In {"self", "in", "out"}
                Dim saved = x.Elements("param").Where(Function(e) e.@side = side).ToList()
                If saved.Count = 0 Then Continue For
                Dim list As IList(Of IGH_Param) = If(c Is Nothing, New List(Of IGH_Param) From {CType(o, IGH_Param)}, If(side = "in", c.Params.Input, c.Params.Output))
                For i = 0 To saved.Count - 1
                    Dim e = saved(i)
                    Dim p As IGH_Param = If(i < list.Count, list(i), Nothing)
                    If p Is Nothing OrElse p.ComponentGuid <> Guid.Parse(e.@type) OrElse p.NickName <> e.@nick Then
                        p = CType(Activator.CreateInstance(types(Guid.Parse(e.@type))), IGH_Param)
                        If side = "in" Then c.Params.RegisterInputParam(p, i) Else c.Params.RegisterOutputParam(p, i)
                    End If
                    p.Name = e.@name : p.NickName = e.@nick : p.Description = e.@desc
                    p.Optional = Boolean.Parse(e.@optional)
                    p.Access = CType([Enum].Parse(GetType(GH_ParamAccess), e.@access), GH_ParamAccess)
                    p.InstanceGuid = ids(Guid.Parse(e.@id))
                    params(p.InstanceGuid) = p
                    CType(p, IGH_ParamData).SetPersistentData(e.Elements("data").Select(Function(d) XmlToValue(d)).ToArray())
                    For Each s In e.Elements("source")
                        wires.Add(New KeyValuePair(Of IGH_Param, Guid)(p, Guid.Parse(s.Value)))
                    Next
                Next
                If c IsNot Nothing Then
                    While list.Count > saved.Count
                        If side = "in" Then c.Params.UnregisterInputParameter(list(list.Count - 1), True) Else c.Params.UnregisterOutputParameter(list(list.Count - 1), True)
                    End While
                End If
            Next
        End Sub

        ''' <summary>The host's component server: every object type the loaded assemblies hold, by ComponentGuid.</summary>
        Private Shared Function ObjectTypes() As Dictionary(Of Guid, Type)
            Dim r As New Dictionary(Of Guid, Type)
            For Each a In AppDomain.CurrentDomain.GetAssemblies()
                Dim ts As Type()
                Try
                    ts = a.GetTypes()
                Catch
                    Continue For
                End Try
                For Each t In ts
                    If t.IsAbstract OrElse Not GetType(GH_DocumentObject).IsAssignableFrom(t) OrElse t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
                    r(CType(Activator.CreateInstance(t), GH_DocumentObject).ComponentGuid) = t
                Next
            Next
            Return r
        End Function

        Private Shared Function Nums(ParamArray v() As Double) As String
            Return String.Join(" ", v.Select(Function(d) d.ToString("R", Inv)))
        End Function

        Private Shared Function Pts(ps As IEnumerable(Of Point3d)) As String
            Return String.Join(" ", ps.Select(Function(p) Nums(p.X, p.Y, p.Z)))
        End Function

        Private Shared Function GooToXml(g As IGH_Goo) As XElement
            Dim v As Object = Nothing
            If TypeOf g Is GH_Brep Then v = Pts(CType(g, GH_Brep).Value.Corners) : Return New XElement("data", New XAttribute("type", "Brep"), v)
            If TypeOf g Is GH_Plane Then
                Dim p = CType(g, GH_Plane).Value
                Return New XElement("data", New XAttribute("type", "Plane"), Pts({p.Origin, New Point3d(p.XAxis.X, p.XAxis.Y, p.XAxis.Z), New Point3d(p.YAxis.X, p.YAxis.Y, p.YAxis.Z)}))
            End If
            Dim sc = TryCast(If(TypeOf g Is GH_Curve, CType(g, GH_Curve).Value, Nothing), SegmentCurve)
            If sc IsNot Nothing Then Return New XElement("data", New XAttribute("type", If(TypeOf sc Is LineCurve, "Line", "Polyline")), Pts(sc.Pts))
            If TypeOf g Is GH_Point Then Return New XElement("data", New XAttribute("type", "Point"), Pts({CType(g, GH_Point).Value}))
            If TypeOf g Is GH_Number Then Return New XElement("data", New XAttribute("type", "Number"), Nums(CType(g, GH_Number).Value))
            If TypeOf g Is GH_Interval Then Return New XElement("data", New XAttribute("type", "Interval"), Nums(CType(g, GH_Interval).Value.T0, CType(g, GH_Interval).Value.T1))
            If TypeOf g Is GH_Boolean Then Return New XElement("data", New XAttribute("type", "Boolean"), CType(g, GH_Boolean).Value.ToString())
            Return Nothing
        End Function

        Private Shared Function XmlToValue(d As XElement) As Object
            If d.@type = "Boolean" Then Return Boolean.Parse(d.Value)
            Dim n = d.Value.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Double.Parse(s, Inv)).ToArray()
            Dim p = Enumerable.Range(0, n.Length \ 3).Select(Function(i) New Point3d(n(3 * i), n(3 * i + 1), n(3 * i + 2))).ToList()
            Select Case d.@type
                Case "Brep" : Return New Brep With {.Corners = p.ToArray()}
                Case "Plane" : Return New Plane(p(0), p(1) - Point3d.Origin, p(2) - Point3d.Origin)
                Case "Line" : Return New LineCurve(New Line(p(0), p(1)))
                Case "Polyline" : Return New PolylineCurve(p)
                Case "Point" : Return New Rhino.Geometry.Point(p(0))
                Case "Number" : Return n(0)
                Case Else : Return New Interval(n(0), n(1))
            End Select
        End Function

        Private Shared Function ParseItem(type As String, text As String) As Object
            Select Case type
                Case "Boolean" : Return Boolean.Parse(text)
                Case "Int32" : Return Integer.Parse(text, Inv)
                Case "Double" : Return Double.Parse(text, Inv)
                Case Else : Return Guid.Parse(text)
            End Select
        End Function
    End Class
End Namespace
