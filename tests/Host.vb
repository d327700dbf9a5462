Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.GUI.Canvas
Imports Rhino
Imports Rhino.Display

' Tests share the plug-in's static registries (parts, conduits, idle handlers), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The host's part for a test: a Rhino document with one view, a Grasshopper document
''' on the active canvas, and helpers to add components, give inputs and read outputs.</summary>
Friend NotInheritable Class Host
    Implements IDisposable

    Friend ReadOnly Rhino As New RhinoDoc()
    Friend ReadOnly View As RhinoView
    Friend ReadOnly Doc As New GH_Document()
    Friend ReadOnly Canvas As New GH_Canvas()

    Friend Sub New()
        RhinoDoc.ActiveDoc = Rhino
        View = New RhinoView(Rhino) With {.Size = New Size(800, 600)}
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
        Dim l = Add(New ConstraintLinkComp(), canvasX, 100)
        CType(l.Params.Input(0), Object).SetPersistentData(Box(x0, x1))
        Return l
    End Function

    Friend Function Node(origin As Point3d, canvasX As Single) As ConstraintNodeComp
        Dim n = Add(New ConstraintNodeComp(), canvasX, 100)
        CType(n.Params.Input(0), Object).SetPersistentData(New Plane(origin, Vector3d.XAxis, Vector3d.YAxis))
        Return n
    End Function

    Friend Shared Function Box(x0 As Double, x1 As Double) As Brep
        Return Brep.CreateFromBox(New BoundingBox(New Point3d(x0, -1, -1), New Point3d(x1, 1, 1)))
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
