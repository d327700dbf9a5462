' Stand-in for the host (Grasshopper), which does not exist on Linux: the document and its
' solution, the number slider, the archive and the application-wide instances.
Imports System.Drawing
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Types

Namespace Grasshopper
    Public NotInheritable Class Instances
        Public Shared Property ActiveCanvas As GH_Canvas
        Public Shared Property DocumentEditor As System.Windows.Forms.Form
    End Class
End Namespace

Namespace Grasshopper.Kernel
    Public Class GH_SolutionEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub GH_SolutionEventHandler(sender As Object, e As GH_SolutionEventArgs)

    Public Class GH_Document
        Private ReadOnly _objects As New List(Of IGH_DocumentObject)
        Private Shared ReadOnly _scheduled As New List(Of KeyValuePair(Of GH_Document, GH_ScheduleDelegate))

        Public Delegate Sub GH_ScheduleDelegate(doc As GH_Document)

        Public Property SolutionState As GH_ProcessStep = GH_ProcessStep.Prepare
        ''' <summary>The names of the recorded undo points, oldest first.</summary>
        Public ReadOnly Property UndoHistory As New List(Of String)

        Public Event SolutionEnd As GH_SolutionEventHandler

        Public ReadOnly Property Objects As IList(Of IGH_DocumentObject)
            Get
                Return _objects.AsReadOnly()
            End Get
        End Property

        Private Shared Sub Attach(obj As IGH_DocumentObject, doc As GH_Document)
            CType(obj, GH_DocumentObject).Document = doc
        End Sub

        Public Function AddObject(obj As IGH_DocumentObject, update As Boolean) As Boolean
            If obj Is Nothing OrElse _objects.Contains(obj) Then Return False
            _objects.Add(obj)
            Attach(obj, Me)
            obj.AddedToDocument(Me)
            obj.ExpireSolution(update)
            Return True
        End Function

        ''' <summary>Removes an object and cuts its wires.</summary>
        Public Function RemoveObject(obj As IGH_DocumentObject, update As Boolean) As Boolean
            If Not _objects.Contains(obj) Then Return False
            obj.RemovedFromDocument(Me)
            For Each p In ParamsOf(obj)
                For Each s In p.Sources.ToArray() : p.RemoveSource(s) : Next
                For Each r In p.Recipients.ToArray() : r.RemoveSource(p) : Next
            Next
            _objects.Remove(obj)
            Attach(obj, Nothing)
            If update Then NewSolution(False)
            Return True
        End Function

        Private Shared Function ParamsOf(obj As IGH_DocumentObject) As IEnumerable(Of IGH_Param)
            Dim c = TryCast(obj, GH_Component)
            If c IsNot Nothing Then Return c.Params.Input.Concat(c.Params.Output)
            Dim p = TryCast(obj, IGH_Param)
            Return If(p Is Nothing, Enumerable.Empty(Of IGH_Param)(), {p})
        End Function

        Public Function FindObject(id As Guid, topLevelOnly As Boolean) As IGH_DocumentObject
            For Each o In _objects
                If o.InstanceGuid = id Then Return o
                If Not topLevelOnly Then
                    For Each p In ParamsOf(o)
                        If p.InstanceGuid = id Then Return p
                    Next
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>The attributes whose pick region holds the point, topmost (last drawn) first.</summary>
        Public Function FindAttribute(pt As PointF, topLevelOnly As Boolean) As IGH_Attributes
            For i = _objects.Count - 1 To 0 Step -1
                Dim att = _objects(i).Attributes
                If att Is Nothing Then Continue For
                att.PerformLayout()
                If att.IsPickRegion(pt) Then Return att
            Next
            Return Nothing
        End Function

        ''' <summary>Runs every expired object, sources before their recipients.</summary>
        Public Sub NewSolution(expireAllObjects As Boolean)
            If SolutionState = GH_ProcessStep.Process Then Return
            Dim order = SolutionOrder()
            If expireAllObjects Then
                For Each o In order : o.Expired = True : o.ClearData() : Next
            End If
            SolutionState = GH_ProcessStep.Process
            Try
                For Each o In order
                    If o.Expired AndAlso o.Document Is Me Then o.ComputeData()
                Next
            Finally
                SolutionState = GH_ProcessStep.PostProcess
            End Try
            RaiseEvent SolutionEnd(Me, New GH_SolutionEventArgs())
            If Rhino.RhinoDoc.ActiveDoc IsNot Nothing Then Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
            If Instances.ActiveCanvas IsNot Nothing Then Instances.ActiveCanvas.Invalidate()
        End Sub

        Private Function SolutionOrder() As List(Of GH_ActiveObject)
            Dim order As New List(Of GH_ActiveObject)
            Dim seen As New HashSet(Of GH_ActiveObject)
            Dim visit As Action(Of GH_ActiveObject) = Nothing
            visit = Sub(o)
                        If Not seen.Add(o) Then Return
                        For Each u In o.UpstreamObjects() : visit(u) : Next
                        order.Add(o)
                    End Sub
            For Each o In _objects.OfType(Of GH_ActiveObject)()
                visit(o)
            Next
            Return order
        End Function

        ''' <summary>Asks for a solution at the host's next idle.</summary>
        Public Sub ScheduleSolution(delay As Integer, callback As GH_ScheduleDelegate)
            ' The delay argument is ignored here: the document and callback only wait in a shared
            ' queue until RunScheduledSolutions is called, whereas Grasshopper starts the
            ' scheduled solution by itself once about delay milliseconds have passed.
            _scheduled.Add(New KeyValuePair(Of GH_Document, GH_ScheduleDelegate)(Me, callback))
        End Sub

        ''' <summary>
        ''' This stands in for the host's idle timer. Each queued callback runs first, in the order
        ''' it was queued. Then each document that scheduled gets exactly one NewSolution, however
        ''' many times it scheduled.
        ''' </summary>
        Friend Shared Sub RunScheduledSolutions()
            Dim due = _scheduled.ToList()
            _scheduled.Clear()
            For Each d In due
                If d.Value IsNot Nothing Then d.Value.Invoke(d.Key)
            Next
            For Each doc In due.Select(Function(d) d.Key).Distinct()
                doc.NewSolution(False)
            Next
        End Sub

        ''' <summary>Host side: tells every object that the document's context changed.</summary>
        Public Sub RaiseContextChanged(context As GH_DocumentContext)
            For Each o In _objects.ToArray()
                o.DocumentContextChanged(Me, context)
            Next
        End Sub
    End Class
End Namespace

Namespace Grasshopper.Kernel.Special
    ''' <summary>A number slider: a parameter whose value the user drags on the canvas.</summary>
    Public Class GH_NumberSlider
        Inherits GH_Param(Of GH_Number)

        Public ReadOnly Property Slider As New GH_SliderBase

        Public Sub New()
            MyBase.New("Number Slider", "Slider", "Numeric slider for single values")
            AddHandler Slider.ValueChanged, Sub(s, e) ExpireSolution(True)
        End Sub

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("57da07bd-ecab-415d-9d86-af36d7073abc")
            End Get
        End Property

        Public Overrides Sub CreateAttributes()
            m_attributes = New Attributes.GH_NumberSliderAttributes(Me)
        End Sub

        Public ReadOnly Property CurrentValue As Decimal
            Get
                Return Slider.Value
            End Get
        End Property

        ''' <summary>Moves the slider (clamped to its range); a change expires the solution.</summary>
        Public Function SetSliderValue(value As Decimal) As Boolean
            Slider.Value = value
            Return True
        End Function

        Friend Overrides Sub CollectData()
            Data.Clear()
            Data.Append(New GH_Number(CDbl(CurrentValue)))
        End Sub
    End Class
End Namespace

Namespace Grasshopper.GUI.Base
    Public Class GH_SliderEventArgs
        Inherits EventArgs
        Public ReadOnly Property Slider As GH_SliderBase
        Public Sub New(slider As GH_SliderBase)
            Me.Slider = slider
        End Sub
    End Class

    Public Delegate Sub GH_SliderEventHandler(sender As Object, e As GH_SliderEventArgs)

    Public Class GH_SliderBase
        Private _value As Decimal
        Public Property Minimum As Decimal = 0D
        Public Property Maximum As Decimal = 1D
        Public Property DecimalPlaces As Integer = 3

        Public Event ValueChanged As GH_SliderEventHandler

        ''' <summary>The value, rounded to DecimalPlaces and clamped to the range; a change raises ValueChanged.</summary>
        Public Property Value As Decimal
            Get
                Return _value
            End Get
            Set(v As Decimal)
                v = Math.Round(Math.Max(Minimum, Math.Min(Maximum, v)), DecimalPlaces)
                If v = _value Then Return
                _value = v
                RaiseEvent ValueChanged(Me, New GH_SliderEventArgs(Me))
            End Set
        End Property
    End Class
End Namespace

Namespace GH_IO.Serialization
    Public Interface GH_IWriter
        Sub SetBoolean(itemName As String, itemValue As Boolean)
        Sub SetInt32(itemName As String, itemValue As Integer)
        Sub SetDouble(itemName As String, itemValue As Double)
        Sub SetGuid(itemName As String, itemValue As Guid)
        Sub SetGuid(itemName As String, itemIndex As Integer, itemValue As Guid)
    End Interface

    Public Interface GH_IReader
        Function TryGetBoolean(itemName As String, ByRef value As Boolean) As Boolean
        Function TryGetInt32(itemName As String, ByRef value As Integer) As Boolean
        Function TryGetDouble(itemName As String, ByRef value As Double) As Boolean
        Function TryGetGuid(itemName As String, ByRef value As Guid) As Boolean
        Function TryGetGuid(itemName As String, itemIndex As Integer, ByRef value As Guid) As Boolean
    End Interface

    ''' <summary>A chunk of named, typed items; a missing item leaves the value alone.</summary>
    Public Class GH_Chunk
        Implements GH_IWriter, GH_IReader
        Public ReadOnly Property Items As New Dictionary(Of String, Object)

        Private Shared Function Key(name As String, index As Integer) As String
            Return If(index < 0, name, name & "#" & index.ToString(Globalization.CultureInfo.InvariantCulture))
        End Function

        Private Function TryGet(Of T)(name As String, index As Integer, ByRef value As T) As Boolean
            Dim o As Object = Nothing
            If Not Items.TryGetValue(Key(name, index), o) OrElse Not TypeOf o Is T Then Return False
            value = CType(o, T)
            Return True
        End Function

        Public Sub SetBoolean(itemName As String, itemValue As Boolean) Implements GH_IWriter.SetBoolean
            Items(Key(itemName, -1)) = itemValue
        End Sub
        Public Sub SetInt32(itemName As String, itemValue As Integer) Implements GH_IWriter.SetInt32
            Items(Key(itemName, -1)) = itemValue
        End Sub
        Public Sub SetDouble(itemName As String, itemValue As Double) Implements GH_IWriter.SetDouble
            Items(Key(itemName, -1)) = itemValue
        End Sub
        Public Sub SetGuid(itemName As String, itemValue As Guid) Implements GH_IWriter.SetGuid
            Items(Key(itemName, -1)) = itemValue
        End Sub
        Public Sub SetGuid(itemName As String, itemIndex As Integer, itemValue As Guid) Implements GH_IWriter.SetGuid
            Items(Key(itemName, itemIndex)) = itemValue
        End Sub

        Public Function TryGetBoolean(itemName As String, ByRef value As Boolean) As Boolean Implements GH_IReader.TryGetBoolean
            Return TryGet(itemName, -1, value)
        End Function
        Public Function TryGetInt32(itemName As String, ByRef value As Integer) As Boolean Implements GH_IReader.TryGetInt32
            Return TryGet(itemName, -1, value)
        End Function
        Public Function TryGetDouble(itemName As String, ByRef value As Double) As Boolean Implements GH_IReader.TryGetDouble
            Return TryGet(itemName, -1, value)
        End Function
        Public Function TryGetGuid(itemName As String, ByRef value As Guid) As Boolean Implements GH_IReader.TryGetGuid
            Return TryGet(itemName, -1, value)
        End Function
        Public Function TryGetGuid(itemName As String, itemIndex As Integer, ByRef value As Guid) As Boolean Implements GH_IReader.TryGetGuid
            Return TryGet(itemName, itemIndex, value)
        End Function
    End Class
End Namespace
