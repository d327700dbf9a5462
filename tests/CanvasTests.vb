Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports GHConstrains.ConstraintHandles

''' <summary>What the user does on the canvas: grip links, menus, ZUI inputs, slider links and drawing.</summary>
Public Class CanvasTests

    ''' <summary>
    ''' Link A is a box from x 0 to 10 at canvas (0,100), and the Node sits at world (10,0,0) and
    ''' canvas (200,250), as Host.Link and Host.Node place them. The drag presses on A's bottom
    ''' grip, 7.5 units above its bottom edge, passes through (150,150) and releases on the Node's
    ''' body point, 70% across and halfway down. Both parts must then hold one edge naming the
    ''' other.
    ''' </summary>
    <Fact>
    Public Sub GripLinking_DragTogglesEdgesAndRefusesBadLinks()
        Using h As New Host()
            Dim a = h.Link(0, 10, 0)
            Dim n = h.Node(New Point3d(10, 0, 0), 200)
            h.Canvas.Drag(MouseButtons.Left, Host.Grip(a, False), New PointF(150, 150), Host.Body(n))
            Assert.Equal(n.InstanceGuid, a.Edges.Single().OtherId)
            Assert.Equal(PortBottom, a.Edges.Single().MyPort)
            Assert.Equal(a.InstanceGuid, n.Edges.Single().OtherId)
            ' The drop on the Node's lower half lands on its bottom port.
            Assert.Equal(PortBottom, n.Edges.Single().MyPort)
            ' The same drop onto the same Node, this time with no intermediate move, is expected
            ' to toggle the edge off, and the removal must show on both parts.
            h.Canvas.Drag(MouseButtons.Left, Host.Grip(a, False), Host.Body(n))
            Assert.Empty(a.Edges)
            Assert.Empty(n.Edges)
            ' Node onto Node is refused with a warning.
            Dim n2 = h.Node(New Point3d(20, 0, 0), 400)
            h.Canvas.Drag(MouseButtons.Left, Host.Grip(n, True), Host.Body(n2))
            Assert.Empty(n.Edges)
            Assert.Contains("Nodes connect to Links, not to other Nodes. Put a Link between two Nodes.", n.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
            ' A third Link on a Node is refused.
            Dim b = h.Link(10, 20, 600)
            Dim c = h.Add(New ConstraintLinkComp(), 0, 300)
            ' A was unlinked above, so this first drag links it again. B then takes the Node's
            ' second slot from its top grip. The geometry-less Link C, at canvas (0,300), is the
            ' third and must be turned away with no edge.
            h.Canvas.Drag(MouseButtons.Left, Host.Grip(a, False), Host.Body(n))
            h.Canvas.Drag(MouseButtons.Left, Host.Grip(b, True), Host.Body(n))
            h.Canvas.Drag(MouseButtons.Left, Host.Grip(c, True), Host.Body(n))
            Assert.Equal(2, n.Edges.Count)
            Assert.Empty(c.Edges)
            Assert.Contains("A Node connects at most two Links.", n.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
            ' Unlinked from the turned Node, B solves again and is back at rest.
            n.CommitHandleNumeric(HandleKind.Rotate, 90)
            ' Dropping the Node's bottom grip on B, already its partner, removes that edge just as
            ' the second drag did.
            h.Canvas.Drag(MouseButtons.Left, Host.Grip(n, False), Host.Body(b))
            ' Host.Moved applies B's Transform output (index 1) to B's far end. The end (20,0,0)
            ' mapping to itself within 1e-6 means the 90° turn no longer reaches B.
            Host.Near(New Point3d(20, 0, 0), Host.Moved(b, New Point3d(20, 0, 0)))
        End Using
    End Sub

    <Fact>
    Public Sub LinkMenu_BaseLockAndClearConnections()
        Using h As New Host()
            Dim a = h.Link(0, 10, 0)
            Dim n = h.Node(New Point3d(10, 0, 0), 150)
            Dim b = h.Link(10, 20, 300)
            a.ToggleEdgeWith(n, PortBottom, PortTop)
            n.ToggleEdgeWith(b, PortBottom, PortTop)
            ' Host.ClickMenu builds the object's context menu through the canvas, requires exactly
            ' one enabled item with that text and clicks it, so a renamed or disabled item fails
            ' here. Both Links are made base in turn, and the asserts expect the later click to
            ' win.
            h.ClickMenu(a, "Base (fixed)")
            h.ClickMenu(b, "Base (fixed)")
            ' One base per graph.
            Assert.False(a.SyncLeader)
            Assert.True(b.SyncLeader)
            h.ClickMenu(a, "Lock unselected")
            Assert.False(a.LockUnselected)
            ' Clearing from the middle Node must remove its two edges and also the matching
            ' entries stored on A and B.
            h.ClickMenu(n, "Clear connections")
            Assert.Empty(n.Edges)
            Assert.Empty(a.Edges)
            Assert.Empty(b.Edges)
            ' Cleared in a turned chain, the cut-off part solves again: C follows B back to rest.
            Dim p = h.Chain()
            Dim n2 = h.Node(New Point3d(20, 0, 0), 450)
            Dim c = h.Link(20, 30, 600)
            ' p(2) is B from the already solved Host.Chain. Adding n2 at (20,0,0) and Link C over
            ' x 20..30 extends the graph to A–N–B–n2–C before Node p(1) is turned by 90°.
            p(2).ToggleEdgeWith(n2, PortBottom, PortTop)
            n2.ToggleEdgeWith(c, PortBottom, PortTop)
            CType(p(1), ConstraintNodeComp).CommitHandleNumeric(HandleKind.Rotate, 90)
            h.ClickMenu(p(1), "Clear connections")
            Host.Near(New Point3d(30, 0, 0), Host.Moved(c, New Point3d(30, 0, 0)))
        End Using
    End Sub

    <Fact>
    Public Sub NodeMenu_MotionsLimitsHandlesAndCaches()
        Using h As New Host()
            Dim a = h.Link(0, 10, 0)
            Dim n = h.Node(New Point3d(10, 0, 0), 150)
            Dim b = h.Link(10, 20, 300)
            Dim n2 = h.Node(New Point3d(20, 0, 0), 450)
            a.SyncLeader = True
            a.ToggleEdgeWith(n, PortBottom, PortTop)
            n.ToggleEdgeWith(b, PortBottom, PortTop)
            b.ToggleEdgeWith(n2, PortBottom, PortTop)
            ' The click is on the first Node, yet the assert reads n2, so the setting is expected
            ' to reach the other Node of the same graph too.
            h.ClickMenu(n, "Draw handles")
            Assert.True(n2.DrawHandles)
            ' Limits switch on the default 0–90° range and clamp at once.
            n.CommitHandleNumeric(HandleKind.Rotate, 120)
            h.ClickMenu(n, "Limits")
            ' DofRotateZ holds radians, hence ToDegrees. The 120° committed above must come back
            ' as the range end, 90°, to six decimal places.
            Assert.Equal(90.0, RhinoMath.ToDegrees(n.DofRotateZ), 6)
            h.ClickMenu(n, "Reset handles")
            Assert.Equal(0.0, n.DofRotateZ)
            n.CommitHandleNumeric(HandleKind.Rotate, 30)
            n2.CommitHandleNumeric(HandleKind.Rotate, 40)
            ' Clear cache is clicked on Link B, not on a Node, and both Nodes' rotations (30° and
            ' 40°) must return to 0.
            h.ClickMenu(b, "Clear cache")
            Assert.Equal(0.0, n.DofRotateZ)
            Assert.Equal(0.0, n2.DofRotateZ)
            ' Ball excludes plane-Z rotation; turning it off again restores rotation.
            h.ClickMenu(n, "Allow Ball")
            Assert.True(n.AllowBall)
            Assert.False(n.AllowRotate)
            h.ClickMenu(n, "Allow Ball")
            Assert.True(n.AllowRotate)
            h.ClickMenu(n, "Allow Sliding")
            Assert.True(n.AllowSlide)
            h.ClickMenu(n, "Orient to curve")
            Assert.False(n.OrientToCurve)
        End Using
    End Sub

    <Fact>
    Public Sub Zui_InsertsInputsInCanonicalOrderAndRemovesPath()
        Using h As New Host()
            Dim n = h.Node(New Point3d(0, 0, 0), 0)
            Dim nicks = Function() String.Join(",", n.Params.Input.Select(Function(p) p.NickName))
            ' Rotation only: no Path, no ball limits; H brings Hs and Tk brings Tv.
            For i = 1 To 5 : Host.Zui(n, GH_ParameterSide.Input, Nothing) : Next
            Assert.Equal("Pl,Lim,H,Hs,Tk,Tv,Ac,Cc", nicks())
            ' Index 8 is the end of the eight-input list, so nothing more is offered once all are
            ' present.
            Assert.False(CType(n, IGH_VariableParameterComponent).CanInsertParameter(GH_ParameterSide.Input, 8))
            h.ClickMenu(n, "Allow Sliding")
            Assert.Equal("Pl,C,Lim,H,Hs,Tk,Tv,Ac,Cc", nicks())
            ' A 10-unit vertical line from the origin is given to C (input 1) and solved, so the
            ' Node holds a rest slide curve, which removing input 1 through the canvas must drop.
            CType(n.Params.Input(1), Param_Curve).SetPersistentData(New LineCurve(New Line(Point3d.Origin, New Point3d(0, 0, 10))))
            h.Solve()
            Assert.NotNull(n.RestSlideCurve)
            Grasshopper.GUI.Canvas.GH_Canvas.ZuiRemove(n, GH_ParameterSide.Input, 1)
            Assert.Null(n.RestSlideCurve)
            ' Ball swaps Lim for the per-axis limits (an unwired Lim is dropped); Sliding brings C back.
            h.ClickMenu(n, "Allow Ball")
            Host.Zui(n, GH_ParameterSide.Input, Nothing)
            Assert.StartsWith("Pl,C,Lx,H,", nicks())
            ' With a nickname, Host.Zui keeps inserting until that output exists. The assert then
            ' expects A and S as the only outputs, in that order.
            Host.Zui(n, GH_ParameterSide.Output, "A")
            Host.Zui(n, GH_ParameterSide.Output, "S")
            Assert.Equal({"A", "S"}, n.Params.Output.Select(Function(p) p.NickName))
        End Using
    End Sub

    <Fact>
    Public Sub SliderLink_DrivesTheJointAndTakesItsEdits()
        Using h As New Host()
            Dim a = h.Link(0, 10, 0)
            Dim n = h.Node(New Point3d(10, 0, 0), 150)
            Dim b = h.Link(10, 20, 300)
            Dim s = h.Add(New GH_NumberSlider(), 100, 300)
            s.Slider.Maximum = 360
            a.SyncLeader = True
            a.ToggleEdgeWith(n, PortBottom, PortTop)
            n.ToggleEdgeWith(b, PortBottom, PortTop)
            h.Solve()
            ' The Node's bottom grip, dragged through (150,250) onto the slider's body, must store
            ' the slider's id as the Node's only slider link, on channel A.
            h.Canvas.Drag(MouseButtons.Left, Host.Grip(n, False), New PointF(150, 250), Host.Body(s))
            Assert.Equal(s.InstanceGuid, n.DofSliderLinks.Single())
            Assert.Equal("A", n.DofSliderChannelLabel(0))
            s.SetSliderValue(90)
            Assert.Equal(90.0, RhinoMath.ToDegrees(n.DofRotateZ), 6)
            RhinoApp.RaiseIdle()
            RhinoApp.RaiseIdle()
            ' A 90° turn about Z at the joint (10,0,0) carries B's far end (20,0,0), 10 units
            ' along X from the joint, to 10 units along Y: (10,10,0). It is read only after two
            ' idle events.
            Host.Near(New Point3d(10, 10, 0), Host.Moved(b, New Point3d(20, 0, 0)))
            ' A typed value goes back to the slider on the next idle.
            n.CommitHandleNumeric(HandleKind.Rotate, 45)
            RhinoApp.RaiseIdle()
            ' CurrentValue is a Decimal, hence the 45D literal.
            Assert.Equal(45D, s.CurrentValue)
            h.ClickMenu(n, "Clear slider sync")
            Assert.Empty(n.DofSliderLinks)
            s.SetSliderValue(10)
            Assert.Equal(45.0, RhinoMath.ToDegrees(n.DofRotateZ), 6)
        End Using
    End Sub

    <Fact>
    Public Sub CanvasDrawing_WiresTurnPinkWhenALinkedPartIsSelected()
        Using h As New Host()
            Dim a = h.Link(0, 10, 0)
            Dim n = h.Node(New Point3d(10, 0, 0), 200)
            a.ToggleEdgeWith(n, PortBottom, PortTop)
            ' Samples every second pixel in each direction, a quarter of the image, and reports
            ' whether any pixel equals the sync-select wire colour exactly, alpha included.
            Dim pink = Function(bmp As Bitmap) Enumerable.Range(0, bmp.Width \ 2).Any(Function(x) Enumerable.Range(0, bmp.Height \ 2).Any(Function(y) bmp.GetPixel(x * 2, y * 2).ToArgb() = GraphPartAtt.SyncSelectWireColour.ToArgb()))
            Assert.False(pink(h.Canvas.Render()))
            h.Canvas.ClickAt(Host.Body(a))
            Assert.True(a.Attributes.Selected)
            Assert.True(pink(h.Canvas.Render()))
            ' A press on empty canvas clears the selection.
            h.Canvas.ClickAt(New PointF(700, 550))
            Assert.False(a.Attributes.Selected)
        End Using
    End Sub
End Class
