Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.GUI.Canvas
Imports Rhino
Imports Rhino.Display

' Tests share the plug-in's static registries (parts, conduits, idle handlers), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A press at the first point, moves through the others, a release at the last.</summary>
Friend Module Mouse
    Friend Sub Drag(down As Action(Of MouseEventArgs), move As Action(Of MouseEventArgs), up As Action(Of MouseEventArgs), button As MouseButtons, pts As IEnumerable(Of Point))
        Dim ps = pts.ToList()
        down(New MouseEventArgs(button, 1, ps(0).X, ps(0).Y, 0))
        For Each p In ps.Skip(1)
            move(New MouseEventArgs(button, 0, p.X, p.Y, 0))
        Next
        up(New MouseEventArgs(button, 1, ps.Last().X, ps.Last().Y, 0))
    End Sub
End Module

''' <summary>The canvas with the user's mouse: presses, moves and releases in canvas coordinates.</summary>
Friend Class TestCanvas
    Inherits GH_Canvas
    Friend Sub Drag(button As MouseButtons, ParamArray pts() As PointF)
        Mouse.Drag(AddressOf OnMouseDown, AddressOf OnMouseMove, AddressOf OnMouseUp, button, pts.Select(Function(p) New Point(CInt(p.X), CInt(p.Y))))
    End Sub
    Friend Sub ClickAt(p As PointF)
        Drag(MouseButtons.Left, p)
    End Sub
    Friend Function Render() As Bitmap
        Dim bmp As New Bitmap(Width, Height)
        Using g = Graphics.FromImage(bmp)
            OnPaint(New PaintEventArgs(g, ClientRectangle))
        End Using
        Return bmp
    End Function
End Class

''' <summary>The view with the user's mouse, in client pixels.</summary>
Friend Class TestView
    Inherits RhinoView
    Friend Sub New(doc As RhinoDoc)
        MyBase.New(doc)
    End Sub
    Friend Sub Drag(ParamArray pts() As Point2d)
        Mouse.Drag(AddressOf OnMouseDown, AddressOf OnMouseMove, AddressOf OnMouseUp, MouseButtons.Left, pts.Select(Function(p) New Point(CInt(p.X), CInt(p.Y))))
    End Sub
    Friend Sub Hover(p As Point2d)
        OnMouseMove(New MouseEventArgs(MouseButtons.None, 0, CInt(p.X), CInt(p.Y), 0))
    End Sub
    ''' <summary>Where a world point shows in the view.</summary>
    Friend Function At(p As Point3d) As Point2d
        Return ActiveViewport.WorldToClient(p)
    End Function
    Friend Function Render() As Bitmap
        Dim bmp As New Bitmap(Width, Height)
        Using g = Graphics.FromImage(bmp)
            OnPaint(New PaintEventArgs(g, ClientRectangle))
        End Using
        Return bmp
    End Function
End Class


''' <summary>The host's part for a test: a Rhino document with one view, a Grasshopper document
''' on the active canvas, and helpers to add components, give inputs and read outputs.</summary>
Friend NotInheritable Class Host
    Implements IDisposable

    Friend ReadOnly Rhino As New RhinoDoc()
    Friend ReadOnly View As TestView
    Friend Doc As New GH_Document()
    Friend ReadOnly Canvas As New TestCanvas()

    Friend Sub New()
        RhinoDoc.ActiveDoc = Rhino
        View = New TestView(Rhino) With {.Size = New Size(800, 600)}
        View.ActiveViewport.ViewCenter = New Point3d(10, 0, 0)
        Canvas.Size = New Size(800, 600)
        Canvas.Document = Doc
        Instances.ActiveCanvas = Canvas
    End Sub

    Friend Function Add(Of T As GH_DocumentObject)(obj As T, x As Single, y As Single) As T
        obj.Attributes.Pivot = New PointF(x, y)
        Doc.AddObject(obj, False)
        Return obj
    End Function

    Friend Function Link(x0 As Double, x1 As Double, canvasX As Single) As ConstraintLinkComp
        Return Link(Box(x0, x1), canvasX)
    End Function

    Friend Function Link(geometry As GeometryBase, canvasX As Single) As ConstraintLinkComp
        Dim l = Add(New ConstraintLinkComp(), canvasX, 100)
        CType(l.Params.Input(0), Object).SetPersistentData(geometry)
        Return l
    End Function

    Friend Function Node(origin As Point3d, canvasX As Single) As ConstraintNodeComp
        Dim n = Add(New ConstraintNodeComp(), canvasX, 250)
        CType(n.Params.Input(0), Object).SetPersistentData(New Plane(origin, Vector3d.XAxis, Vector3d.YAxis))
        Return n
    End Function

    Friend Shared Function Box(x0 As Double, x1 As Double) As Brep
        Return Brep.CreateFromBox(New BoundingBox(New Point3d(x0, -1, -1), New Point3d(x1, 1, 1)))
    End Function

    ''' <summary>A bar 2 units thick around the segment from a to b (along X or Y).</summary>
    Friend Shared Function Bar(a As Point3d, b As Point3d) As Brep
        Return Brep.CreateFromBox(New BoundingBox(New Point3d(Math.Min(a.X, b.X) - 1, Math.Min(a.Y, b.Y) - 1, -1), New Point3d(Math.Max(a.X, b.X) + 1, Math.Max(a.Y, b.Y) + 1, 1)))
    End Function

    ''' <summary>A parallelogram four-bar: ground (base) 0..10 on X, crank and rocker 5 up, coupler on top,
    ''' a rotating Node at each corner. Returns ground, crank, coupler, rocker, then the Nodes at
    ''' (0,0), (0,5), (10,5), (10,0).</summary>
    Friend Function FourBar() As List(Of GraphPartComp)
        Dim c = {New Point3d(0, 0, 0), New Point3d(0, 5, 0), New Point3d(10, 5, 0), New Point3d(10, 0, 0)}
        Dim links As New List(Of ConstraintLinkComp) From {Link(Bar(c(3), c(0)), 0)}
        For i = 0 To 2 : links.Add(Link(Bar(c(i), c(i + 1)), 100 + 100 * i)) : Next
        links(0).SyncLeader = True
        Dim parts As New List(Of GraphPartComp)(links)
        For i = 0 To 3
            Dim n = Node(c(i), 50 + 100 * i)
            links(i).ToggleEdgeWith(n, PortBottom, PortTop)
            n.ToggleEdgeWith(links((i + 1) Mod 4), PortBottom, PortTop)
            parts.Add(n)
        Next
        Return parts
    End Function

    ''' <summary>Clicks the item of the object's context menu that the canvas builds.</summary>
    Friend Sub ClickMenu(obj As IGH_DocumentObject, text As String)
        Dim menu = Canvas.BuildObjectMenu(obj.Attributes)
        Dim item = menu.Items.OfType(Of System.Windows.Forms.ToolStripMenuItem)().Single(Function(i) i.Text = text)
        Assert.True(item.Enabled, text & " is disabled")
        item.PerformClick()
    End Sub

    ''' <summary>Inserts the Node's next ZUI inputs or outputs at their canonical index, as the canvas
    ''' does, until the one named is there (with Nothing: just the next one).</summary>
    Friend Shared Function Zui(n As ConstraintNodeComp, side As GH_ParameterSide, nick As String) As IGH_Param
        Dim list = If(side = GH_ParameterSide.Input, n.Params.Input, n.Params.Output)
        Do
            Dim found = list.FirstOrDefault(Function(p) p.NickName = nick)
            If found IsNot Nothing Then Return found
            Dim i = Enumerable.Range(0, list.Count + 1).First(Function(k) CType(n, IGH_VariableParameterComponent).CanInsertParameter(side, k))
            GH_Canvas.ZuiInsert(n, side, i)
            If nick Is Nothing Then Return list(i)
        Loop
    End Function

    ''' <summary>Wires a new top-level parameter holding the values into the input.</summary>
    Friend Function Wire(Of T As GH_DocumentObject)(input As IGH_Param, source As T, ParamArray values() As Object) As T
        Add(source, 0, 400)
        CType(source, Object).SetPersistentData(values)
        input.AddSource(CType(CObj(source), IGH_Param))
        Return source
    End Function

    ''' <summary>The centre of a part's top or bottom grip on the canvas.</summary>
    Friend Shared Function Grip(part As GH_DocumentObject, top As Boolean) As PointF
        part.Attributes.PerformLayout()
        Dim b = part.Attributes.Bounds
        Return New PointF(b.X + b.Width / 2, If(top, b.Top + 7.5F, b.Bottom - 7.5F))
    End Function

    Friend Shared Function Body(obj As GH_DocumentObject) As PointF
        obj.Attributes.PerformLayout()
        Dim b = obj.Attributes.Bounds
        Return New PointF(b.X + b.Width * 0.7F, b.Y + b.Height / 2)
    End Function

    ''' <summary>Link A (base) — rotating Node at (10,0,0) — Link B, as on the canvas.</summary>
    Friend Function Chain() As List(Of GraphPartComp)
        Dim a = Link(0, 10, 0)
        Dim n = Node(New Point3d(10, 0, 0), 150)
        Dim b = Link(10, 20, 300)
        a.SyncLeader = True
        a.ToggleEdgeWith(n, PortBottom, PortTop)
        n.ToggleEdgeWith(b, PortBottom, PortTop)
        Solve()
        Return New List(Of GraphPartComp) From {a, n, b}
    End Function

    Friend Sub Solve()
        Doc.NewSolution(False)
    End Sub

    Friend Shared Function Output(c As GH_Component, index As Integer) As List(Of IGH_Goo)
        Return c.Params.Output(index).VolatileData.AllData(True).ToList()
    End Function

    ''' <summary>Where the link's Transform output carries a point.</summary>
    Friend Shared Function Moved(link As ConstraintLinkComp, p As Point3d) As Point3d
        Dim xf = CType(Output(link, 1).Single(), GH_Transform).Value
        p.Transform(xf)
        Return p
    End Function

    Friend Shared Sub Near(expected As Point3d, actual As Point3d, Optional tol As Double = 0.000001)
        Assert.True(expected.DistanceTo(actual) < tol, $"expected {expected}, got {actual}")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each o In Doc.Objects.ToList()
            Doc.RemoveObject(o, False)
        Next
        RhinoApp.RaiseIdle()
        View.Dispose()
        Canvas.Dispose()
    End Sub
End Class
