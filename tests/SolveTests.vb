Imports Grasshopper.Kernel.Parameters
Imports GHConstrains.ConstraintHandles

''' <summary>The plug-in loads; Links and Nodes solve from their inputs.</summary>
Public Class SolveTests

    <Fact>
    Public Sub PluginLoad_HostReadsInfoAndIcons()
        ' The plug-in info object is built directly and its name, description, id and author are
        ' read. The 24-pixel checks cover the plug-in icon and the icons of both components.
        Dim info As New GHConstrainsInfo()
        Assert.Equal("Skeleton", info.Name)
        Assert.Contains("skeleton", info.Description)
        Assert.Equal(New Guid("7c4e9a21-3f8b-4d2e-9a1c-55b8e0f3d700"), info.Id)
        Assert.Equal("BRADENO", info.AuthorName)
        Assert.Equal(24, info.Icon.Width)
        Assert.Equal(24, New ConstraintLinkComp().Icon_24x24.Height)
        Assert.Equal(24, New ConstraintNodeComp().Icon_24x24.Height)
    End Sub

    <Fact>
    Public Sub LinkSolve_PassesGeometryAndKeepsItWhenInputEmpties()
        Using h As New Host()
            Dim l = h.Link(0, 10, 0)
            h.Solve()
            ' Link(0,10,0) gives a body whose bounding box runs from (0,-1,-1) to (10,1,1): ten
            ' units along X and two across in Y and Z.
            Dim bb = CType(Host.Output(l, 0).Single(), IGH_GeometricGoo).Boundingbox
            Host.Near(New Point3d(0, -1, -1), bb.Min)
            Host.Near(New Point3d(10, 1, 1), bb.Max)
            ' Nothing has been posed, so the second output is the identity transform.
            Assert.True(CType(Host.Output(l, 1).Single(), GH_Transform).Value = Transform.Identity)
            ' Empty input keeps the last rest geometry.
            CType(l.Params.Input(0), Param_Geometry).SetPersistentData()
            h.Solve()
            ' Both the output and the stored rest geometry still hold the single body solved
            ' before.
            Assert.Single(Host.Output(l, 0))
            Assert.Single(l.RestGeometry)
        End Using
    End Sub

    <Fact>
    Public Sub LinkSolve_ExpandsGroupsAndTakesEveryGeometryKind()
        Using h As New Host()
            Dim l = h.Add(New ConstraintLinkComp(), 0, 0)
            Dim group As New GH_GeometryGroup()
            group.Objects.Add(New GH_Brep(Host.Box(0, 10)))
            group.Objects.Add(New GH_Point(New Point3d(5, 5, 5)))
            Dim m = Mesh.CreateFromBrep(Host.Box(0, 2), MeshingParameters.FastRenderMesh)(0)
            ' Four items go in: a group holding a box and a point, a mesh, a 20-unit line along Y,
            ' and a point.
            CType(l.Params.Input(0), Param_Geometry).SetPersistentData(group, m, New LineCurve(New Line(Point3d.Origin, New Point3d(0, 20, 0))), New Point(New Point3d(1, 2, 3)))
            h.Solve()
            ' The group is split for posing but passed on whole.
            Assert.Equal(5, l.RestGeometry.Count)
            Assert.Equal(4, Host.Output(l, 0).Count)
            ' The largest box diagonal (the 20-unit line) sets the handle radius: 0.28 of it.
            Assert.Equal(5.6, l.RestHandleRadius, 6)
        End Using
    End Sub

    <Fact>
    Public Sub NodeSolve_PlaneAngleAndWarnings()
        Using h As New Host()
            Dim n = h.Node(New Point3d(10, 0, 0), 0)
            ' Adding the A output through the zoomable interface makes output 0 the angle that is
            ' read back below.
            Host.Zui(n, GH_ParameterSide.Output, "A")
            h.Solve()
            Host.Near(New Point3d(10, 0, 0), n.RestPlane.Origin)
            Assert.Contains("Node is not connected to any Link — drag a grip onto a Link to join the graph.", n.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
            n.CommitHandleNumeric(HandleKind.Rotate, 30)
            ' The output is in degrees, so the 30° commit reads back as 30 and not as radians.
            Assert.Equal(30.0, CType(Host.Output(n, 0).Single(), GH_Number).Value, 6)
            ' Without a Plane a rotating Node warns and sets no output.
            CType(n.Params.Input(0), Param_Plane).SetPersistentData()
            h.Solve()
            Assert.Contains("Plane is required when Rotation or Ball is enabled.", n.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
            Assert.Empty(Host.Output(n, 0))
        End Using
    End Sub

    <Fact>
    Public Sub NodeSolve_SlideOnlyNodeSitsOnItsPath()
        Using h As New Host()
            Dim n = h.Add(New ConstraintNodeComp(), 0, 0)
            ' Turning sliding on and rotation off leaves a slide-only Node. Its inputs are then
            ' exactly the Plane and the path Curve.
            h.ClickMenu(n, "Allow Sliding")
            h.ClickMenu(n, "Allow Rotation (plane Z)")
            Assert.Equal({"Pl", "C"}, n.Params.Input.Select(Function(p) p.NickName))
            CType(n.Params.Input(1), Param_Curve).SetPersistentData(New LineCurve(New Line(New Point3d(-5, 3, 0), New Point3d(5, 3, 0))))
            Host.Zui(n, GH_ParameterSide.Output, "S")
            h.Solve()
            Assert.DoesNotContain("Slide-only Node needs a Path curve (ZUI + → C) or a Plane.", n.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
            ' The anchor is the path point nearest the world origin; the slide reads 0 there.
            Host.Near(New Point3d(0, 3, 0), n.RestPlane.Origin)
            n.CommitHandleNumeric(HandleKind.Slide, 2)
            Assert.Equal(2.0, CType(Host.Output(n, 0).Single(), GH_Number).Value, 6)
            Host.Near(New Point3d(2, 3, 0), n.CurrentPosedPlane.Origin)
            ' Past the path's end the slide is clamped to it.
            n.CommitHandleNumeric(HandleKind.Slide, 50)
            Assert.Equal(5.0, CType(Host.Output(n, 0).Single(), GH_Number).Value, 6)
        End Using
    End Sub

    <Fact>
    Public Sub NodeSolve_WiredLimitsTicksAndHandleScale()
        Using h As New Host()
            Dim a = h.Link(0, 10, 0)
            Dim n = h.Node(New Point3d(10, 0, 0), 150)
            a.ToggleEdgeWith(n, PortBottom, PortTop)
            ' Lim is wired reversed, from 40 to -20, and must be read as the range -20..40.
            h.Wire(Host.Zui(n, GH_ParameterSide.Input, "Lim"), New Param_Interval(), New Interval(40, -20))
            h.Wire(Host.Zui(n, GH_ParameterSide.Input, "Hs"), New Param_Number(), 2.0)
            h.Solve()
            ' A reversed interval is swapped; typed angles are clamped into it.
            n.CommitHandleNumeric(HandleKind.Rotate, 90)
            ' 90° lies past the upper bound of the swapped range, so the joint stops at 40°.
            Assert.Equal(40.0, RhinoMath.ToDegrees(n.DofRotateZ), 6)
            ' The handle radius follows the Link (0.28 of its diagonal), scaled by Hs.
            Assert.Equal(2 * 0.28 * Math.Sqrt(108), n.HandleRadius(), 6)
            h.Wire(Host.Zui(n, GH_ParameterSide.Input, "Tk"), New Param_Boolean(), True)
            ' Tv is looked up directly instead of being added through the zoomable interface.
            ' Single would throw if it were not already an input by this point.
            h.Wire(n.Params.Input.Single(Function(p) p.NickName = "Tv"), New Param_Number(), 15.0)
            h.Solve()
            ' With 15° ticks, an 8° commit snaps to the nearest step: 8/15 ≈ 0.53 rounds to one
            ' step, which is 15°.
            n.CommitHandleNumeric(HandleKind.Rotate, 8)
            Assert.Equal(15.0, RhinoMath.ToDegrees(n.DofRotateZ), 6)
        End Using
    End Sub

    <Fact>
    Public Sub NodeSolve_FlagsWeldedLoopAndClosure()
        Using h As New Host()
            Dim a = h.Link(0, 10, 0)
            Dim b = h.Link(10, 20, 300)
            Dim n = h.Node(New Point3d(10, 0, 0), 150)
            ' A and B are already welded directly, so a Node that joins A to B again links one
            ' body to itself.
            a.ToggleEdgeWith(b, PortBottom, PortTop)
            a.ToggleEdgeWith(n, PortBottom, PortTop)
            n.ToggleEdgeWith(b, PortBottom, PortTop)
            h.Solve()
            Assert.Contains("Node connects a body to itself (welded loop) — it is ignored.", n.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
        End Using
    End Sub
End Class
