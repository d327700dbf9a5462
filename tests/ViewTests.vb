Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Parameters
Imports GHConstrains.ConstraintHandles

''' <summary>What the user does and sees in the viewport.</summary>
Public Class ViewTests

    ''' <summary>Screen points along the straight way between two world points.</summary>
    Private Shared Function Path(h As Host, from As Point3d, [to] As Point3d, Optional steps As Integer = 12) As Point2d()
        ' This yields steps+1 points, both ends included. In VB, / on two Integers gives a Double,
        ' so i/steps is a true fraction and the default 12 steps space 13 points evenly.
        Return Enumerable.Range(0, steps + 1).Select(Function(i) h.View.At(from + ([to] - from) * (i / steps))).ToArray()
    End Function

    <Fact>
    Public Sub TipDrag_ChainFollowsTheCursor()
        Using h As New Host()
            Dim p = h.Chain()
            Dim b = CType(p(2), ConstraintLinkComp)
            ' B is selected first. Tip drags act only on a selected Link, as the four-bar test
            ' below shows.
            h.Canvas.ClickAt(Host.Body(b))
            ' A press just beside B picks nothing; a press on B puts the tip on its top face.
            h.View.Drag(Path(h, New Point3d(18, 1.15, 1), New Point3d(10, 8, 1)))
            Assert.False(b.HasTipLocal)
            h.View.Drag(Path(h, New Point3d(18, 0, 1), New Point3d(10, 8, 1)))
            ' LiveDrag is cleared once the drag has been released.
            Assert.False(b.LiveDrag)
            Assert.True(b.HasTipLocal)
            ' The press is at z=1, which is on B's top face, so the stored local pick point has Z
            ' equal to 1.
            Assert.Equal(1.0, b.TipLocal.Z, 6)
            ' The picked point is 8 units from the joint and ends over (10,8,0). That is a quarter
            ' turn, so the joint then reads 90°.
            Host.Near(New Point3d(10, 8, 0), Host.Moved(b, New Point3d(18, 0, 0)), 0.05)
            Assert.Equal(90.0, RhinoMath.ToDegrees(CType(p(1), ConstraintNodeComp).DofRotateZ), 0)
        End Using
    End Sub

    <Fact>
    Public Sub TipDrag_IgnoresUnselectedLinksAndKeepsLoopsShut()
        Using h As New Host()
            Dim p = h.FourBar()
            Dim crank = CType(p(1), ConstraintLinkComp)
            ' Lock unselected: nothing moves until the crank is selected.
            h.View.Drag(Path(h, New Point3d(0, 5, 1), New Point3d(3, 4, 1)))
            Assert.False(crank.HasTipLocal)
            h.Canvas.ClickAt(Host.Body(crank))
            h.View.Drag(Path(h, New Point3d(0, 5, 1), New Point3d(3, 4, 1)))
            Dim tip = Host.Moved(crank, New Point3d(0, 5, 0))
            ' The cursor ends at (3,4), which is 5 from the crank's pivot at the origin. Only a
            ' tip X past 2.5 is required to show the crank turned.
            Assert.True(tip.X > 2.5, "crank turned: " & tip.ToString())
            ' The tip must stay exactly 5 from the pivot, its length at rest.
            Assert.Equal(5.0, tip.DistanceTo(Point3d.Origin), 6)
            ' The coupler still meets the crank's tip and the rocker's: the loop is shut.
            Host.Near(tip, Host.Moved(CType(p(2), ConstraintLinkComp), New Point3d(0, 5, 0)), 0.001)
            ' The rocker's tip and the coupler's far end, both at (10,5,0) at rest, must still
            ' meet after the drag.
            Host.Near(Host.Moved(CType(p(3), ConstraintLinkComp), New Point3d(10, 5, 0)), Host.Moved(CType(p(2), ConstraintLinkComp), New Point3d(10, 5, 0)), 0.001)
        End Using
    End Sub

    <Fact>
    Public Sub HandleDrag_RotateFollowsTheCursorAndHoverHighlights()
        Using h As New Host()
            Dim p = h.Chain()
            Dim n = CType(p(1), ConstraintNodeComp)
            h.ClickMenu(n, "Draw handles")
            h.Canvas.ClickAt(Host.Body(n))
            ' At rest the rotate handle sits r from the joint along +X, and the hover and press
            ' below target that spot.
            Dim r = DisplayRadius(n)
            h.View.Hover(h.View.At(New Point3d(10 + r, 0, 0)))
            Assert.Equal(HandleKind.Rotate, n.HoverHandle)
            ' The drag passes (10+r,r) and ends at (10,2r), straight above the joint, so the
            ' cursor's angle about the joint is 90°.
            h.View.Drag(h.View.At(New Point3d(10 + r, 0, 0)), h.View.At(New Point3d(10 + r, r, 0)), h.View.At(New Point3d(10, 2 * r, 0)))
            Assert.Equal(90.0, RhinoMath.ToDegrees(n.DofRotateZ), 0)
            Host.Near(New Point3d(10, 10, 0), Host.Moved(CType(p(2), ConstraintLinkComp), New Point3d(20, 0, 0)), 0.3)
            ' With ticks on, a drag near a step latches onto it.
            h.Wire(Host.Zui(n, GH_ParameterSide.Input, "Tk"), New Param_Boolean(), True)
            h.Wire(n.Params.Input.Single(Function(q) q.NickName = "Tv"), New Param_Number(), 30.0)
            h.Solve()
            Dim a = RhinoMath.ToRadians(88)
            ' The press starts at (10,r), where the handle sits after the 90° turn, and the drag
            ' heads along 88°. With 30° ticks the nearest step is 90°, only 2° away, so the joint
            ' ends at exactly 90°.
            h.View.Drag(h.View.At(New Point3d(10, r, 0)), h.View.At(New Point3d(10 + r * Math.Cos(a), r * Math.Sin(a), 0)), h.View.At(New Point3d(10 + 2 * r * Math.Cos(a), 2 * r * Math.Sin(a), 0)))
            Assert.Equal(90.0, RhinoMath.ToDegrees(n.DofRotateZ), 6)
        End Using
    End Sub

    <Fact>
    Public Sub HandleDrag_SlideFollowsThePath()
        Using h As New Host()
            Dim a = h.Link(0, 10, 0)
            Dim n = h.Add(New ConstraintNodeComp(), 150, 100)
            a.ToggleEdgeWith(n, PortBottom, PortTop)
            h.ClickMenu(n, "Allow Sliding")
            h.ClickMenu(n, "Allow Rotation (plane Z)")
            ' The path runs along y=4 from x=0 to x=20. Its point nearest the origin is the end at
            ' (0,4,0), which is where the slide handle starts.
            CType(n.Params.Input(1), Param_Curve).SetPersistentData(New LineCurve(New Line(New Point3d(0, 4, 0), New Point3d(20, 4, 0))))
            h.ClickMenu(n, "Draw handles")
            h.Solve()
            h.Canvas.ClickAt(Host.Body(n))
            Dim start = SlideHandlePoint(n)
            Host.Near(New Point3d(0, 4, 0), start)
            h.View.Drag(Path(h, start, New Point3d(7, 6, 0)))
            ' The drag aims at x=7, 7 units along the path from the anchor, and the check compares
            ' to one decimal place.
            Assert.Equal(7.0, n.SlideDisplayValue(), 1)
        End Using
    End Sub

    ''' <summary>A view point where the Node's own picking finds the handle kind.</summary>
    Private Shared Function Find(h As Host, n As ConstraintNodeComp, kind As HandleKind) As Point2d
        ' Every third pixel is scanned, column by column, so the leftmost matching point is
        ' returned first. Only the Node's own picking decides the handle kind.
        For x = 0 To h.View.Width - 1 Step 3
            For y = 0 To h.View.Height - 1 Step 3
                Dim k = HandleKind.None, d = 0.0
                If TryPick(n, h.View.ActiveViewport, New Point(x, y), k, d) AndAlso k = kind Then Return New Point2d(x, y)
            Next
        Next
        ' The test fails outright if that handle kind is drawn nowhere in the view.
        Throw New Xunit.Sdk.XunitException("no " & kind.ToString() & " handle in view")
    End Function

    <Fact>
    Public Sub HandleDrag_BallAndLimitHandles()
        Using h As New Host()
            Dim p = h.Chain()
            Dim n = CType(p(1), ConstraintNodeComp)
            h.ClickMenu(n, "Draw handles")
            h.ClickMenu(n, "Limits")
            h.Canvas.ClickAt(Host.Body(n))
            ' Dragging the max limit handle back to 45° narrows the range.
            Dim r = DisplayRadius(n) * LimitRadiusFactor
            ' at45 lies at the limit radius along the 45° direction: r/√2 along both X and Y from
            ' the joint.
            Dim at45 = h.View.At(New Point3d(10 + r / Math.Sqrt(2), r / Math.Sqrt(2), 0))
            ' The drag starts wherever the max limit handle is found, passes a point 10 pixels
            ' above at45, and releases on at45.
            h.View.Drag(Find(h, n, HandleKind.RotateLimitMax), New Point2d(at45.X, at45.Y - 10), at45)
            Assert.InRange(RhinoMath.ToDegrees(n.LimitMax), 40.0, 50.0)
            ' Clicking Limits again turns them off. Ball is then enabled, and the Node is solved
            ' before its ball handles are searched for.
            h.ClickMenu(n, "Limits")
            h.ClickMenu(n, "Allow Ball")
            h.Solve()
            Dim start = Find(h, n, HandleKind.BallX)
            ' The X tilt handle is dragged 40 pixels up in two steps, and afterwards its tilt must
            ' differ from 0 at three decimal places.
            h.View.Drag(start, New Point2d(start.X, start.Y - 20), New Point2d(start.X, start.Y - 40))
            Dim tx = 0.0, ty = 0.0, tz = 0.0
            n.GetBallTiltAngles(tx, ty, tz)
            Assert.NotEqual(0.0, tx, 3)
            ' The look point sits where the X and Y curves cross; their samples win exact ties, so
            ' it is picked once Y is off the 15° sample grid. Seen at a slant it stands apart.
            n.CommitHandleNumeric(HandleKind.BallY, 7)
            h.View.ActiveViewport.SetCameraDirection(New Vector3d(1, 1, -1), False)
            Dim look = Find(h, n, HandleKind.BallLook)
            h.View.Drag(look, New Point2d(look.X + 30, look.Y), New Point2d(look.X + 60, look.Y))
            ' A is the scalar part of the quaternion, the cosine of half the rotation angle. Any
            ' value below 0.999999 means the look drag really turned the ball.
            Assert.True(n.BallQ.A < 0.999999)
            ' The ball turns B about the joint, which stays put.
            Host.Near(New Point3d(10, 0, 0), Host.Moved(CType(p(2), ConstraintLinkComp), New Point3d(10, 0, 0)))
        End Using
    End Sub

    Private Shared Function ValueBox() As Form
        ' This returns the single open value box, or Nothing once it has closed. SingleOrDefault
        ' would throw if two were open.
        Return Application.OpenForms.OfType(Of FormConstraintValueBox)().SingleOrDefault()
    End Function

    Private Shared Sub Type(box As Form, text As String, key As Keys)
        Dim tb = box.Controls.OfType(Of TextBox)().Single()
        tb.Text = text
        ' OnKeyDown is protected on Control, so it is reached through reflection. This runs the
        ' text box's key handling as if the key were pressed, with no real keyboard.
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tb, {New KeyEventArgs(key)})
    End Sub

    <Fact>
    Public Sub ValueBox_ClickOnAHandleOpensItAndEnterApplies()
        Using h As New Host()
            Dim p = h.Chain()
            Dim n = CType(p(1), ConstraintNodeComp)
            h.ClickMenu(n, "Draw handles")
            h.Canvas.ClickAt(Host.Body(n))
            Dim handle = h.View.At(New Point3d(10 + DisplayRadius(n), 0, 0))
            ' A drag given one point is a press and release in place, so this is a click on the
            ' handle. It opens the value box showing the current angle, 0.
            h.View.Drag(handle)
            Assert.Equal("0", ValueBox().Controls.OfType(Of TextBox)().Single().Text)
            ' The degree sign after the number is accepted.
            Type(ValueBox(), "45°", Keys.Enter)
            Assert.Null(ValueBox())
            Assert.Equal(45.0, RhinoMath.ToDegrees(n.DofRotateZ), 6)
            ' Unparseable or empty text applies nothing.
            For Each t In {"abc", ""}
                ' After the 45° turn the rotate handle lies r along the 45° direction, so each
                ' later click aims there.
                h.View.Drag(h.View.At(New Point3d(10, 0, 0) + New Vector3d(1, 1, 0) * (DisplayRadius(n) / Math.Sqrt(2))))
                Type(ValueBox(), t, Keys.Enter)
                Assert.Equal(45.0, RhinoMath.ToDegrees(n.DofRotateZ), 6)
            Next
            ' Escape, or a press on the canvas, ends the edit without a value.
            h.View.Drag(h.View.At(New Point3d(10, 0, 0) + New Vector3d(1, 1, 0) * (DisplayRadius(n) / Math.Sqrt(2))))
            Type(ValueBox(), "10", Keys.Escape)
            Assert.Null(ValueBox())
            h.View.Drag(h.View.At(New Point3d(10, 0, 0) + New Vector3d(1, 1, 0) * (DisplayRadius(n) / Math.Sqrt(2))))
            ' The text is set to 10 but never confirmed. The canvas press then closes the box, and
            ' the angle stays at 45°.
            ValueBox().Controls.OfType(Of TextBox)().Single().Text = "10"
            h.Canvas.ClickAt(New PointF(700, 550))
            Assert.Null(ValueBox())
            Assert.Equal(45.0, RhinoMath.ToDegrees(n.DofRotateZ), 6)
        End Using
    End Sub

    <Fact>
    Public Sub ValueBox_TakesTheCurrentCulturesDecimalComma()
        Dim before = Threading.Thread.CurrentThread.CurrentCulture
        ' German culture uses a comma as its decimal separator.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Using h As New Host()
                Dim a = h.Link(0, 10, 0)
                Dim n = h.Node(New Point3d(10, 0, 0), 150)
                a.ToggleEdgeWith(n, PortBottom, PortTop)
                h.ClickMenu(n, "Allow Sliding")
                h.ClickMenu(n, "Draw handles")
                h.Canvas.ClickAt(Host.Body(n))
                ' A click on the slide handle opens the box for the slide value.
                h.View.Drag(h.View.At(SlideHandlePoint(n)))
                Type(ValueBox(), "1,5", Keys.Enter)
                Assert.Equal(1.5, n.SlideDisplayValue(), 6)
            End Using
        Finally
            ' Restoring the culture in Finally keeps de-DE from carrying over to later tests on
            ' the same thread, even when an assert fails.
            Threading.Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub

    Private Shared Function HasColour(bmp As Bitmap, near As Point2d, test As Func(Of Color, Boolean)) As Boolean
        For dx = -6 To 6
            For dy = -6 To 6
                ' The search covers the 13×13 pixel square centred on near, and CInt rounds the
                ' centre to the nearest pixel.
                Dim x = CInt(near.X) + dx, y = CInt(near.Y) + dy
                ' Pixels outside the bitmap are skipped, because GetPixel throws for them.
                If x >= 0 AndAlso y >= 0 AndAlso x < bmp.Width AndAlso y < bmp.Height AndAlso test(bmp.GetPixel(x, y)) Then Return True
            Next
        Next
        Return False
    End Function

    <Fact>
    Public Sub HandleDisplay_ConduitDrawsHandlesGlyphsAndTipMarker()
        Using h As New Host()
            Dim p = h.Chain()
            Dim n = CType(p(1), ConstraintNodeComp)
            ' Orange here means strong red, mid green between 60 and 170, and little blue.
            Dim orange = Function(c As Color) c.R > 200 AndAlso c.G > 60 AndAlso c.G < 170 AndAlso c.B < 80
            ' A selected Node without handles shows its rotation glyph (32 px round).
            h.Canvas.ClickAt(Host.Body(n))
            Dim bmp = h.View.Render()
            Assert.True(HasColour(bmp, New Point2d(h.View.At(New Point3d(10, 0, 0)).X + 32, 300), orange))
            ' Handles on: the conduit draws the rotate handle at the handle radius.
            h.ClickMenu(n, "Draw handles")
            h.Canvas.ClickAt(Host.Body(n))
            bmp = h.View.Render()
            ' With handles on, the orange check moves to the rotate handle, r along +X from the
            ' joint.
            Assert.True(HasColour(bmp, h.View.At(New Point3d(10 + DisplayRadius(n), 0, 0)), orange))
            ' After a tip drag the tip marker shows where the Link was picked.
            Dim b = CType(p(2), ConstraintLinkComp)
            h.Canvas.ClickAt(Host.Body(b))
            h.View.Drag(Path(h, New Point3d(18, 0, 1), New Point3d(17, 3, 1)))
            Dim tip = b.TipLocal
            ' TipLocal is in B's own frame. CurrentXform moves it to B's posed world position
            ' before it is projected to the screen.
            tip.Transform(b.CurrentXform)
            ' The tip marker must match OrangeRed exactly, a stricter test than the orange range
            ' above.
            Assert.True(HasColour(h.View.Render(), h.View.At(tip), Function(c) c.ToArgb() = Color.OrangeRed.ToArgb()))
        End Using
    End Sub
End Class
