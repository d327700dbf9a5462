Imports GHConstrains.ConstraintHandles

''' <summary>Welded clusters, the joint tree from the root, closures fitted automatically; a removed
''' part leaves the graph.</summary>
Public Class PoseTests

    ''' <summary>
    ''' With A fixed as the base, a 90° turn of the joint swings B about (10,0,0). B's rest end at
    ''' (20,0,0) goes to (10,10,0), and A's start stays at the origin.
    ''' </summary>
    <Fact>
    Public Sub Pose_TurnedJointCarriesTheChild()
        Using h As New Host()
            Dim a = h.Link(0, 10, 0)
            Dim n = h.Node(New Point3d(10, 0, 0), 150)
            Dim b = h.Link(10, 20, 300)
            h.ClickMenu(a, "Base (fixed)")
            ' A's bottom port meets the Node's top, and the Node's bottom meets B's top, so the
            ' chain runs A, Node, B.
            a.ToggleEdgeWith(n, PortBottom, PortTop)
            n.ToggleEdgeWith(b, PortBottom, PortTop)
            n.CommitHandleNumeric(HandleKind.Rotate, 90)
            Host.Near(New Point3d(10, 10, 0), Host.Moved(b, New Point3d(20, 0, 0)))
            Host.Near(New Point3d(0, 0, 0), Host.Moved(a, New Point3d(0, 0, 0)))
        End Using
    End Sub

    <Fact>
    Public Sub Pose_RootIsTheBaseElseTheLeftmostLink()
        Using h As New Host()
            Dim a = h.Link(0, 10, 300)
            Dim n = h.Node(New Point3d(10, 0, 0), 150)
            Dim b = h.Link(10, 20, 0)
            a.ToggleEdgeWith(n, PortBottom, PortTop)
            n.ToggleEdgeWith(b, PortBottom, PortTop)
            ' No base: B sits leftmost on the canvas, so it stays and A turns about the joint.
            n.CommitHandleNumeric(HandleKind.Rotate, 90)
            Host.Near(New Point3d(20, 0, 0), Host.Moved(b, New Point3d(20, 0, 0)))
            ' B is held still, so A's start at (0,0,0) is carried a quarter turn about the joint
            ' to (10,-10,0).
            Host.Near(New Point3d(10, -10, 0), Host.Moved(a, New Point3d(0, 0, 0)))
            ' Marking A as the base re-roots the tree. The same 90° joint value is then posed
            ' again from A, so A returns to rest and B ends where it did in the first test.
            h.ClickMenu(a, "Base (fixed)")
            Host.Near(New Point3d(0, 0, 0), Host.Moved(a, New Point3d(0, 0, 0)))
            Host.Near(New Point3d(10, 10, 0), Host.Moved(b, New Point3d(20, 0, 0)))
        End Using
    End Sub

    <Fact>
    Public Sub Pose_WeldedLinksMoveAsOneBody()
        Using h As New Host()
            Dim a = h.Link(0, 10, 0)
            Dim n = h.Node(New Point3d(10, 0, 0), 150)
            Dim b = h.Link(10, 20, 300)
            Dim c = h.Link(20, 30, 450)
            a.SyncLeader = True
            a.ToggleEdgeWith(n, PortBottom, PortTop)
            n.ToggleEdgeWith(b, PortBottom, PortTop)
            ' B meets C directly, with no Node between them, so the two form one welded body.
            b.ToggleEdgeWith(c, PortBottom, PortTop)
            n.CommitHandleNumeric(HandleKind.Rotate, -90)
            ' C's far end at (30,0,0) lies 20 units from the joint, so a -90° turn carries it to
            ' (10,-20,0), just as if it were part of B.
            Host.Near(New Point3d(10, -20, 0), Host.Moved(c, New Point3d(30, 0, 0)))
        End Using
    End Sub

    <Fact>
    Public Sub Pose_ClosureStaysShutWhenTheCrankTurns()
        Using h As New Host()
            Dim p = h.FourBar()
            Dim crankJoint = CType(p(4), ConstraintNodeComp)
            ' At rest the crank tip (0,5,0) points at 90°. Adding 330° brings it round to 60°,
            ' which is (2.5, 4.33, 0), the same point as the 30° sine and cosine used below.
            crankJoint.CommitHandleNumeric(HandleKind.Rotate, 330)
            ' The sixth element is the Node that shuts the four-bar loop, and after the turn it
            ' flags itself as a closure.
            Assert.True(CType(p(5), ConstraintNodeComp).GraphClosure)
            Assert.Contains("Closes a kinematic loop — kept closed by the drag solver (DOFs are fitted automatically).", CType(p(5), GH_Component).RuntimeMessages(GH_RuntimeMessageLevel.Remark))
            ' A parallelogram: the coupler translates with the crank's tip, the rocker turns like the crank.
            Dim tip As New Point3d(5 * Math.Sin(RhinoMath.ToRadians(30)), 5 * Math.Cos(RhinoMath.ToRadians(30)), 0)
            Host.Near(tip, Host.Moved(CType(p(1), ConstraintLinkComp), New Point3d(0, 5, 0)), 0.001)
            ' At rest the coupler's far end and the rocker's tip both sit at (10,5,0), and both
            ' must land 10 units right of the crank tip, so they still coincide.
            Host.Near(New Point3d(10 + tip.X, tip.Y, 0), Host.Moved(CType(p(2), ConstraintLinkComp), New Point3d(10, 5, 0)), 0.001)
            Host.Near(New Point3d(10 + tip.X, tip.Y, 0), Host.Moved(CType(p(3), ConstraintLinkComp), New Point3d(10, 5, 0)), 0.001)
            ' A ball closure held to 0..90° stops the crank at 0° on its way to 30°.
            h.ClickMenu(p(5), "Allow Ball")
            h.ClickMenu(p(5), "Limits")
            crankJoint.CommitHandleNumeric(HandleKind.Rotate, 30)
            Assert.Equal(0.0, RhinoMath.ToDegrees(crankJoint.DofRotateZ), 3)
        End Using
    End Sub

    <Fact>
    Public Sub Remove_PeersDropTheLinksAndTheRestPosesWithoutIt()
        Using h As New Host()
            Dim p = h.Chain()
            Dim n2 = h.Node(New Point3d(20, 0, 0), 450)
            Dim c = h.Link(20, 30, 600)
            p(2).ToggleEdgeWith(n2, PortBottom, PortTop)
            n2.ToggleEdgeWith(c, PortBottom, PortTop)
            ' n2 is turned before it is removed, so the later check on C shows that this turn no
            ' longer reaches it.
            n2.CommitHandleNumeric(HandleKind.Rotate, 90)
            h.Doc.RemoveObject(n2, True)
            ' Removing the Node drops it from its peers' edge lists. B keeps only its edge to the
            ' first joint, and C keeps none.
            Assert.Single(p(2).Edges)
            Assert.Empty(c.Edges)
            ' B turns with the joint; C, cut off from the turned joint, is back at rest.
            CType(p(1), ConstraintNodeComp).CommitHandleNumeric(HandleKind.Rotate, 90)
            ' B's end at (20,0,0) turns 90° about (10,0,0) and lands on (10,10,0).
            Host.Near(New Point3d(10, 10, 0), Host.Moved(CType(p(2), ConstraintLinkComp), New Point3d(20, 0, 0)))
            Host.Near(New Point3d(30, 0, 0), Host.Moved(c, New Point3d(30, 0, 0)))
        End Using
    End Sub
End Class
