Public Class Smoke
    <Fact>
    Public Sub Pose()
        Using h As New Host()
            Dim a = h.Link(0, 10, 0)
            Dim n = h.Node(New Point3d(10, 0, 0), 150)
            Dim b = h.Link(10, 20, 300)
            a.SyncLeader = True
            a.ToggleEdgeWith(n, 2, 1)
            n.ToggleEdgeWith(b, 2, 1)
            n.CommitHandleNumeric(ConstraintHandles.HandleKind.Rotate, 90)
            Host.Near(New Point3d(10, 10, 0), Host.Moved(b, New Point3d(20, 0, 0)))
        End Using
    End Sub
End Class
