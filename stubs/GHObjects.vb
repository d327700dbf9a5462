' Stand-in for the host (Grasshopper), which does not exist on Linux: document objects, components,
' parameters, the parameter server, data access and the assembly info the host reads.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel
    Public Enum GH_ParamAccess
        item
        list
        tree
    End Enum

    Public Enum GH_RuntimeMessageLevel
        Blank
        Remark
        Warning
        [Error]
    End Enum

    Public Enum GH_DocumentContext
        Unknown
        None
        Loaded
        Unloaded
        Open
        Close
        Lock
        Unlock
    End Enum

    Public Enum GH_ProcessStep
        Prepare
        PreProcess
        Process
        PostProcess
    End Enum

    Public Enum GH_ParameterSide
        Input
        Output
    End Enum

    Public Class GH_SolutionExpiredEventArgs
        Inherits EventArgs
        Public ReadOnly Property Recompute As Boolean
        Public Sub New(recompute As Boolean)
            Me.Recompute = recompute
        End Sub
    End Class

    Public Delegate Sub SolutionExpiredEventHandler(sender As IGH_DocumentObject, e As GH_SolutionExpiredEventArgs)

    Public Interface IGH_DocumentObject
        Property InstanceGuid As Guid
        Property Name As String
        Property NickName As String
        Property Attributes As IGH_Attributes
        ReadOnly Property ComponentGuid As Guid
        Function OnPingDocument() As GH_Document
        Sub ExpireSolution(recompute As Boolean)
        Sub AddedToDocument(document As GH_Document)
        Sub RemovedFromDocument(document As GH_Document)
        Sub DocumentContextChanged(document As GH_Document, context As GH_DocumentContext)
        Function AppendMenuItems(menu As ToolStripDropDown) As Boolean
        Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
    End Interface

    Public MustInherit Class GH_DocumentObject
        Implements IGH_DocumentObject

        Protected Friend m_attributes As IGH_Attributes
        Private _document As GH_Document

        Friend Overridable Property Document As GH_Document
            Get
                Return _document
            End Get
            Set(value As GH_Document)
                _document = value
            End Set
        End Property

        Public Property InstanceGuid As Guid = Guid.NewGuid() Implements IGH_DocumentObject.InstanceGuid
        Public Property Name As String Implements IGH_DocumentObject.Name
        Public Property NickName As String Implements IGH_DocumentObject.NickName
        Public Property Description As String
        Public Property Category As String
        Public Property SubCategory As String

        Protected Sub New(name As String, nickname As String, description As String, category As String, subCategory As String)
            Me.Name = name : Me.NickName = nickname : Me.Description = description
            Me.Category = category : Me.SubCategory = subCategory
        End Sub

        Public MustOverride ReadOnly Property ComponentGuid As Guid Implements IGH_DocumentObject.ComponentGuid

        Protected Overridable ReadOnly Property Icon As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>The icon the canvas and the toolbar show.</summary>
        Public ReadOnly Property Icon_24x24 As Bitmap
            Get
                Return Icon
            End Get
        End Property

        Public Property Attributes As IGH_Attributes Implements IGH_DocumentObject.Attributes
            Get
                Return m_attributes
            End Get
            Set(value As IGH_Attributes)
                m_attributes = value
            End Set
        End Property

        Public MustOverride Sub CreateAttributes()

        Public Function OnPingDocument() As GH_Document Implements IGH_DocumentObject.OnPingDocument
            Return Document
        End Function

        Public MustOverride Sub ExpireSolution(recompute As Boolean) Implements IGH_DocumentObject.ExpireSolution

        Public Overridable Sub AddedToDocument(document As GH_Document) Implements IGH_DocumentObject.AddedToDocument
        End Sub

        Public Overridable Sub RemovedFromDocument(document As GH_Document) Implements IGH_DocumentObject.RemovedFromDocument
        End Sub

        Public Overridable Sub DocumentContextChanged(document As GH_Document, context As GH_DocumentContext) Implements IGH_DocumentObject.DocumentContextChanged
        End Sub

        ''' <summary>Records an undo point under the given name in the document's history.</summary>
        Public Function RecordUndoEvent(name As String) As Guid
            If Document IsNot Nothing Then Document.UndoHistory.Add(name)
            Return Guid.NewGuid()
        End Function

        Public Overridable Function AppendMenuItems(menu As ToolStripDropDown) As Boolean Implements IGH_DocumentObject.AppendMenuItems
            Menu_AppendItem(menu, NickName).Enabled = False
            Return True
        End Function

        ''' <summary>
        ''' Writes nothing and reports success, unlike Grasshopper, where a document object stores
        ''' its instance ID and names here. Read likewise reads nothing, so no state of this object
        ''' is stored or restored.
        ''' </summary>
        Public Overridable Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements IGH_DocumentObject.Write
            Return True
        End Function

        Public Overridable Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements IGH_DocumentObject.Read
            Return True
        End Function

        Public Shared Function Menu_AppendItem(menu As ToolStrip, text As String) As ToolStripMenuItem
            Return Menu_AppendItem(menu, text, Nothing, True, False)
        End Function

        Public Shared Function Menu_AppendItem(menu As ToolStrip, text As String, click As EventHandler) As ToolStripMenuItem
            Return Menu_AppendItem(menu, text, click, True, False)
        End Function

        Public Shared Function Menu_AppendItem(menu As ToolStrip, text As String, click As EventHandler, enabled As Boolean) As ToolStripMenuItem
            Return Menu_AppendItem(menu, text, click, enabled, False)
        End Function

        Public Shared Function Menu_AppendItem(menu As ToolStrip, text As String, click As EventHandler, enabled As Boolean, checked As Boolean) As ToolStripMenuItem
            Dim item As New ToolStripMenuItem(text) With {.Enabled = enabled, .Checked = checked}
            If click IsNot Nothing Then AddHandler item.Click, click
            menu.Items.Add(item)
            Return item
        End Function

        Public Shared Sub Menu_AppendSeparator(menu As ToolStrip)
            menu.Items.Add(New ToolStripSeparator())
        End Sub
    End Class

    ''' <summary>An object that takes part in solutions: it expires, recomputes and reports messages.</summary>
    Public MustInherit Class GH_ActiveObject
        Inherits GH_DocumentObject

        Private ReadOnly _messages As New List(Of KeyValuePair(Of GH_RuntimeMessageLevel, String))
        Friend Expired As Boolean = True

        Public Property Locked As Boolean

        Public Event SolutionExpired As SolutionExpiredEventHandler

        Protected Sub New(name As String, nickname As String, description As String, category As String, subCategory As String)
            MyBase.New(name, nickname, description, category, subCategory)
        End Sub

        Public Sub AddRuntimeMessage(level As GH_RuntimeMessageLevel, text As String)
            _messages.Add(New KeyValuePair(Of GH_RuntimeMessageLevel, String)(level, text))
        End Sub

        ''' <summary>Host side: the messages of the given level, oldest first.</summary>
        Public Function RuntimeMessages(level As GH_RuntimeMessageLevel) As IList(Of String)
            Return _messages.Where(Function(m) m.Key = level).Select(Function(m) m.Value).ToList()
        End Function

        Public Sub ClearRuntimeMessages()
            _messages.Clear()
        End Sub

        ''' <summary>Marks this object and everything downstream expired; with recompute, starts a solution.</summary>
        Public Overrides Sub ExpireSolution(recompute As Boolean)
            ExpireDownstream(New HashSet(Of GH_ActiveObject))
            If recompute AndAlso Document IsNot Nothing Then Document.NewSolution(False)
        End Sub

        Friend Sub ExpireDownstream(seen As HashSet(Of GH_ActiveObject))
            If Not seen.Add(Me) Then Return
            Expired = True
            ClearData()
            RaiseEvent SolutionExpired(Me, New GH_SolutionExpiredEventArgs(False))
            For Each r In DownstreamObjects()
                r.ExpireDownstream(seen)
            Next
        End Sub

        Friend MustOverride Sub ClearData()
        ''' <summary>The top-level objects fed by this object's outputs.</summary>
        Friend MustOverride Function DownstreamObjects() As IEnumerable(Of GH_ActiveObject)
        ''' <summary>The top-level objects feeding this object's inputs.</summary>
        Friend MustOverride Function UpstreamObjects() As IEnumerable(Of GH_ActiveObject)
        Friend MustOverride Sub ComputeData()
    End Class

    ''' <summary>What the host's solution needs from every parameter, whatever its data type.</summary>
    Friend Interface IGH_ParamData
        Property Owner As GH_Component
        Sub CollectData()
        Sub AppendOutput(value As Object)
        Function PersistentItems() As List(Of IGH_Goo)
        Sub SetPersistentData(ParamArray values() As Object)
    End Interface

    Friend Module ParamTree
        ''' <summary>The top-level object a parameter belongs to: its component, or itself.</summary>
        Friend Function TopLevel(p As IGH_Param) As GH_ActiveObject
            Return If(CType(p, IGH_ParamData).Owner, CType(p, GH_ActiveObject))
        End Function
    End Module

    Public Interface IGH_Param
        Inherits IGH_DocumentObject
        Property Description As String
        Property [Optional] As Boolean
        Property Access As GH_ParamAccess
        ReadOnly Property SourceCount As Integer
        ReadOnly Property Sources As IList(Of IGH_Param)
        ReadOnly Property Recipients As IList(Of IGH_Param)
        ReadOnly Property VolatileData As IGH_Structure
        ReadOnly Property VolatileDataCount As Integer
        Sub AddSource(source As IGH_Param)
        Sub RemoveSource(source As IGH_Param)
    End Interface

    Public MustInherit Class GH_Param(Of T As IGH_Goo)
        Inherits GH_ActiveObject
        Implements IGH_Param, IGH_ParamData

        Private ReadOnly _sources As New List(Of IGH_Param)
        Private ReadOnly _recipients As New List(Of IGH_Param)
        Friend ReadOnly Data As New GH_Structure(Of T)
        ''' <summary>The values the user set on this parameter, used while nothing is wired in.</summary>
        Public ReadOnly Property PersistentData As New GH_Structure(Of T)
        ''' <summary>The component this parameter belongs to; Nothing for a parameter on its own.</summary>
        Friend Property Owner As GH_Component Implements IGH_ParamData.Owner

        Friend Overrides Property Document As GH_Document
            Get
                Return If(Owner IsNot Nothing, Owner.Document, MyBase.Document)
            End Get
            Set(value As GH_Document)
                MyBase.Document = value
            End Set
        End Property

        Public Property [Optional] As Boolean Implements IGH_Param.Optional
        Public Property Access As GH_ParamAccess = GH_ParamAccess.item Implements IGH_Param.Access

        Protected Sub New(name As String, nickname As String, description As String)
            MyBase.New(name, nickname, description, "Params", "Primitive")
            CreateAttributes()
        End Sub

        Public Overrides Sub CreateAttributes()
            m_attributes = New Attributes.GH_FloatingParamAttributes(Me)
        End Sub

        Private Property Description1 As String Implements IGH_Param.Description
            Get
                Return Description
            End Get
            Set(value As String)
                Description = value
            End Set
        End Property

        Public ReadOnly Property SourceCount As Integer Implements IGH_Param.SourceCount
            Get
                Return _sources.Count
            End Get
        End Property

        Public ReadOnly Property Sources As IList(Of IGH_Param) Implements IGH_Param.Sources
            Get
                Return _sources
            End Get
        End Property

        Public ReadOnly Property Recipients As IList(Of IGH_Param) Implements IGH_Param.Recipients
            Get
                Return _recipients
            End Get
        End Property

        Public ReadOnly Property VolatileData As IGH_Structure Implements IGH_Param.VolatileData
            Get
                Return Data
            End Get
        End Property

        Public ReadOnly Property VolatileDataCount As Integer Implements IGH_Param.VolatileDataCount
            Get
                Return Data.DataCount
            End Get
        End Property

        ''' <summary>Wires source's output into this parameter.</summary>
        Public Sub AddSource(source As IGH_Param) Implements IGH_Param.AddSource
            If source Is Nothing OrElse _sources.Contains(source) Then Return
            _sources.Add(source)
            source.Recipients.Add(Me)
            ExpireSolution(False)
        End Sub

        Public Sub RemoveSource(source As IGH_Param) Implements IGH_Param.RemoveSource
            If _sources.Remove(source) Then
                source.Recipients.Remove(Me)
                ExpireSolution(False)
            End If
        End Sub

        ''' <summary>Host side: replaces the persistent data with the given values, converted to goo.</summary>
        Public Sub SetPersistentData(ParamArray values() As Object) Implements IGH_ParamData.SetPersistentData
            PersistentData.Clear()
            For Each v In values
                Dim g = ToGoo(v)
                If g IsNot Nothing Then PersistentData.Append(g)
            Next
            ExpireSolution(False)
        End Sub

        ''' <summary>Converts incoming data to this parameter's goo type; Nothing when it cannot.</summary>
        Protected Overridable Function ToGoo(value As Object) As T
            If TypeOf value Is T Then Return CType(value, T)
            Dim g = CType(Activator.CreateInstance(GetType(T)), T)
            If g.CastFrom(If(GH_Convert.ToGoo(value), value)) Then Return g
            Return Nothing
        End Function

        Friend Overrides Sub ClearData()
            Data.Clear()
        End Sub

        Friend Function PersistentItems() As List(Of IGH_Goo) Implements IGH_ParamData.PersistentItems
            Return PersistentData.AllData(True).ToList()
        End Function

        ''' <summary>Collects the sources' data, or the persistent data while nothing is wired in.</summary>
        Friend Overridable Sub CollectData() Implements IGH_ParamData.CollectData
            Data.Clear()
            If _sources.Count = 0 Then
                For Each g In PersistentData.Items : Data.Append(g) : Next
                Return
            End If
            For Each s In _sources
                For Each g In s.VolatileData.AllData(False)
                    Data.Append(If(g Is Nothing, Nothing, ToGoo(g)))
                Next
            Next
        End Sub

        Friend Sub AppendOutput(value As Object) Implements IGH_ParamData.AppendOutput
            Data.Append(ToGoo(value))
        End Sub

        Friend Overrides Function DownstreamObjects() As IEnumerable(Of GH_ActiveObject)
            Dim r As New List(Of GH_ActiveObject)
            If Owner Is Nothing Then
                For Each p In _recipients : r.Add(TopLevel(p)) : Next
            Else
                r.Add(Owner)
            End If
            Return r
        End Function

        Friend Overrides Function UpstreamObjects() As IEnumerable(Of GH_ActiveObject)
            Return _sources.Select(Function(s) TopLevel(s)).ToList()
        End Function

        Friend Overrides Sub ComputeData()
            CollectData()
            Expired = False
        End Sub
    End Class

    Public MustInherit Class GH_Component
        Inherits GH_ActiveObject

        Public ReadOnly Property Params As GH_ComponentParamServer
        Public Property Hidden As Boolean

        Protected Sub New(name As String, nickname As String, description As String, category As String, subCategory As String)
            MyBase.New(name, nickname, description, category, subCategory)
            Params = New GH_ComponentParamServer(Me)
            RegisterInputParams(New GH_InputParamManager(Me))
            RegisterOutputParams(New GH_OutputParamManager(Me))
            CreateAttributes()
        End Sub

        Public Overrides Sub CreateAttributes()
            m_attributes = New Attributes.GH_ComponentAttributes(Me)
        End Sub

        Protected MustOverride Sub RegisterInputParams(pManager As GH_InputParamManager)
        Protected MustOverride Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        Protected MustOverride Sub SolveInstance(DA As IGH_DataAccess)

        Protected Overridable Sub AppendAdditionalComponentMenuItems(menu As ToolStripDropDown)
        End Sub

        ''' <summary>The context menu: the component's name, Preview, then the component's own items.</summary>
        Public Overrides Function AppendMenuItems(menu As ToolStripDropDown) As Boolean
            ' Only the disabled name item and Preview come before the component's own items,
            ' unlike Grasshopper, which also lists entries such as Enabled and Bake.
            MyBase.AppendMenuItems(menu)
            Menu_AppendItem(menu, "Preview", Sub(s, e)
                                                 Hidden = Not Hidden
                                                 Rhino.RhinoDoc.ActiveDoc?.Views.Redraw()
                                             End Sub, True, Not Hidden)
            AppendAdditionalComponentMenuItems(menu)
            Return True
        End Function

        Friend Overrides Sub ClearData()
            For Each p In Params.Output : CType(p, GH_ActiveObject).ClearData() : Next
        End Sub

        Friend Overrides Function DownstreamObjects() As IEnumerable(Of GH_ActiveObject)
            Return Params.Output.SelectMany(Function(p) p.Recipients).Select(Function(p) TopLevel(p)).ToList()
        End Function

        Friend Overrides Function UpstreamObjects() As IEnumerable(Of GH_ActiveObject)
            Return Params.Input.SelectMany(Function(p) p.Sources).Select(Function(p) TopLevel(p)).ToList()
        End Function

        ''' <summary>Collects the inputs and runs SolveInstance once per item (longest list matching).</summary>
        Friend Overrides Sub ComputeData()
            ClearRuntimeMessages()
            ClearData()
            For Each p In Params.Input : CType(p, IGH_ParamData).CollectData() : Next
            Expired = False
            Dim runs = 1
            For Each p In Params.Input
                If p.VolatileDataCount = 0 AndAlso Not p.Optional Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input parameter " & p.NickName & " failed to collect data")
                    Return
                End If
                ' Only item-access inputs raise the run count. List and tree inputs hand all of
                ' their items to every run. Grasshopper instead matches inputs branch by branch
                ' across data trees, so a tree input there does not see one flat list.
                If p.Access = GH_ParamAccess.item Then runs = Math.Max(runs, p.VolatileDataCount)
            Next
            Try
                For i = 0 To runs - 1
                    SolveInstance(New GH_DataAccess(Me, i))
                Next
            Catch ex As Exception
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Solution exception: " & ex.Message)
            End Try
        End Sub

        ''' <summary>Draws the output geometry as wires.</summary>
        Public Overridable Sub DrawViewportWires(args As IGH_PreviewArgs)
            Dim col = If(Attributes IsNot Nothing AndAlso Attributes.Selected, args.WireColour_Selected, args.WireColour)
            For Each g In PreviewGeometry()
                If TypeOf g Is Rhino.Geometry.Curve Then args.Display.DrawCurve(CType(g, Rhino.Geometry.Curve), col, 1)
                If TypeOf g Is Rhino.Geometry.Brep Then args.Display.DrawBrepWires(CType(g, Rhino.Geometry.Brep), col, 1)
                If TypeOf g Is Rhino.Geometry.Mesh Then args.Display.DrawMeshWires(CType(g, Rhino.Geometry.Mesh), col)
                If TypeOf g Is Rhino.Geometry.Point Then args.Display.DrawPoint(CType(g, Rhino.Geometry.Point).Location, Rhino.Display.PointStyle.ControlPoint, 3, col)
            Next
        End Sub

        ''' <summary>Draws the output breps and meshes shaded.</summary>
        Public Overridable Sub DrawViewportMeshes(args As IGH_PreviewArgs)
            Dim mat = If(Attributes IsNot Nothing AndAlso Attributes.Selected, args.ShadeMaterial_Selected, args.ShadeMaterial)
            For Each g In PreviewGeometry()
                If TypeOf g Is Rhino.Geometry.Brep Then args.Display.DrawBrepShaded(CType(g, Rhino.Geometry.Brep), mat)
                If TypeOf g Is Rhino.Geometry.Mesh Then args.Display.DrawMeshShaded(CType(g, Rhino.Geometry.Mesh), mat)
            Next
        End Sub

        Private Function PreviewGeometry() As List(Of Rhino.Geometry.GeometryBase)
            Dim r As New List(Of Rhino.Geometry.GeometryBase)
            For Each p In Params.Output
                For Each g In p.VolatileData.AllData(True)
                    Dim gb = GH_Convert.ToGeometryBase(g)
                    If gb IsNot Nothing Then r.Add(gb)
                Next
            Next
            Return r
        End Function

        Public Class GH_InputParamManager
            Private ReadOnly _owner As GH_Component
            Friend Sub New(owner As GH_Component)
                _owner = owner
            End Sub
            Public Function Param(index As Integer) As IGH_Param
                Return _owner.Params.Input(index)
            End Function
            Private Function Add(p As IGH_Param, access As GH_ParamAccess) As Integer
                p.Access = access
                _owner.Params.RegisterInputParam(p)
                Return _owner.Params.Input.Count - 1
            End Function
            Public Function AddGeometryParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Parameters.Param_Geometry With {.Name = name, .NickName = nickname, .Description = description}, access)
            End Function
            Public Function AddPlaneParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Parameters.Param_Plane With {.Name = name, .NickName = nickname, .Description = description}, access)
            End Function
        End Class

        Public Class GH_OutputParamManager
            Private ReadOnly _owner As GH_Component
            Friend Sub New(owner As GH_Component)
                _owner = owner
            End Sub
            Private Function Add(p As IGH_Param, access As GH_ParamAccess) As Integer
                p.Access = access
                _owner.Params.RegisterOutputParam(p)
                Return _owner.Params.Output.Count - 1
            End Function
            Public Function AddGeometryParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Parameters.Param_Geometry With {.Name = name, .NickName = nickname, .Description = description}, access)
            End Function
            Public Function AddTransformParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Parameters.Param_Transform With {.Name = name, .NickName = nickname, .Description = description}, access)
            End Function
        End Class
    End Class

    Public Class GH_ComponentParamServer
        Private ReadOnly _owner As GH_Component
        Public ReadOnly Property Input As New List(Of IGH_Param)
        Public ReadOnly Property Output As New List(Of IGH_Param)

        Friend Sub New(owner As GH_Component)
            _owner = owner
        End Sub

        Private Sub Adopt(p As IGH_Param)
            CType(p, IGH_ParamData).Owner = _owner
            p.Attributes = New Attributes.GH_LinkedParamAttributes(p, _owner)
        End Sub

        Public Function RegisterInputParam(newParam As IGH_Param) As Boolean
            Return RegisterInputParam(newParam, Input.Count)
        End Function

        Public Function RegisterInputParam(newParam As IGH_Param, index As Integer) As Boolean
            If newParam Is Nothing Then Return False
            Adopt(newParam)
            Input.Insert(Math.Max(0, Math.Min(Input.Count, index)), newParam)
            Return True
        End Function

        Public Function RegisterOutputParam(newParam As IGH_Param) As Boolean
            Return RegisterOutputParam(newParam, Output.Count)
        End Function

        Public Function RegisterOutputParam(newParam As IGH_Param, index As Integer) As Boolean
            If newParam Is Nothing Then Return False
            Adopt(newParam)
            Output.Insert(Math.Max(0, Math.Min(Output.Count, index)), newParam)
            Return True
        End Function

        ''' <summary>Removes an input; with isolate, its wires are cut first.</summary>
        Public Function UnregisterInputParameter(param As IGH_Param, isolate As Boolean) As Boolean
            If Not Input.Contains(param) Then Return False
            If isolate Then
                For Each s In param.Sources.ToArray() : param.RemoveSource(s) : Next
            End If
            Return Input.Remove(param)
        End Function

        Public Function UnregisterOutputParameter(param As IGH_Param, isolate As Boolean) As Boolean
            If Not Output.Contains(param) Then Return False
            If isolate Then
                For Each r In param.Recipients.ToArray() : r.RemoveSource(param) : Next
            End If
            Return Output.Remove(param)
        End Function

        Public Sub OnParametersChanged()
            If _owner.Attributes IsNot Nothing Then _owner.Attributes.ExpireLayout()
        End Sub
    End Class

    Public Interface IGH_DataAccess
        Function GetData(Of T)(index As Integer, ByRef destination As T) As Boolean
        Function GetDataList(Of T)(index As Integer, list As List(Of T)) As Boolean
        Function SetData(index As Integer, data As Object) As Boolean
        Function SetDataList(index As Integer, data As IEnumerable) As Boolean
    End Interface

    ''' <summary>One SolveInstance run's view of the component's inputs and outputs.</summary>
    Friend Class GH_DataAccess
        Implements IGH_DataAccess
        Private ReadOnly _c As GH_Component
        Private ReadOnly _iteration As Integer

        Friend Sub New(c As GH_Component, iteration As Integer)
            _c = c : _iteration = iteration
        End Sub

        Private Shared Function Convert(Of T)(goo As IGH_Goo, ByRef destination As T) As Boolean
            If goo Is Nothing Then Return False
            If TypeOf goo Is T Then destination = CType(CObj(goo), T) : Return True
            Return goo.CastTo(destination)
        End Function

        Public Function GetData(Of T)(index As Integer, ByRef destination As T) As Boolean Implements IGH_DataAccess.GetData
            If index < 0 OrElse index >= _c.Params.Input.Count Then Return False
            Dim items = _c.Params.Input(index).VolatileData.AllData(False).ToList()
            If items.Count = 0 Then Return False
            Return Convert(items(Math.Min(_iteration, items.Count - 1)), destination)
        End Function

        Public Function GetDataList(Of T)(index As Integer, list As List(Of T)) As Boolean Implements IGH_DataAccess.GetDataList
            If index < 0 OrElse index >= _c.Params.Input.Count OrElse list Is Nothing Then Return False
            For Each g In _c.Params.Input(index).VolatileData.AllData(True)
                Dim v As T = Nothing
                If Convert(g, v) Then list.Add(v)
            Next
            Return True
        End Function

        Public Function SetData(index As Integer, data As Object) As Boolean Implements IGH_DataAccess.SetData
            If index < 0 OrElse index >= _c.Params.Output.Count Then Return False
            CType(_c.Params.Output(index), IGH_ParamData).AppendOutput(data)
            Return True
        End Function

        Public Function SetDataList(index As Integer, data As IEnumerable) As Boolean Implements IGH_DataAccess.SetDataList
            If index < 0 OrElse index >= _c.Params.Output.Count Then Return False
            For Each d In data
                CType(_c.Params.Output(index), IGH_ParamData).AppendOutput(d)
            Next
            Return True
        End Function
    End Class

    Public Interface IGH_VariableParameterComponent
        Function CanInsertParameter(side As GH_ParameterSide, index As Integer) As Boolean
        Function CanRemoveParameter(side As GH_ParameterSide, index As Integer) As Boolean
        Function CreateParameter(side As GH_ParameterSide, index As Integer) As IGH_Param
        Function DestroyParameter(side As GH_ParameterSide, index As Integer) As Boolean
        Sub VariableParameterMaintenance()
    End Interface

    Public Interface IGH_PreviewArgs
        ReadOnly Property Display As Rhino.Display.DisplayPipeline
        ReadOnly Property Viewport As Rhino.Display.RhinoViewport
        ReadOnly Property WireColour As Color
        ReadOnly Property WireColour_Selected As Color
        ReadOnly Property ShadeMaterial As Rhino.Display.DisplayMaterial
        ReadOnly Property ShadeMaterial_Selected As Rhino.Display.DisplayMaterial
    End Interface

    ''' <summary>The preview colours the host hands to components.</summary>
    Public Class GH_PreviewArgs
        Implements IGH_PreviewArgs
        Public Sub New(display As Rhino.Display.DisplayPipeline, viewport As Rhino.Display.RhinoViewport)
            Me.Display = display : Me.Viewport = viewport
        End Sub
        Public ReadOnly Property Display As Rhino.Display.DisplayPipeline Implements IGH_PreviewArgs.Display
        Public ReadOnly Property Viewport As Rhino.Display.RhinoViewport Implements IGH_PreviewArgs.Viewport
        Public ReadOnly Property WireColour As Color = Color.FromArgb(150, 0, 0) Implements IGH_PreviewArgs.WireColour
        Public ReadOnly Property WireColour_Selected As Color = Color.FromArgb(20, 150, 20) Implements IGH_PreviewArgs.WireColour_Selected
        Public ReadOnly Property ShadeMaterial As New Rhino.Display.DisplayMaterial(Color.FromArgb(200, 60, 60), 0.4) Implements IGH_PreviewArgs.ShadeMaterial
        Public ReadOnly Property ShadeMaterial_Selected As New Rhino.Display.DisplayMaterial(Color.FromArgb(60, 200, 60), 0.4) Implements IGH_PreviewArgs.ShadeMaterial_Selected
    End Class

    Public MustInherit Class GH_AssemblyInfo
        Public Overridable ReadOnly Property Name As String
            Get
                Return String.Empty
            End Get
        End Property
        Public Overridable ReadOnly Property Icon As Bitmap
            Get
                Return Nothing
            End Get
        End Property
        Public Overridable ReadOnly Property Description As String
            Get
                Return String.Empty
            End Get
        End Property
        Public Overridable ReadOnly Property Id As Guid
            Get
                Return Guid.Empty
            End Get
        End Property
        Public Overridable ReadOnly Property AuthorName As String
            Get
                Return String.Empty
            End Get
        End Property
        Public Overridable ReadOnly Property AuthorContact As String
            Get
                Return String.Empty
            End Get
        End Property
    End Class
End Namespace

Namespace Grasshopper.Kernel.Data
    Public Interface IGH_Structure
        ReadOnly Property DataCount As Integer
        Function AllData(skipNulls As Boolean) As IEnumerable(Of IGH_Goo)
    End Interface

    ''' <summary>A parameter's data: one flat branch of goo.</summary>
    Public Class GH_Structure(Of T As IGH_Goo)
        Implements IGH_Structure
        ''' <summary>
        ''' Every item sits in one list with no paths, unlike Grasshopper's GH_Structure, which
        ''' keeps a separate branch of items under each path.
        ''' </summary>
        Friend ReadOnly Items As New List(Of T)

        Public ReadOnly Property DataCount As Integer Implements IGH_Structure.DataCount
            Get
                Return Items.Count
            End Get
        End Property

        Public Function AllData(skipNulls As Boolean) As IEnumerable(Of IGH_Goo) Implements IGH_Structure.AllData
            Return Items.Where(Function(g) Not skipNulls OrElse g IsNot Nothing).Cast(Of IGH_Goo)().ToList()
        End Function

        Public Sub Append(data As T)
            Items.Add(data)
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub
    End Class
End Namespace

Namespace Grasshopper.Kernel.Parameters
    Public Class Param_Geometry
        Inherits GH_Param(Of IGH_GeometricGoo)
        Public Sub New()
            MyBase.New("Geometry", "Geo", "Geometry")
        End Sub
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("ac2bc2cb-70fb-4dd5-9c78-7e1ea97fe278")
            End Get
        End Property
        Protected Overrides Function ToGoo(value As Object) As IGH_GeometricGoo
            Return GH_Convert.ToGeometricGoo(value)
        End Function
    End Class

    Public Class Param_Plane
        Inherits GH_Param(Of GH_Plane)
        Public Sub New()
            MyBase.New("Plane", "Pln", "Plane")
        End Sub
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("4f8984c4-7c7a-4d69-b0a2-183cbb330d20")
            End Get
        End Property
    End Class

    Public Class Param_Transform
        Inherits GH_Param(Of GH_Transform)
        Public Sub New()
            MyBase.New("Transform", "X", "Transform")
        End Sub
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("ca9f4e1d-28c5-4e14-a2d6-1a7a1f0c6b1c")
            End Get
        End Property
    End Class

    Public Class Param_Curve
        Inherits GH_Param(Of GH_Curve)
        Public Sub New()
            MyBase.New("Curve", "Crv", "Curve")
        End Sub
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("d5967b9f-e8ee-436b-a8ad-29fdcecf32d5")
            End Get
        End Property
    End Class

    Public Class Param_Interval
        Inherits GH_Param(Of GH_Interval)
        Public Sub New()
            MyBase.New("Interval", "Int", "Interval")
        End Sub
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("15b7afe5-d0d0-43e1-b894-34fcfe3be384")
            End Get
        End Property
    End Class

    Public Class Param_Boolean
        Inherits GH_Param(Of GH_Boolean)
        Public Sub New()
            MyBase.New("Boolean", "Bool", "Boolean")
        End Sub
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("cb95db89-6165-43b6-9c41-5702bc5bf137")
            End Get
        End Property
    End Class

    Public Class Param_Number
        Inherits GH_Param(Of GH_Number)
        Public Sub New()
            MyBase.New("Number", "Num", "Number")
        End Sub
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("3e8ca6be-fda8-4aaf-b5c0-3c54c8bb7312")
            End Get
        End Property
    End Class
End Namespace
