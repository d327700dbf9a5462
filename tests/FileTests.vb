Imports System.IO
Imports Grasshopper.Kernel.Special
Imports GHConstrains.ConstraintHandles

''' <summary>Export, save and open, copy and paste.</summary>
Public Class FileTests

    ''' <summary>
    ''' Raises the host's idle event n times in a row, where the tests expect work to finish on
    ''' idle, as after pasting or reopening.
    ''' </summary>
    Private Shared Sub Idle(n As Integer)
        For i = 1 To n : RhinoApp.RaiseIdle() : Next
    End Sub

    <Fact>
    Public Sub SaveAndOpen_BringsTheGraphBack()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ghx")
        Using h As New Host()
            Dim p = h.Chain()
            Dim n = CType(p(1), ConstraintNodeComp)
            Dim s = h.Add(New GH_NumberSlider(), 100, 400)
            s.Slider.Maximum = 360
            ' The slider is linked by calling ToggleDofSliderSync directly, not by a grip drag.
            ' Limits are switched on and the upper limit raised to 120° before a 60° turn is
            ' committed.
            n.ToggleDofSliderSync(s)
            h.ClickMenu(n, "Limits")
            n.CommitHandleNumeric(HandleKind.RotateLimitMax, 120)
            n.CommitHandleNumeric(HandleKind.Rotate, 60)
            ' Boolean data goes through the file too: H wired to a parameter holding True.
            h.Wire(Host.Zui(n, GH_ParameterSide.Input, "H"), New Grasshopper.Kernel.Parameters.Param_Boolean(), True)
            Idle(2)
            Dim before = Host.Moved(CType(p(2), ConstraintLinkComp), New Point3d(20, 0, 0))
            GH_DocumentIO.Save(h.Doc, path)
            ' With every object removed before opening, the checks below can only read what came
            ' back from the file.
            For Each o In h.Doc.Objects.ToList() : h.Doc.RemoveObject(o, False) : Next

            h.Doc = GH_DocumentIO.Open(path)
            h.Canvas.Document = h.Doc
            Idle(3)
            Dim n2 = h.Doc.Objects.OfType(Of ConstraintNodeComp)().Single()
            Dim b2 = h.Doc.FindObject(p(2).InstanceGuid, True)
            Dim s2 = h.Doc.Objects.OfType(Of GH_NumberSlider)().Single()
            Assert.Equal(2, n2.Edges.Count)
            Assert.Equal(60.0, RhinoMath.ToDegrees(n2.DofRotateZ), 6)
            Assert.True(n2.HasUserLimits)
            Assert.Equal(120.0, RhinoMath.ToDegrees(n2.LimitMax), 6)
            Assert.Equal(s2.InstanceGuid, n2.DofSliderLinks.Single())
            ' DrawHandles stays off while IsHandlesFlagOn is true, so the flag is expected to
            ' follow the wired H input, whose True came back from the file.
            Assert.False(n2.DrawHandles)
            Assert.True(n2.IsHandlesFlagOn())
            Host.Near(before, Host.Moved(CType(b2, ConstraintLinkComp), New Point3d(20, 0, 0)))
            s2.SetSliderValue(90)
            Assert.Equal(90.0, RhinoMath.ToDegrees(n2.DofRotateZ), 6)
        End Using
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub CopyPaste_PastedGroupLinksOnlyAmongItself()
        Using h As New Host()
            Dim p = h.Chain()
            For Each o In p : o.Attributes.Selected = True : Next
            Dim pasted = GH_DocumentIO.Paste(h.Doc, GH_DocumentIO.Copy(h.Doc)).Cast(Of GraphPartComp)().ToList()
            Idle(1)
            Dim ids = pasted.Select(Function(x) x.InstanceGuid).ToList()
            Assert.Equal(3, pasted.Count)
            ' The chain's two edges are each stored on both their parts, so the three pasted parts
            ' hold four entries, all naming pasted ids.
            Assert.Equal(4, pasted.Sum(Function(x) x.Edges.Count))
            Assert.All(pasted, Sub(x) Assert.All(x.Edges, Sub(e) Assert.Contains(e.OtherId, ids)))
            Assert.Equal(2, p(1).Edges.Count)
            Assert.All(p, Sub(x) Assert.All(x.Edges, Sub(e) Assert.DoesNotContain(e.OtherId, ids)))
            ' One part pasted alone has no links.
            For Each o In h.Doc.Objects : o.Attributes.Selected = ReferenceEquals(o, p(1)) : Next
            Dim lone = CType(GH_DocumentIO.Paste(h.Doc, GH_DocumentIO.Copy(h.Doc)).Single(), GraphPartComp)
            Idle(1)
            Assert.Empty(lone.Edges)
            Assert.Equal(2, p(1).Edges.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ExportGraph_WritesTheReportWhereTheUserSays()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
        Using h As New Host()
            Dim p = h.Chain()
            CType(p(1), ConstraintNodeComp).CommitHandleNumeric(HandleKind.Rotate, 30)
            ' The user types the path into the dialog and presses Enter.
            Using user = Process.Start("bash", "-c ""xdotool search --sync --name 'Export Constraint Graph' windowfocus --sync; sleep 1; xdotool type --delay 10 '" & path & "'; xdotool key Return""")
                h.ClickMenu(p(2), "Export graph…")
                user.WaitForExit(10000)
            End Using
            Dim report = File.ReadAllText(path)
            For Each part In {"seed: Link(", "=== SHIFTED FROM REST ===", "rotateZ=30° (rest 0)", "=== KINEMATIC TREE (root-first) ===", "=== CLOSURES ===", "=== NODES ===", "=== LINKS ===", "=== EDGES (raw) ==="}
                Assert.Contains(part, report)
            Next
            Assert.Contains("Exported graph → " & path, CType(p(2), GH_Component).RuntimeMessages(GH_RuntimeMessageLevel.Remark))
            ' Cancelling writes nothing.
            File.Delete(path)
            ' This export starts from the Node, and Escape closes the dialog, so neither a file
            ' nor a remark may appear.
            Using user = Process.Start("bash", "-c ""xdotool search --sync --name 'Export Constraint Graph' windowfocus --sync; sleep 1; xdotool key Escape""")
                h.ClickMenu(p(1), "Export graph…")
                user.WaitForExit(10000)
            End Using
            Assert.False(File.Exists(path))
            Assert.Empty(CType(p(1), GH_Component).RuntimeMessages(GH_RuntimeMessageLevel.Remark))
        End Using
    End Sub
End Class
