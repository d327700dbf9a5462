' Draws, hit-tests and drags the viewport gizmos of a ConstraintNodeComp: a slide grip on an axis
' or rest curve, a single-axis rotate ring, and a ball joint shown as X and Y iso-curves on a
' sphere plus a twist ring, each with optional limit ends and tick marks. Draw, TryPick and
' ApplyDrag rebuild their geometry from the same placement helpers, so drawn, picked and dragged
' positions agree. TryPick returns the nearest HandleKind. ApplyDrag maps a pick ray for that kind
' to new DOF or limit values, snaps them to ticks, then calls ClampBall and
' PublishAfterHandleEdit. SnapRotateLimitsIfClose and SnapBallLimitsIfClose later collapse limit
' ends that nearly coincide.
Imports System
Imports System.Drawing
Imports System.Globalization
Imports System.Linq
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect
Imports Rhino.Runtime

Module ConstraintHandles

    ''' <summary>
    ''' Pick tolerance in client pixels. TryPick starts its best squared distance at 14 × 14 = 196,
    ''' so a handle is hit only when its projection lies within 14 px of the cursor, and the nearest
    ''' such candidate wins.
    ''' </summary>
    Friend Const PickRadiusPx As Double = 14.0
    ''' Angular-limit handles sit at axis radius × <see cref="LimitRadiusFactor"/>.
    Friend Const LimitRadiusFactor As Double = 0.58
    ''' <summary>
    ''' Aliases LimitRadiusFactor, so changing that constant changes this one with it.
    ''' </summary>
    Friend Const BallLimitRadiusFactor As Double = LimitRadiusFactor
    ''' Radians (~2.5°): limit ends count as merged when their separation is smaller.
    Friend Const LimitMergeEps As Double = 0.044
    ''' Client pixels: limit ends closer on screen than this count as one merged control.
    Friend Const LimitSnapPx As Double = 12.0
    ''' When end labels overlap too closely, only the label farther from the current value is drawn.
    Friend Const LimitLabelHidePx As Double = 36.0
    ''' <summary>
    ''' Opaque white. AxisDrawColour substitutes it for an element's base colour while that element
    ''' is hovered, so the hovered part is recoloured rather than drawn a second time.
    ''' </summary>
    Private ReadOnly HoverColour As Color = Color.FromArgb(255, 255, 255, 255)

    ''' <summary>
    ''' Names each grabbable gizmo part. TryPick reports one, ApplyDrag dispatches on it, and the
    ''' draw routines compare it with comp.HoverHandle to choose hover colours and widths. When a
    ''' pair of limit ends appears merged, picking reports the matching ...LimitMax member for the
    ''' single merged control.
    ''' </summary>
    Friend Enum HandleKind
        None
        Slide
        Rotate
        BallX
        BallY
        RotateLimitMin
        RotateLimitMax
        BallZ
        BallXLimitMin
        BallXLimitMax
        BallYLimitMin
        BallYLimitMax
        BallZLimitMin
        BallZLimitMax
        BallLook
    End Enum

    ''' <summary>
    ''' Checks only the three user toggles. Each draw, pick and tick branch also requires the
    ''' matching AllowSlide, AllowRotate or AllowBall flag, so this can return True while nothing is
    ''' actually shown.
    ''' </summary>
    Friend Function AnyHandleEnabled(comp As ConstraintNodeComp) As Boolean
        If comp Is Nothing Then Return False
        Return comp.IsSlideHandleOn() OrElse comp.IsRotateHandleOn() OrElse comp.IsBallHandleOn()
    End Function

    ''' <summary>
    ''' Every gizmo size scales from this one value: the rotate ring at r, limit rings at 0.58 r,
    ''' the ball twist ring at 0.82 r, and the slide axis line out to ±1.2 r. With r = 10 the rotate
    ''' limit ring has radius 5.8 and the twist ring 8.2.
    ''' </summary>
    Friend Function DisplayRadius(comp As ConstraintNodeComp) As Double
        ' One radius for slide/rotate/ball handles (see HandleRadius).
        If comp Is Nothing Then Return 1.0
        Return comp.HandleRadius()
    End Function

    ''' <summary>
    ''' Preview-pipeline entry point. It forwards the args' display and viewport, and the
    ''' limit-label logic needs that viewport for its screen-space distances.
    ''' </summary>
    Friend Sub Draw(comp As ConstraintNodeComp, args As IGH_PreviewArgs)
        If args Is Nothing Then Return
        Draw(comp, args.Display, args.Viewport)
    End Sub

    ''' <summary>
    ''' Sequence: slide, rotate, ball, then ticks. The rotate gizmo is skipped whenever AllowBall is
    ''' set, so the rotate and ball gizmos are never drawn together; TryPick and DrawTickMarks apply
    ''' the same exclusion.
    ''' </summary>
    Friend Sub Draw(comp As ConstraintNodeComp, display As DisplayPipeline, vp As RhinoViewport)
        If comp Is Nothing OrElse display Is Nothing OrElse Not AnyHandleEnabled(comp) Then Return

        Dim radius As Double = DisplayRadius(comp)
        ' All handle placement starts from this plane; if it is not valid, nothing is drawn.
        Dim zeroPl As Plane = comp.ZeroDofWorldPlane()
        If Not zeroPl.IsValid Then Return

        ' Handles are edit affordances, so draw them through model geometry. This keeps them
        ' visible above meshes in shaded/rendered viewports, where 2D overlay lines lose depth.
        Dim prevDepth As DepthMode = display.DepthMode
        ' The previous depth mode is captured just above so the Finally block can put it back.
        ' Leaving AlwaysInFront set would affect whatever the pipeline draws after these handles.
        display.DepthMode = DepthMode.AlwaysInFront
        display.EnableDepthTesting(False)
        ' Any exception from EnableDepthWriting is ignored so the handles still draw. The same
        ' guard is used when depth writing is re-enabled.
        Try
            display.EnableDepthWriting(False)
        Catch
        End Try

        Try
            If comp.IsSlideHandleOn() AndAlso comp.AllowSlide Then
                DrawSlideHandle(comp, display, radius, zeroPl)
            End If
            If comp.IsRotateHandleOn() AndAlso comp.AllowRotate AndAlso Not comp.AllowBall Then
                DrawRotateHandle(comp, display, radius, zeroPl, vp)
            End If
            If comp.IsBallHandleOn() AndAlso comp.AllowBall Then
                ' Ball gizmos are drawn on BallHandlePlane. It keeps the zero plane's orientation
                ' but moves its origin to the slide grip when sliding is allowed; the other calls
                ' here get the unmoved plane.
                DrawBallHandles(comp, display, radius, BallHandlePlane(comp, zeroPl), vp)
            End If
            If AnyHandleEnabled(comp) AndAlso comp.IsTicksSnapOn() Then
                DrawTickMarks(comp, display, radius, zeroPl)
            End If
        Finally
            ' Runs even if a draw helper throws. It restores depth testing, depth writing and the
            ' saved mode, so the viewport state is not left altered.
            display.EnableDepthTesting(True)
            Try
                display.EnableDepthWriting(True)
            Catch
            End Try
            display.DepthMode = prevDepth
        End Try
    End Sub

    ''' <summary>
    ''' The grip sits at SlideHandlePoint. The guide is either the rest curve mapped into world
    ''' space or, without a curve, a straight line through the zero-plane origin along its Z axis.
    ''' With r = 10 that line runs from −12 to +12 units along the axis.
    ''' </summary>
    Private Sub DrawSlideHandle(comp As ConstraintNodeComp, display As DisplayPipeline, radius As Double, zeroPl As Plane)
        Dim origin As Point3d = SlideHandlePoint(comp, zeroPl)
        If Not origin.IsValid Then Return
        Dim col As Color = Color.FromArgb(230, 40, 160, 200)
        If comp.RestSlideCurve IsNot Nothing Then
            ' WorldSlideCurve returns a fresh duplicate, so it is disposed here after drawing.
            Using c As Curve = WorldSlideCurve(comp, zeroPl)
                If c IsNot Nothing Then
                    display.DrawCurve(c, Color.FromArgb(180, 40, 160, 200), 2)
                End If
            End Using
        Else
            Dim axis As Vector3d = zeroPl.ZAxis
            If axis.Unitize() Then
                Dim o As Point3d = zeroPl.Origin
                display.DrawLine(o - axis * radius * 1.2, o + axis * radius * 1.2,
                                 Color.FromArgb(160, 40, 160, 200), 1)
            End If
        End If
        display.DrawPoint(origin, PointStyle.RoundActivePoint, 7, col)
        DrawLabel(display, origin, FormatSlide(comp), col)
    End Sub

    ''' <summary>
    ''' Axis, origin and zero-angle reference come from the same helpers TryPick and ApplyDrag use.
    ''' The grip drawn at DofRotateZ is therefore where the drag maths expects it.
    ''' </summary>
    Private Sub DrawRotateHandle(comp As ConstraintNodeComp, display As DisplayPipeline,
                                 radius As Double, zeroPl As Plane, vp As RhinoViewport)
        Dim axis As Vector3d = RotateAxisWorld(comp, zeroPl)
        Dim origin As Point3d = RotateOriginWorld(comp, zeroPl)
        Dim xRef As Vector3d = RotateRefX(comp, zeroPl, axis)
        Dim a0 As Double
        Dim a1 As Double
        ' Both vectors are unitized in place before use; a degenerate axis or reference means
        ' nothing is drawn.
        If Not axis.Unitize() OrElse Not xRef.Unitize() Then Return
        GetRotateLimitAngles(comp, a0, a1)
        Dim posRadius As Double = radius
        Dim limRadius As Double = radius * LimitRadiusFactor
        Dim posCol As Color = Color.FromArgb(230, 230, 90, 30)
        Dim limCol As Color = Color.FromArgb(140, 220, 120, 40)
        Dim ringCol As Color = Color.FromArgb(200, 180, 80, 40)

        ' Without user limits the position ring is a full 0..2π circle drawn solid. With limits it
        ' is solid from a0 to a1 and dashed over the excluded remainder. The default 0..π/2 pair
        ' from GetRotateLimitAngles still feeds the limit handles below.
        Dim ringA0 As Double = a0
        Dim ringA1 As Double = a1
        If Not comp.HasUserLimits Then
            ringA0 = 0.0
            ringA1 = 2.0 * Math.PI
        End If

        DrawBallAxisCircle(display, origin, axis, xRef, posRadius, ringA0, ringA1, posCol, limCol)

        ' The limit ring, arc and end handles are drawn only when the component asks for limit UI;
        ' the position ring above does not depend on it.
        If comp.WantLimitUi() Then
            DrawAxisLimitCircle(display, origin, axis, xRef, limRadius, ringCol)

            ' Hover state only changes colours and line widths, never the geometry.
            Dim activeHover As HandleKind = comp.HoverHandle
            Dim hoverMin As Boolean = activeHover = HandleKind.RotateLimitMin
            Dim hoverMax As Boolean = activeHover = HandleKind.RotateLimitMax
            DrawAxisLimitHandles(display, vp, origin, axis, xRef, posRadius, limRadius, a0, a1,
                                 comp.DofRotateZ, ringCol, hoverMin, hoverMax)
        End If

        ' The grip sits on the full-radius ring at DofRotateZ. Its label is pushed outward by 4 %
        ' of the grip's distance from the ring centre.
        Dim posAngle As Double = comp.DofRotateZ
        Dim posPoint As Point3d = PointOnArc(origin, axis, xRef, posRadius, posAngle)
        display.DrawPoint(posPoint, PointStyle.RoundActivePoint, 7, posCol)
        DrawLabel(display, posPoint, FormatDeg(posAngle), posCol, origin, axis, 0.0, 0.04, True)  ' center the angle text
    End Sub

    ''' <summary>
    ''' Draws a radial stroke crossing the limit ring from 0.88 to 1.12 of rLim. When rPos exceeds
    ''' 1.05 × rLim, a dashed connector continues from the stroke's outer end out to the position
    ''' ring; the default rPos of −1 suppresses it. With rLim = 5.8 and rPos = 10, the stroke spans
    ''' 5.104 to 6.496 and the dashes run from 6.496 to 10.
    ''' </summary>
    Private Sub DrawLimitTick(display As DisplayPipeline, origin As Point3d, axis As Vector3d,
                              xRef As Vector3d, rLim As Double, angle As Double, col As Color,
                              Optional rPos As Double = -1.0)
        Dim p0 As Point3d = PointOnArc(origin, axis, xRef, rLim * 0.88, angle)
        Dim p1 As Point3d = PointOnArc(origin, axis, xRef, rLim * 1.12, angle)
        If p0.IsValid AndAlso p1.IsValid Then
            display.DrawLine(p0, p1, col, 2)
            If rPos > rLim * 1.05 Then
                Dim pLim As Point3d = PointOnArc(origin, axis, xRef, rLim * 1.12, angle)
                Dim pPos As Point3d = PointOnArc(origin, axis, xRef, rPos, angle)
                DrawDashedSegment(display, pLim, pPos, col, 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Dashes are measured in fractions of the segment: each dash covers 6 % of the length and is
    ''' followed by a 5 % gap. Dash starts fall at 0, 0.11, 0.22 … 0.99, which gives ten dashes, the
    ''' last clipped to 1 %. Invalid or nearly zero-length segments draw nothing.
    ''' </summary>
    Private Sub DrawDashedSegment(display As DisplayPipeline, a As Point3d, b As Point3d,
                                  col As Color, thickness As Integer)
        If display Is Nothing Then Return
        If Not a.IsValid OrElse Not b.IsValid Then Return
        Dim line As Vector3d = b - a
        Dim len As Double = line.Length
        If len < 0.000000001 Then Return
        If Not line.Unitize() Then Return
        Dim t As Double = 0.0
        While t < 0.999999999
            Dim t2 As Double = Math.Min(t + 0.06, 1.0)
            display.DrawLine(a + line * (len * t), a + line * (len * t2), col, thickness)
            t = t2 + 0.05
        End While
    End Sub

    ''' <summary>
    ''' Reads the current X, Y and twist angles and the three limit ranges from the component, then
    ''' draws in this order: the allowed sector (limit UI only), the X and Y iso-curves through the
    ''' look point, their limit ticks, the look line and grip with X/Y labels, and finally the twist
    ''' ring around the look direction with its grip.
    ''' </summary>
    Private Sub DrawBallHandles(comp As ConstraintNodeComp, display As DisplayPipeline, radius As Double,
                                zeroPl As Plane, vp As RhinoViewport)
        Dim angX As Double = 0.0
        Dim angY As Double = 0.0
        Dim angZ As Double = 0.0
        comp.GetBallTiltAngles(angX, angY, angZ)

        Dim xMin As Double = 0.0
        Dim xMax As Double = 0.0
        Dim yMin As Double = 0.0
        Dim yMax As Double = 0.0
        Dim zMin As Double = 0.0
        Dim zMax As Double = 0.0
        GetBallLimitAnglesX(comp, xMin, xMax)
        GetBallLimitAnglesY(comp, yMin, yMax)
        GetBallLimitAnglesZ(comp, zMin, zMax)
        Dim limitUiOn As Boolean = comp.WantLimitUi()
        ' With limit UI off, the X and Y ranges widen to −π..π and the twist range to 0..2π. The
        ' iso-curves then run over the whole sphere and the twist ring is drawn as one closed
        ' circle. TryPick widens the ranges the same way.
        If Not limitUiOn Then
            xMin = -Math.PI
            xMax = Math.PI
            yMin = -Math.PI
            yMax = Math.PI
            zMin = 0.0
            zMax = 2.0 * Math.PI
        End If

        Dim ballCenter As Point3d = zeroPl.Origin
        Dim zrAxis As Vector3d = Vector3d.Unset
        Dim zrRef As Vector3d = Vector3d.Unset
        ' The twist ring's axis is the current look direction, and its zero reference is the zero
        ' plane's X axis carried by the same rotation. angZ is therefore measured in a frame that
        ' tilts with the ball.
        BallLookTwistFrame(zeroPl, angX, angY, zrAxis, zrRef)

        Dim activeHover As HandleKind = comp.HoverHandle
        Dim colX As Color = Color.FromArgb(230, 200, 70, 70)
        Dim colY As Color = Color.FromArgb(230, 70, 160, 90)
        Dim colZ As Color = Color.FromArgb(230, 70, 110, 200)
        Dim xAxisCol As Color = AxisDrawColour(colX, activeHover = HandleKind.BallX)
        Dim yAxisCol As Color = AxisDrawColour(colY, activeHover = HandleKind.BallY)
        Dim zAxisCol As Color = AxisDrawColour(colZ, activeHover = HandleKind.BallZ)

        ' The look grip also lights up while BallX or BallY is hovered, because dragging either
        ' one moves the look point.
        Dim lookHover As Boolean =
            activeHover = HandleKind.BallLook OrElse activeHover = HandleKind.BallX OrElse
            activeHover = HandleKind.BallY
        Dim lookCol As Color = AxisDrawColour(Color.FromArgb(240, 255, 70, 170), lookHover)

        Dim colZRing As Color = Color.FromArgb(140, zAxisCol.R, zAxisCol.G, zAxisCol.B)

        ' The twist ring is 82 % of the sphere radius, and its limit ring scales that again by
        ' LimitRadiusFactor; r = 10 gives 8.2 and about 4.76.
        Dim ballZRad As Double = radius * 0.82
        Dim ballZLimRad As Double = ballZRad * LimitRadiusFactor

        If limitUiOn Then
            DrawBallAllowedSector(display, zeroPl, radius, xMin, xMax, yMin, yMax)
        End If

        Dim xLookW As Integer = If(activeHover = HandleKind.BallX, 3, 2)
        Dim yLookW As Integer = If(activeHover = HandleKind.BallY, 3, 2)
        ' The X iso-curve varies the X angle over its range with Y held at its current value. It
        ' is the path the look point follows when BallX is dragged; the next line is the Y
        ' counterpart with X held.
        DrawBallSectorIsoCurve(display, zeroPl, radius, xMin, xMax, angY, angY, 32, xAxisCol, xLookW)
        DrawBallSectorIsoCurve(display, zeroPl, radius, angX, angX, yMin, yMax, 32, yAxisCol, yLookW)

        If limitUiOn Then
            DrawBallLookLimitTicks(display, zeroPl, radius, xMin, xMax, angY, angY, colX,
                                   activeHover = HandleKind.BallXLimitMin, activeHover = HandleKind.BallXLimitMax)
            DrawBallLookLimitTicks(display, zeroPl, radius, angX, angX, yMin, yMax, colY,
                                   activeHover = HandleKind.BallYLimitMin, activeHover = HandleKind.BallYLimitMax)
        End If

        ' The look point is the sphere point for the current X/Y angles. The line from the centre
        ' is skipped when that point coincides with the centre.
        Dim lookPt As Point3d = BallSectorPoint(zeroPl, angX, angY, radius)
        Dim lookDir As Vector3d = lookPt - ballCenter
        If lookDir.Unitize() Then
            display.DrawLine(ballCenter, lookPt, lookCol, If(activeHover = HandleKind.BallLook, 3, 2))
        End If
        Dim lookMarkerSize As Integer = If(lookHover, 9, 7)
        display.DrawPoint(lookPt, PointStyle.RoundActivePoint, lookMarkerSize, lookCol)

        ' Both labels are anchored at the look point and shifted by ∓0.08 r along the tangent
        ' about the twist axis, so they sit side by side. TryPick places pick targets at these
        ' same offsets, which makes the X and Y labels themselves grabbable.
        DrawLabel(display, lookPt, "X " & FormatDeg(angX), xAxisCol, ballCenter, zrAxis, -0.08 * radius, 0.1, True)
        DrawLabel(display, lookPt, "Y " & FormatDeg(angY), yAxisCol, ballCenter, zrAxis, 0.08 * radius, 0.1, True)

        ' The twist ring is drawn solid over zMin..zMax and dashed over the remainder. With limit
        ' UI off that range is a full turn, so the ring is one closed circle.
        DrawBallAxisCircle(display, ballCenter, zrAxis, zrRef, ballZRad, zMin, zMax, zAxisCol, colZRing)
        If limitUiOn Then
            DrawAxisLimitCircle(display, ballCenter, zrAxis, zrRef, ballZLimRad, colZ)
            DrawAxisLimitHandles(display, vp, ballCenter, zrAxis, zrRef, ballZRad, ballZLimRad,
                                 zMin, zMax, angZ, colZ,
                                 activeHover = HandleKind.BallZLimitMin, activeHover = HandleKind.BallZLimitMax)
        End If
        Dim zHover As Boolean = activeHover = HandleKind.BallZ
        Dim zGripSize As Integer = If(zHover, 8, 7)
        ' The twist grip is placed with PointOnArc in the tilted frame at angZ, which is the same
        ' point TryPick tests for BallZ.
        Dim zHandlePt As Point3d = PointOnArc(ballCenter, zrAxis, zrRef, ballZRad, angZ)
        display.DrawPoint(zHandlePt, PointStyle.RoundActivePoint, zGripSize, zAxisCol)
        DrawLabel(display, zHandlePt, "Z " & FormatDeg(angZ), zAxisCol, ballCenter, zrAxis, 0.0, 0.04, True)  ' keep Z text level with the rotation gizmo
    End Sub

    Private Function AxisDrawColour(baseCol As Color, hovered As Boolean) As Color
        Return If(hovered, HoverColour, baseCol)
    End Function

    ''' <summary>
    ''' Marks the two ends of one iso-curve's limit range. Callers pass either a varying X range
    ''' with Y fixed (axA ≠ axB) or a varying Y range with X fixed, and xVaries selects which angle
    ''' the labels print. For an X range of −0.5..0.5 rad the labels read "-29°" and "29°". End dots
    ''' are size 8 when hovered and 5 otherwise.
    ''' </summary>
    Private Sub DrawBallLookLimitTicks(display As DisplayPipeline, zeroPl As Plane, radius As Double,
                                       axA As Double, axB As Double, ayA As Double, ayB As Double,
                                       baseCol As Color, hoverMin As Boolean, hoverMax As Boolean)
        Dim center As Point3d = zeroPl.Origin
        Dim p0 As Point3d = BallSectorPoint(zeroPl, axA, ayA, radius)
        Dim p1 As Point3d = BallSectorPoint(zeroPl, axB, ayB, radius)
        Dim colMin As Color = AxisDrawColour(baseCol, hoverMin)
        Dim colMax As Color = AxisDrawColour(baseCol, hoverMax)
        DrawSphereRadialTick(display, center, p0, colMin, If(hoverMin, 3, 2))
        DrawSphereRadialTick(display, center, p1, colMax, If(hoverMax, 3, 2))
        If p0.IsValid Then display.DrawPoint(p0, PointStyle.RoundActivePoint, If(hoverMin, 8, 5), colMin)
        If p1.IsValid Then display.DrawPoint(p1, PointStyle.RoundActivePoint, If(hoverMax, 8, 5), colMax)
        Dim xVaries As Boolean = Math.Abs(axB - axA) > 0.000000001
        DrawLabel(display, p0, FormatLimitDeg(If(xVaries, axA, ayA)), colMin, center, Nothing, 0.0, 0.06)
        DrawLabel(display, p1, FormatLimitDeg(If(xVaries, axB, ayB)), colMax, center, Nothing, 0.0, 0.06)
    End Sub

    ''' <summary>
    ''' Draws a stroke along the ray from the centre through the sphere point, from 0.9 to 1.08 of
    ''' that distance, so it crosses the sphere surface. Nothing is drawn when the point equals the
    ''' centre.
    ''' </summary>
    Private Sub DrawSphereRadialTick(display As DisplayPipeline, origin As Point3d,
                                     onSphere As Point3d, col As Color, Optional thickness As Integer = 2)
        Dim dir As Vector3d = onSphere - origin
        If Not dir.Unitize() Then Return
        Dim rad As Double = origin.DistanceTo(onSphere)
        Dim tA As Point3d = origin + dir * (rad * 0.9)
        Dim tB As Point3d = origin + dir * (rad * 1.08)
        display.DrawLine(tA, tB, col, thickness)
    End Sub

    ''' <summary>
    ''' Builds the frame for the twist ring. The outputs start as the untilted plane Z and X axes
    ''' and are returned as-is for an invalid plane. The product qY * qX applies the X tilt about
    ''' the plane X axis first and then the Y tilt about the plane Y axis. This is the same rotation
    ''' BallLookDirection uses, so the returned axis equals the look direction.
    ''' </summary>
    Private Sub BallLookTwistFrame(zeroPl As Plane, angX As Double, angY As Double,
                                   ByRef zAxis As Vector3d, ByRef zRef As Vector3d)
        zAxis = zeroPl.ZAxis
        zRef = zeroPl.XAxis
        If Not zeroPl.IsValid Then Return
        Dim qX As Quaternion = Quaternion.Rotation(angX, zeroPl.XAxis)
        Dim qY As Quaternion = Quaternion.Rotation(angY, zeroPl.YAxis)
        If Not qX.IsValid Then qX = Quaternion.Identity
        If Not qY.IsValid Then qY = Quaternion.Identity
        Dim q As Quaternion = qY * qX
        If Not q.IsValid Then q = Quaternion.Identity
        zAxis = RotVec(q, zeroPl.ZAxis)
        zRef = RotVec(q, zeroPl.XAxis)
    End Sub

    ''' <summary>
    ''' Passes the vector through unchanged when the quaternion is invalid.
    ''' </summary>
    Private Function RotVec(q As Quaternion, v As Vector3d) As Vector3d
        If Not q.IsValid Then Return v
        Return q.Rotate(v)
    End Function

    ''' <summary>
    ''' Outlines the allowed X/Y rectangle in angle space as it maps onto the sphere: two constant-X
    ''' edges, two constant-Y edges, then three interior lines each way at quarter steps. For X
    ''' −0.4..0.4 the interior constant-X lines sit at −0.2, 0 and 0.2. Nothing is drawn only when
    ''' both spans are below 1e-9.
    ''' </summary>
    Private Sub DrawBallAllowedSector(display As DisplayPipeline, zeroPl As Plane, radius As Double,
                                      x0 As Double, x1 As Double, y0 As Double, y1 As Double)
        If display Is Nothing OrElse Not zeroPl.IsValid OrElse radius < 0.000000001 Then Return
        Dim xs As Double = x1 - x0
        Dim ys As Double = y1 - y0
        If xs < 0.000000001 AndAlso ys < 0.000000001 Then Return
        Dim edgeCol As Color = Color.FromArgb(230, 255, 70, 170)
        Dim fillCol As Color = Color.FromArgb(140, 255, 70, 170)
        DrawBallSectorIsoCurve(display, zeroPl, radius, x0, x0, y0, y1, 24, edgeCol, 2)
        DrawBallSectorIsoCurve(display, zeroPl, radius, x1, x1, y0, y1, 24, edgeCol, 2)
        DrawBallSectorIsoCurve(display, zeroPl, radius, x0, x1, y0, y0, 24, edgeCol, 2)
        DrawBallSectorIsoCurve(display, zeroPl, radius, x0, x1, y1, y1, 24, edgeCol, 2)
        For k As Integer = 1 To 3
            Dim tx As Double = k / 4.0
            Dim ax As Double = x0 + xs * tx
            Dim ay As Double = y0 + ys * tx
            DrawBallSectorIsoCurve(display, zeroPl, radius, ax, ax, y0, y1, 24, fillCol, 1)
            DrawBallSectorIsoCurve(display, zeroPl, radius, x0, x1, ay, ay, 24, fillCol, 1)
        Next
    End Sub

    ''' <summary>
    ''' Samples the straight path from (ax0, ay0) to (ax1, ay1) in angle space at steps + 1 points
    ''' and joins consecutive sphere points with segments. A segment is skipped when either end is
    ''' Unset, so an invalid sample leaves a gap instead of a stray line. A steps value below 1 is
    ''' raised to 1.
    ''' </summary>
    Private Sub DrawBallSectorIsoCurve(display As DisplayPipeline, zeroPl As Plane, radius As Double,
                                       ax0 As Double, ax1 As Double, ay0 As Double, ay1 As Double,
                                       steps As Integer, col As Color, thickness As Integer)
        If steps < 1 Then steps = 1
        Dim prev As Point3d = Point3d.Unset
        For i As Integer = 0 To steps
            Dim t As Double = i / steps
            Dim ax As Double = ax0 + (ax1 - ax0) * t
            Dim ay As Double = ay0 + (ay1 - ay0) * t
            Dim pt As Point3d = BallSectorPoint(zeroPl, ax, ay, radius)
            If prev.IsValid AndAlso pt.IsValid Then
                display.DrawLine(prev, pt, col, thickness)
            End If
            prev = pt
        Next
    End Sub

    ''' <summary>
    ''' Places the look direction for the given angles on a sphere of the given radius about the
    ''' plane origin. Returns Unset if the direction cannot be unitized.
    ''' </summary>
    Private Function BallSectorPoint(zeroPl As Plane, angX As Double, angY As Double,
                                     radius As Double) As Point3d
        Dim look As Vector3d = BallLookDirection(zeroPl, angX, angY)
        If Not look.Unitize() Then Return Point3d.Unset
        Return zeroPl.Origin + look * radius
    End Function

    ''' <summary>
    ''' Rotates the plane Z axis by the X tilt (about plane X) and then by the Y tilt (about plane
    ''' Y); with angX = 0 and angY = π/2 the result is the plane X axis. Falls back to world Z for
    ''' an invalid plane and to plane Z for an invalid composite quaternion.
    ''' </summary>
    Private Function BallLookDirection(zeroPl As Plane, angX As Double, angY As Double) As Vector3d
        If Not zeroPl.IsValid Then Return Vector3d.ZAxis
        Dim qX As Quaternion = Quaternion.Rotation(angX, zeroPl.XAxis)
        Dim qY As Quaternion = Quaternion.Rotation(angY, zeroPl.YAxis)
        If Not qX.IsValid Then qX = Quaternion.Identity
        If Not qY.IsValid Then qY = Quaternion.Identity
        Dim q As Quaternion = qY * qX
        If Not q.IsValid Then Return zeroPl.ZAxis
        Return RotVec(q, zeroPl.ZAxis)
    End Function

    ''' Inverse of BallLookDirection: given a unit world direction (from ball center to sphere point), recover
    ''' (angX, angY) radians such that Quat(angY, YAxis) * Quat(angX, XAxis) * ZAxis matches. Zero-twist
    ''' solution (Rz stays at input plane orientation).
    Friend Function BallAnglesFromLookDir(zeroPl As Plane, look As Vector3d,
                                          ByRef angX As Double, ByRef angY As Double) As Boolean
        ' Both outputs are zeroed first, so a False return leaves (0, 0). Worked case: a look
        ' equal to the plane X axis gives xComp = 1, yComp = 0 and zComp = 0. That yields sx = 0,
        ' angX = 0, c = 1 and angY = atan2(1, 0) = π/2, which BallLookDirection maps back to plane
        ' X.
        angX = 0.0 : angY = 0.0
        If Not zeroPl.IsValid OrElse Not look.Unitize() Then Return False
        Dim xComp As Double = look * zeroPl.XAxis
        Dim yComp As Double = look * zeroPl.YAxis
        Dim zComp As Double = look * zeroPl.ZAxis
        ' xComp = cos(angX)*sin(angY), yComp = -sin(angX), zComp = cos(angX)*cos(angY).
        Dim sx As Double = -yComp
        ' Clamping keeps Asin defined when rounding leaves |yComp| slightly above 1. angX then
        ' lands in −π/2..π/2, so its cosine is never negative and dividing by it preserves Atan2's
        ' quadrant.
        If sx > 1.0 Then sx = 1.0
        If sx < -1.0 Then sx = -1.0
        angX = Math.Asin(sx)
        Dim c As Double = Math.Cos(angX)
        ' When the look points along ±plane Y the cosine vanishes and the Y angle is undefined, so
        ' it is set to 0 rather than divided by a near-zero value.
        If Math.Abs(c) < 0.00000001 Then
            angY = 0.0
        Else
            angY = Math.Atan2(xComp / c, zComp / c)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Draws a thin full circle at rLim in the plane spanned by the orthonormalised basis, using a
    ''' reduced alpha of limCol. Nothing is drawn if the basis or the plane is degenerate.
    ''' </summary>
    Private Sub DrawAxisLimitCircle(display As DisplayPipeline, origin As Point3d, axis As Vector3d,
                                    xRef As Vector3d, rLim As Double, limCol As Color)
        Dim ax As Vector3d = Vector3d.Unset, xr As Vector3d = Vector3d.Unset, yr As Vector3d = Vector3d.Unset
        If Not OrthonormalArcBasis(axis, xRef, ax, xr, yr) Then Return
        Dim pl As New Plane(origin, xr, yr)
        If Not pl.IsValid Then Return
        Dim cLim As New Circle(pl, rLim)
        If cLim.IsValid Then
            display.DrawCircle(cLim, Color.FromArgb(120, limCol.R, limCol.G, limCol.B), 1)
        End If
    End Sub

    ''' <summary>
    ''' Draws the arc between the limit ends on the limit ring, plus either one merged control at
    ''' the wrapped midpoint or two separate end controls. In the merged case, hovering either end
    ''' lights the single control, matching TryPick's habit of reporting a merged pair as the Max
    ''' kind.
    ''' </summary>
    Private Sub DrawAxisLimitHandles(display As DisplayPipeline, vp As RhinoViewport, origin As Point3d,
                                     axis As Vector3d, xRef As Vector3d, rPos As Double, rLim As Double,
                                     a0 As Double, a1 As Double, dofAng As Double, limCol As Color,
                                     Optional hoverMin As Boolean = False, Optional hoverMax As Boolean = False)
        Dim p0 As Point3d = PointOnArc(origin, axis, xRef, rLim, a0)
        Dim p1 As Point3d = PointOnArc(origin, axis, xRef, rLim, a1)
        ' Merging is decided by angle first and then by projected pixel distance, so the same
        ' limits can show as merged in one view and separate in another.
        Dim snapped As Boolean = LimitsAppearMerged(vp, p0, p1, a0, a1)
        Dim colMin As Color = AxisDrawColour(limCol, hoverMin OrElse (snapped AndAlso hoverMax))
        Dim colMax As Color = AxisDrawColour(limCol, hoverMax OrElse (snapped AndAlso hoverMin))
        Dim arcHover As Color = AxisDrawColour(limCol, hoverMin OrElse hoverMax)
        ' The arc between the ends is skipped when the two limits are equal.
        If Math.Abs(a1 - a0) > 0.000000001 Then
            Using arcC As ArcCurve = MakeArcCurve(origin, axis, xRef, rLim, a0, a1)
                If arcC IsNot Nothing Then display.DrawCurve(arcC, arcHover, If(hoverMin OrElse hoverMax, 3, 2))
            End Using
        End If
        If snapped Then
            Dim mid As Double = LimitMidAngle(a0, a1)
            Dim midHover As Boolean = hoverMin OrElse hoverMax
            Dim midCol As Color = AxisDrawColour(limCol, midHover)
            DrawLimitTick(display, origin, axis, xRef, rLim, mid, midCol, rPos)
            Dim pm As Point3d = PointOnArc(origin, axis, xRef, rLim, mid)
            If pm.IsValid Then display.DrawPoint(pm, PointStyle.RoundActivePoint, If(midHover, 8, 5), midCol)
            DrawLabel(display, pm, FormatLimitDeg(mid), midCol, origin, axis)
        Else
            DrawLimitTick(display, origin, axis, xRef, rLim, a0, colMin, rPos)
            DrawLimitTick(display, origin, axis, xRef, rLim, a1, colMax, rPos)
            If p0.IsValid Then display.DrawPoint(p0, PointStyle.RoundActivePoint, If(hoverMin, 8, 5), colMin)
            If p1.IsValid Then display.DrawPoint(p1, PointStyle.RoundActivePoint, If(hoverMax, 8, 5), colMax)
            ' When the ends project within 54 px of each other, their labels are pushed apart
            ' tangentially by 22 % of rLim in opposite directions.
            Dim labelOffset As Double = If(ScreenDistPx(vp, p0, p1) < 54.0, 0.22 * rLim, 0.0)
            Dim wl0 As Point3d = LabelWorldPoint(p0, origin, axis, -labelOffset)
            Dim wl1 As Point3d = LabelWorldPoint(p1, origin, axis, labelOffset)
            ' If the shifted labels are still within LimitLabelHidePx, only the label whose anchor
            ' is farther on screen from the position grip is drawn, and a tie keeps the max label.
            ' Without a viewport ScreenDistPx is infinite, so both labels are drawn unshifted.
            If ScreenDistPx(vp, wl0, wl1) < LimitLabelHidePx Then
                Dim pPos As Point3d = PointOnArc(origin, axis, xRef, rPos, dofAng)
                Dim dist0 As Double = ScreenDistPx(vp, wl0, pPos)
                Dim dist1 As Double = ScreenDistPx(vp, wl1, pPos)
                If dist1 >= dist0 Then
                    DrawLabel(display, p1, FormatLimitDeg(a1), colMax, origin, axis, labelOffset)
                Else
                    DrawLabel(display, p0, FormatLimitDeg(a0), colMin, origin, axis, -labelOffset)
                End If
            Else
                DrawLabel(display, p0, FormatLimitDeg(a0), colMin, origin, axis, -labelOffset)
                DrawLabel(display, p1, FormatLimitDeg(a1), colMax, origin, axis, labelOffset)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Splits a ring into a solid allowed span a0..a1 and a dashed remainder a1..a0 + 2π. A
    ''' negative span is shifted by 2π before the full-circle test, and a span within 1e-6 of 2π is
    ''' drawn as one closed circle before returning. For a0 = 0 and a1 = π/2, the solid arc is a
    ''' quarter turn and the dashed arc covers the other 3π/2.
    ''' </summary>
    Private Sub DrawBallAxisCircle(display As DisplayPipeline, origin As Point3d, axis As Vector3d,
                                   xRef As Vector3d, radius As Double, a0 As Double, a1 As Double,
                                   solidCol As Color, dashCol As Color)
        Dim ax As Vector3d = Vector3d.Unset, xr As Vector3d = Vector3d.Unset, yr As Vector3d = Vector3d.Unset
        If Not OrthonormalArcBasis(axis, xRef, ax, xr, yr) Then Return
        Dim pl As New Plane(origin, xr, yr)
        If Not pl.IsValid Then Return
        Dim twoPi As Double = 2.0 * Math.PI
        Dim span As Double = a1 - a0
        If span < 0.0 Then span += twoPi
        If span >= twoPi - 0.000001 Then
            ' Full 360: draw one closed circle (avoids a seam where a0 meets a1).
            Dim fullCircle As New Circle(pl, radius)
            If fullCircle.IsValid Then display.DrawCircle(fullCircle, solidCol, 2)
            Return
        End If
        ' MakeArcCurve can return Nothing when neither its three-point arc nor its fallback arc is
        ' valid. The sampled polyline then stands in for the solid part.
        If Math.Abs(a1 - a0) > 0.000000001 Then
            Using arcC As ArcCurve = MakeArcCurve(origin, ax, xr, radius, a0, a1)
                If arcC IsNot Nothing Then
                    display.DrawCurve(arcC, solidCol, 2)
                Else
                    DrawPolylineArc(display, origin, ax, xr, radius, a0, a1, solidCol, 2)
                End If
            End Using
        End If
        DrawDashedArc(display, origin, ax, xr, radius, a1, a0 + twoPi, dashCol)
    End Sub

    ''' <summary>
    ''' Approximates an arc with straight segments of at most 0.12 rad, and never fewer than 8. For
    ''' a quarter turn, 1.5708 / 0.12 = 13.09, which rounds up to 14 segments.
    ''' </summary>
    Private Sub DrawPolylineArc(display As DisplayPipeline, origin As Point3d, axis As Vector3d,
                                xRef As Vector3d, radius As Double, a0 As Double, a1 As Double,
                                col As Color, thickness As Integer)
        Dim dA As Double = a1 - a0
        If Math.Abs(dA) < 0.000000001 Then Return
        Dim steps As Integer = Math.Max(8, CInt(Math.Ceiling(Math.Abs(dA) / 0.12)))
        Dim prev As Point3d = PointOnArc(origin, axis, xRef, radius, a0)
        For i As Integer = 1 To steps
            Dim az As Double = a0 + dA * (i / steps)
            Dim cur As Point3d = PointOnArc(origin, axis, xRef, radius, az)
            If prev.IsValid AndAlso cur.IsValid Then display.DrawLine(prev, cur, col, thickness)
            prev = cur
        Next
    End Sub

    ''' <summary>
    ''' Walks the sweep in the sign of a1 − a0, drawing 0.1 rad dashes that start every 0.18 rad,
    ''' which leaves 0.08 rad gaps; the last dash is clipped to the span end. A 3π/2 remainder
    ''' (about 4.712 rad) gets 27 dashes starting at 0, 0.18 … 4.68.
    ''' </summary>
    Private Sub DrawDashedArc(display As DisplayPipeline, origin As Point3d, axis As Vector3d,
                              xRef As Vector3d, radius As Double, a0 As Double, a1 As Double, col As Color)
        Dim span As Double = a1 - a0
        If Math.Abs(span) < 0.000000001 OrElse radius < 0.000000001 Then Return
        Dim dashAngle As Double = 0.0
        Dim dir As Double = Math.Sign(span)
        If dir = 0.0 Then Return
        Dim totalAngle As Double = Math.Abs(span)
        While dashAngle < totalAngle - 0.000000001
            Dim s0 As Double = a0 + dir * dashAngle
            Dim dAngle As Double = Math.Min(0.1, totalAngle - dashAngle)
            Dim s1 As Double = a0 + dir * (dashAngle + dAngle)
            Dim dp0 As Point3d = PointOnArc(origin, axis, xRef, radius, s0)
            Dim dp1 As Point3d = PointOnArc(origin, axis, xRef, radius, s1)
            If dp0.IsValid AndAlso dp1.IsValid Then display.DrawLine(dp0, dp1, col, 1)
            dashAngle += 0.18
        End While
    End Sub

    ''' <summary>
    ''' Positions the text with LabelWorldPoint and draws it as 12 px 2D text, centred on the point
    ''' when centerText is set. Empty text or an invalid anchor draws nothing. Exceptions from
    ''' Draw2dText are swallowed so one failed label does not stop the rest of the gizmo.
    ''' </summary>
    Private Sub DrawLabel(display As DisplayPipeline, world As Point3d, text As String, col As Color,
                          Optional radialOut As Point3d = Nothing, Optional axis As Vector3d = Nothing,
                          Optional alongArc As Double = 0.0, Optional radialFactor As Double = 0.12,
                          Optional centerText As Boolean = False)
        If String.IsNullOrEmpty(text) OrElse Not world.IsValid Then Return
        Dim p As Point3d = LabelWorldPoint(world, radialOut, axis, alongArc, radialFactor)
        If Not p.IsValid Then Return
        Try
            display.Draw2dText(text, col, p, centerText, 12)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' alongArc is an absolute world length, while the radial push is proportional to the anchor's
    ''' distance from radialOut. Example: an anchor 10 units from radialOut with radialFactor 0.12
    ''' moves out to 11.2 units, and an alongArc of 0.8 then slides it 0.8 units along axis ×
    ''' radial.
    ''' </summary>
    Private Function LabelWorldPoint(world As Point3d, radialOut As Point3d, axis As Vector3d,
                                     alongArc As Double, Optional radialFactor As Double = 0.12) As Point3d
        If Not world.IsValid Then Return Point3d.Unset
        ' Push away from [radialOut] (e.g. rotate circle center) plus slide along [axis x radial].
        Dim p As Point3d = world
        If radialOut.IsValid AndAlso world.DistanceTo(radialOut) > 0.000000001 Then
            Dim vR As Vector3d = world - radialOut
            Dim beyond As Double = vR.Length * Math.Max(0.0, radialFactor)
            If Not vR.Unitize() Then Return p
            If beyond > 0.000000001 Then p = world + vR * beyond
            If Math.Abs(alongArc) > 0.000000000001 AndAlso axis.IsValid AndAlso axis.SquareLength > 0.000000000000000001 Then
                Dim ax As Vector3d = axis
                If ax.Unitize() Then
                    Dim tVec As Vector3d = Vector3d.CrossProduct(ax, vR)
                    If tVec.Unitize() Then p += tVec * alongArc
                End If
            End If
        End If
        Return p
    End Function

    ''' <summary>
    ''' Returns +∞ without a viewport or with an invalid point, so every "closer than" threshold
    ''' test in this module treats such points as far apart.
    ''' </summary>
    Private Function ScreenDistPx(vp As RhinoViewport, a As Point3d, b As Point3d) As Double
        If vp Is Nothing OrElse Not a.IsValid OrElse Not b.IsValid Then Return Double.PositiveInfinity
        Dim sa As Point2d = vp.WorldToClient(a)
        Dim sb As Point2d = vp.WorldToClient(b)
        Return sa.DistanceTo(sb)
    End Function

    ''' <summary>
    ''' Tests run in this order: raw angle closeness, then a full-turn check, then closeness after
    ''' unwrapping one end near the other, and finally a projected distance of at most LimitSnapPx.
    ''' In the full-turn check, a span within LimitMergeEps of a full turn is kept separate even
    ''' though its ends coincide in space (for example 0 and 6.26 rad).
    ''' </summary>
    Private Function LimitsAppearMerged(vp As RhinoViewport, p0 As Point3d, p1 As Point3d,
                                        a0 As Double, a1 As Double) As Boolean
        ' Near-identical angles already merge (avoids projection jitter while dragging limits together).
        If LimitsAreMerged(a0, a1) Then Return True
        Dim spanLo As Double = a0
        Dim spanHi As Double = a1
        If spanHi < spanLo Then
            Dim swap As Double = spanLo
            spanLo = spanHi
            spanHi = swap
        End If
        If spanHi - spanLo >= 2.0 * Math.PI - LimitMergeEps Then Return False
        If Math.Abs(UnwrapAngleNear(a1, a0) - a0) <= LimitMergeEps Then Return True
        Return ScreenDistPx(vp, p0, p1) <= LimitSnapPx
    End Function

    ''' <summary>
    ''' Unwraps a1 next to a0 before averaging, so the midpoint lies on the shorter arc between the
    ''' ends. With a0 = 3.0 and a1 = −3.0, a1 becomes −3.0 + 2π ≈ 3.283 and the midpoint is near π
    ''' rather than 0.
    ''' </summary>
    Friend Function LimitMidAngle(a0 As Double, a1 As Double) As Double
        Return 0.5 * (a0 + UnwrapAngleNear(a1, a0))
    End Function

    ''' <summary>
    ''' Used by the limit-snapping routines, which receive no viewport. Returning Nothing on any
    ''' failure makes them fall back to the angle-only merge test.
    ''' </summary>
    Private Function TryActiveViewport() As RhinoViewport
        Try
            Dim doc As RhinoDoc = RhinoDoc.ActiveDoc
            If doc Is Nothing OrElse doc.Views Is Nothing Then Return Nothing
            Dim v As RhinoView = doc.Views.ActiveView
            If v Is Nothing Then Return Nothing
            Return v.ActiveViewport
        Catch
            Return Nothing
        End Try
    End Function

    ' ── Pose-aware slide display ──

    ' Slide handle position in world space, matching PointOnSlideCurve(slide) under a Rigid pose.
    Friend Function SlideHandlePoint(comp As ConstraintNodeComp, Optional zeroPl As Plane = Nothing) As Point3d
        ' An invalid plane argument is replaced by ZeroDofWorldPlane. On a curve, DofSlide passes
        ' through ClampSlide, becomes a point on the rest curve, and is mapped from RestPlane to
        ' the zero plane. On the straight axis the point is origin + Z × DofSlide, with no clamp.
        If comp Is Nothing Then Return Point3d.Unset
        If Not zeroPl.IsValid Then zeroPl = comp.ZeroDofWorldPlane()

        If comp.RestSlideCurve IsNot Nothing Then
            Dim pt As Point3d = comp.PointOnSlideCurve(comp.ClampSlide(comp.DofSlide))
            Dim toWorld As Transform = Transform.PlaneToPlane(comp.RestPlane, zeroPl)
            If toWorld.IsValid Then pt.Transform(toWorld)
            Return pt
        Else
            Dim slideAxis As Vector3d = zeroPl.ZAxis
            If Not slideAxis.Unitize() Then Return zeroPl.Origin
            Return zeroPl.Origin + slideAxis * comp.DofSlide
        End If
    End Function

    ' Slide curve in world space under the current Rigid pose.
    Friend Function WorldSlideCurve(comp As ConstraintNodeComp, zeroPl As Plane) As Curve
        ' Duplicates the rest curve so the stored one is not transformed; the caller owns the copy
        ' and disposes it. An invalid transform leaves the copy in rest coordinates.
        If comp Is Nothing OrElse comp.RestSlideCurve Is Nothing Then Return Nothing
        Dim c As Curve = comp.RestSlideCurve.DuplicateCurve()
        Dim toWorld As Transform = Transform.PlaneToPlane(comp.RestPlane, zeroPl)
        If toWorld.IsValid Then c.Transform(toWorld)
        Return c
    End Function

    ''' <summary>
    ''' When rotation about the curve is active, the axis is the rest curve's tangent at the clamped
    ''' slide length, mapped into the zero plane's frame. Otherwise, or if that tangent cannot be
    ''' unitized, it is the zero plane's Z axis.
    ''' </summary>
    Friend Function RotateAxisWorld(comp As ConstraintNodeComp, zeroPl As Plane) As Vector3d
        If comp.RotateAboutCurveActive() Then
            Dim arcLen As Double = comp.ClampSlide(comp.DofSlide)
            Dim rawTangent As Vector3d = comp.CurveTangentAtLength(arcLen)
            If rawTangent.Unitize() Then
                Dim toWorld As Transform = Transform.PlaneToPlane(comp.RestPlane, zeroPl)
                rawTangent.Transform(toWorld)
                rawTangent.Unitize()
                Return rawTangent
            End If
        End If
        Return zeroPl.ZAxis
    End Function

    ''' <summary>
    ''' The rotation centre rides on the slide grip whenever sliding is allowed, which keeps the
    ''' rotate and slide gizmos attached.
    ''' </summary>
    Friend Function RotateOriginWorld(comp As ConstraintNodeComp, zeroPl As Plane) As Point3d
        If comp IsNot Nothing AndAlso comp.AllowSlide Then Return SlideHandlePoint(comp, zeroPl)
        Return zeroPl.Origin
    End Function

    ''' <summary>
    ''' Keeps the zero plane's X and Y axes and only moves the origin to the slide grip, so ball
    ''' angles keep the same meaning while the centre slides.
    ''' </summary>
    Friend Function BallHandlePlane(comp As ConstraintNodeComp, zeroPl As Plane) As Plane
        If Not zeroPl.IsValid Then Return zeroPl
        If comp Is Nothing OrElse Not comp.AllowSlide Then Return zeroPl
        Dim slidePt As Point3d = SlideHandlePoint(comp, zeroPl)
        If Not slidePt.IsValid Then Return zeroPl
        Return New Plane(slidePt, zeroPl.XAxis, zeroPl.YAxis)
    End Function

    ''' <summary>
    ''' Chooses the direction of angle 0 on the rotate ring. The preferred reference is plane X, or,
    ''' when rotating about the curve, the curve's parallel-frame X mapped to world; its axial
    ''' component is removed. If nothing remains, the fallbacks are tried in turn: plane Y, axis ×
    ''' world Z, axis × world X, and finally world X.
    ''' </summary>
    Friend Function RotateRefX(comp As ConstraintNodeComp, zeroPl As Plane, axis As Vector3d) As Vector3d
        Dim ax As Vector3d = axis
        If Not ax.Unitize() Then Return zeroPl.XAxis

        Dim refX As Vector3d = zeroPl.XAxis
        If comp.RotateAboutCurveActive() AndAlso comp.RestSlideCurve IsNot Nothing Then
            Dim arcLen As Double = comp.ClampSlide(comp.DofSlide)
            Dim pTan As Plane = comp.ParallelFrameAtLength(arcLen)
            If pTan.IsValid Then
                refX = pTan.XAxis
                Dim toWorld As Transform = Transform.PlaneToPlane(comp.RestPlane, zeroPl)
                If toWorld.IsValid Then refX.Transform(toWorld)
            End If
        End If

        refX -= ax * (refX * ax)
        If refX.Unitize() Then Return refX

        Dim alt As Vector3d = zeroPl.YAxis - ax * (zeroPl.YAxis * ax)
        If alt.Unitize() Then Return alt

        Dim perp As Vector3d = Vector3d.CrossProduct(ax, Vector3d.ZAxis)
        If Not perp.Unitize() Then perp = Vector3d.CrossProduct(ax, Vector3d.XAxis)
        If perp.Unitize() Then Return perp

        Return Vector3d.XAxis
    End Function

    ''' <summary>
    ''' Adds or subtracts whole turns until raw lies within π of reference. Example: raw 3.0 against
    ''' reference −3.0 becomes 3.0 − 2π ≈ −3.283, only 0.283 away. The drag code uses this so an
    ''' angle crossing ±π continues smoothly instead of jumping a full turn.
    ''' </summary>
    Friend Function UnwrapAngleNear(raw As Double, reference As Double) As Double
        Dim a As Double = raw
        Dim twoPi As Double = 2.0 * Math.PI
        While a - reference > Math.PI
            a -= twoPi
        End While
        While a - reference < -Math.PI
            a += twoPi
        End While
        Return a
    End Function

    ''' <summary>
    ''' The result lies in −π..π; it is applied after clamping so stored angles stay in that range.
    ''' </summary>
    Friend Function WrapAngleToPi(radians As Double) As Double
        Return UnwrapAngleNear(radians, 0.0)
    End Function

    ''' Keep a min/max pair so abs(max-min) <= 2pi. When [isMinHandle], the fixed handle is [a1]. When dragging max, fixed is [a0].
    Friend Sub ClampLimitPairBySpan(ByRef a0 As Double, ByRef a1 As Double, isMinHandle As Boolean)
        ' Only the dragged end moves. Dragging min past max collapses min onto max, and a span
        ' over a full turn pulls the dragged end back to exactly 2π away. Example with
        ' isMinHandle: a0 = −7 and a1 = 0 give a0 = −2π. Non-finite inputs become 0 first.
        If Not Double.IsFinite(a0) Then a0 = 0.0
        If Not Double.IsFinite(a1) Then a1 = 0.0
        Dim twoPi As Double = 2.0 * Math.PI
        If isMinHandle Then
            If a0 > a1 Then a0 = a1
            If a1 - a0 > twoPi Then a0 = a1 - twoPi
        Else
            If a1 < a0 Then a1 = a0
            If a1 - a0 > twoPi Then a1 = a0 + twoPi
        End If
    End Sub

    ''' After drag or persist import: enforce angular min <= max and arc span for [a1-a0] at most 2pi.
    Friend Sub NormalizeLimitPairSpan(ByRef a0 As Double, ByRef a1 As Double)
        ' Unlike ClampLimitPairBySpan, this swaps reversed ends and then trims the max end.
        ' Example: a0 = 2 and a1 = −6 swap to −6..2, a span of 8, so a1 becomes −6 + 2π ≈ 0.283.
        If Not Double.IsFinite(a0) Then a0 = 0.0
        If Not Double.IsFinite(a1) Then a1 = 0.0
        If a1 < a0 Then
            Dim swap As Double = a0
            a0 = a1
            a1 = swap
        End If
        Dim twoPi As Double = 2.0 * Math.PI
        If a1 - a0 > twoPi Then a1 = a0 + twoPi
    End Sub

    ''' Wrap an angle in degrees to [0, 360).
    Friend Function WrapDeg0To360(degrees As Double) As Double
        ' VB's Mod keeps the dividend's sign, so negative results are lifted by 360 (−90 becomes
        ' 270). Values within 1e-9 of 360 fold to 0, so "360°" is never printed. Non-finite input
        ' yields 0.
        If Not Double.IsFinite(degrees) Then Return 0.0
        Dim w As Double = degrees Mod 360.0
        If w < 0.0 Then w += 360.0
        If w >= 359.999999999 Then w = 0.0
        Return w
    End Function

    ''' <summary>
    ''' Without user limits the range defaults to 0..π/2, a quarter turn. Either way the pair comes
    ''' back sorted, so callers can treat a0 as the min end.
    ''' </summary>
    Friend Sub GetRotateLimitAngles(comp As ConstraintNodeComp, ByRef a0 As Double, ByRef a1 As Double)
        If comp.HasUserLimits Then
            a0 = comp.LimitMin
            a1 = comp.LimitMax
        Else
            a0 = 0.0
            a1 = Math.PI / 2.0
        End If
        If a1 < a0 Then
            Dim swap As Double = a0
            a0 = a1
            a1 = swap
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for ball X: the stored user limits or the 0..π/2 default, returned sorted. The
    ''' Y and Z versions below differ only in which properties they read.
    ''' </summary>
    Friend Sub GetBallLimitAnglesX(comp As ConstraintNodeComp, ByRef a0 As Double, ByRef a1 As Double)
        If comp.HasUserBallLimitX Then
            a0 = comp.LimitBallXMin
            a1 = comp.LimitBallXMax
        Else
            a0 = 0.0
            a1 = Math.PI / 2.0
        End If
        If a1 < a0 Then
            Dim swap As Double = a0
            a0 = a1
            a1 = swap
        End If
    End Sub

    Friend Sub GetBallLimitAnglesY(comp As ConstraintNodeComp, ByRef a0 As Double, ByRef a1 As Double)
        If comp.HasUserBallLimitY Then
            a0 = comp.LimitBallYMin
            a1 = comp.LimitBallYMax
        Else
            a0 = 0.0
            a1 = Math.PI / 2.0
        End If
        If a1 < a0 Then
            Dim swap As Double = a0
            a0 = a1
            a1 = swap
        End If
    End Sub

    Friend Sub GetBallLimitAnglesZ(comp As ConstraintNodeComp, ByRef a0 As Double, ByRef a1 As Double)
        If comp.HasUserBallLimitZ Then
            a0 = comp.LimitBallZMin
            a1 = comp.LimitBallZMax
        Else
            a0 = 0.0
            a1 = Math.PI / 2.0
        End If
        If a1 < a0 Then
            Dim swap As Double = a0
            a0 = a1
            a1 = swap
        End If
    End Sub

    ''' <summary>
    ''' Compares the raw difference only, without wrapping; two ends a full turn apart are not
    ''' merged here.
    ''' </summary>
    Friend Function LimitsAreMerged(a0 As Double, a1 As Double) As Boolean
        Return Math.Abs(a1 - a0) <= LimitMergeEps
    End Function

    ''' <summary>
    ''' Builds a right-handed basis: ax is the unit axis, xr is the reference with its axial part
    ''' removed, and yr = ax × xr. Angles in this basis increase counter-clockwise when ax points
    ''' toward the viewer. Returns False if the axis is zero or xRef is parallel to it.
    ''' </summary>
    Private Function OrthonormalArcBasis(axis As Vector3d, xRef As Vector3d,
                                         ByRef ax As Vector3d, ByRef xr As Vector3d,
                                         ByRef yr As Vector3d) As Boolean
        ax = axis
        xr = xRef
        yr = Vector3d.Unset
        If Not ax.Unitize() Then Return False
        xr = xr - ax * (xr * ax)
        If Not xr.Unitize() Then Return False
        yr = Vector3d.CrossProduct(ax, xr)
        If Not yr.Unitize() Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Angle 0 lies along xr and π/2 along yr, so PointOnArc(o, Z, X, 2, π/2) is o + 2·Y.
    ''' Degenerate input gives Unset, which callers test with IsValid.
    ''' </summary>
    Friend Function PointOnArc(origin As Point3d, axis As Vector3d, xRef As Vector3d,
                               radius As Double, angle As Double) As Point3d
        Dim ax As Vector3d = Vector3d.Unset, xr As Vector3d = Vector3d.Unset, yr As Vector3d = Vector3d.Unset
        If Not OrthonormalArcBasis(axis, xRef, ax, xr, yr) Then Return Point3d.Unset
        Return origin + (xr * Math.Cos(angle) + yr * Math.Sin(angle)) * radius
    End Function

    ''' Build an ArcCurve for UI sweep a0 -> a1 (same radians values as <see cref="PointOnArc"/>).
    Friend Function MakeArcCurve(origin As Point3d, axis As Vector3d, xRef As Vector3d,
                                 radius As Double, a0 As Double, a1 As Double) As ArcCurve
        ' Builds the arc through the start, mid-angle and end points, so the sweep follows a0 → a1
        ' exactly, reflex spans included. Spans within 1e-6 of a full turn return Nothing because
        ' start and end would coincide. The fallback arc is the span angle laid out from xr and
        ' then rotated by a0 about the axis.
        If Math.Abs(a1 - a0) < 0.000000001 Then Return Nothing
        Dim ax As Vector3d = Vector3d.Unset, xr As Vector3d = Vector3d.Unset, yr As Vector3d = Vector3d.Unset
        If Not OrthonormalArcBasis(axis, xRef, ax, xr, yr) Then Return Nothing
        Dim pl As New Plane(origin, xr, yr)
        If Not pl.IsValid Then Return Nothing
        Dim span As Double = a1 - a0
        Dim maxMag As Double = 2.0 * Math.PI - 0.000001
        If Math.Abs(span) >= maxMag Then Return Nothing
        Dim p0 As Point3d = PointOnArc(origin, ax, xr, radius, a0)
        Dim pMid As Point3d = PointOnArc(origin, ax, xr, radius, a0 + span * 0.5)
        Dim p1 As Point3d = PointOnArc(origin, ax, xr, radius, a1)
        If Not p0.IsValid OrElse Not pMid.IsValid OrElse Not p1.IsValid Then Return Nothing
        Dim tri As New Arc(p0, pMid, p1)
        If Not tri.IsValid Then
            Dim ap As New Arc(pl, radius, span)
            If Not ap.IsValid Then Return Nothing
            Dim tr As Transform = Transform.Rotation(a0, ax, origin)
            ap.Transform(tr)
            If Not ap.IsValid Then Return Nothing
            Return New ArcCurve(ap)
        End If
        Return New ArcCurve(tri)
    End Function

    Friend Function FormatDeg(radians As Double) As String
        ' Wraps to 0..360 before formatting with up to two decimals: −π/2 prints "270°" and
        ' 1.23456 rad prints "70.74°".
        Return WrapDeg0To360(RhinoMath.ToDegrees(radians)).ToString("0.##", CultureInfo.InvariantCulture) & "°"
    End Function

    ''' <summary>Numeric limit labels use whole degrees to reduce on-screen crowding.</summary>
    Friend Function FormatLimitDeg(radians As Double) As String
        ' Not wrapped, and rounded away from zero to whole degrees: a limit of −0.5 rad prints
        ' "-29°", and a value of exactly 2.5° prints "3°".
        Return Math.Round(RhinoMath.ToDegrees(radians), MidpointRounding.AwayFromZero).ToString("0",
            CultureInfo.InvariantCulture) & "°"
    End Function

    Friend Function FormatSlide(comp As ConstraintNodeComp) As String
        ' Uses up to three decimals in the invariant culture, so the text does not depend on the
        ' user's locale.
        Return comp.SlideDisplayValue().ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Projects the candidates of each enabled gizmo to client pixels and keeps the nearest one
    ''' within PickRadiusPx. Candidates are checked in a fixed order, and ConsiderPick replaces on
    ''' ties, so a later candidate at equal distance wins. BallLook uses the strict test. pickDistSq
    ''' returns the squared pixel distance, which is 196 when nothing was hit.
    ''' </summary>
    Friend Function TryPick(comp As ConstraintNodeComp, vp As RhinoViewport, clientPt As System.Drawing.Point, ByRef kind As HandleKind, ByRef pickDistSq As Double) As Boolean
        kind = HandleKind.None
        pickDistSq = Double.MaxValue
        If comp Is Nothing OrElse vp Is Nothing OrElse Not AnyHandleEnabled(comp) Then Return False

        ' The pose is refreshed before the zero plane is read, so picking uses current positions
        ' even if no redraw has happened since the graph changed.
        comp.EnsureGraphPose()
        Dim zeroPl As Plane = comp.ZeroDofWorldPlane()
        If Not zeroPl.IsValid Then Return False

        Dim radius As Double = DisplayRadius(comp)
        Dim cur As New Point2d(clientPt.X, clientPt.Y)
        Dim bestSq As Double = PickRadiusPx * PickRadiusPx
        Dim hit As HandleKind = HandleKind.None

        If comp.IsSlideHandleOn() AndAlso comp.AllowSlide Then
            ConsiderPick(vp, cur, SlideHandlePoint(comp, zeroPl), HandleKind.Slide, bestSq, hit)
        End If

        ' Same exclusion as Draw: there is no rotate gizmo when the ball is allowed.
        If comp.IsRotateHandleOn() AndAlso comp.AllowRotate AndAlso Not comp.AllowBall Then
            Dim rAxis As Vector3d = RotateAxisWorld(comp, zeroPl)
            Dim rOrigin As Point3d = RotateOriginWorld(comp, zeroPl)
            Dim rRefX As Vector3d = RotateRefX(comp, zeroPl, rAxis)
            Dim pickRP As Double = radius
            Dim pickRL As Double = radius * LimitRadiusFactor
            Dim la0 As Double
            Dim la1 As Double
            GetRotateLimitAngles(comp, la0, la1)

            Dim pickPos As Point3d = PointOnArc(rOrigin, rAxis, rRefX, pickRP, comp.DofRotateZ)
            ConsiderPick(vp, cur, pickPos, HandleKind.Rotate, bestSq, hit)

            If comp.WantLimitUi() Then
                Dim p0 As Point3d = PointOnArc(rOrigin, rAxis, rRefX, pickRL, la0)
                Dim p1 As Point3d = PointOnArc(rOrigin, rAxis, rRefX, pickRL, la1)
                ' A merged pair is offered as one target at the wrapped midpoint and reported as
                ' RotateLimitMax, so dragging it moves the max end.
                If LimitsAppearMerged(vp, p0, p1, la0, la1) Then
                    ConsiderPick(vp, cur, PointOnArc(rOrigin, rAxis, rRefX, pickRL, LimitMidAngle(la0, la1)), HandleKind.RotateLimitMax, bestSq, hit)
                Else
                    ConsiderPick(vp, cur, p0, HandleKind.RotateLimitMin, bestSq, hit)
                    ConsiderPick(vp, cur, p1, HandleKind.RotateLimitMax, bestSq, hit)
                End If
            End If
        End If

        If comp.IsBallHandleOn() AndAlso comp.AllowBall Then
            Dim bPlane As Plane = BallHandlePlane(comp, zeroPl)
            Dim angX As Double = 0.0, angY As Double = 0.0, angZ As Double = 0.0
            comp.GetBallTiltAngles(angX, angY, angZ)
            Dim ballCenter As Point3d = bPlane.Origin
            Dim zrAxis As Vector3d = Vector3d.Unset, zrRef As Vector3d = Vector3d.Unset
            BallLookTwistFrame(bPlane, angX, angY, zrAxis, zrRef)
            Dim xL0 As Double = 0.0, xL1 As Double = 0.0, yL0 As Double = 0.0, yL1 As Double = 0.0, zL0 As Double = 0.0, zL1 As Double = 0.0
            GetBallLimitAnglesX(comp, xL0, xL1)
            GetBallLimitAnglesY(comp, yL0, yL1)
            GetBallLimitAnglesZ(comp, zL0, zL1)
            Dim limitUiOn As Boolean = comp.WantLimitUi()
            If Not limitUiOn Then
                xL0 = -Math.PI
                xL1 = Math.PI
                yL0 = -Math.PI
                yL1 = Math.PI
                zL0 = 0.0
                zL1 = 2.0 * Math.PI
            End If

            ' The X and Y iso-curves are sampled at 25 points each, so grabbing anywhere along a
            ' curve picks BallX or BallY, not only at the look point.
            ConsiderPickIso(vp, cur, bPlane, radius, xL0, xL1, angY, angY, HandleKind.BallX, bestSq, hit)
            ConsiderPickIso(vp, cur, bPlane, radius, angX, angX, yL0, yL1, HandleKind.BallY, bestSq, hit)

            Dim lookLabelPt As Point3d = BallSectorPoint(bPlane, angX, angY, radius)
            ' These targets sit where DrawBallHandles places the X and Y labels, with the same
            ' ∓0.08 r offset and 0.1 radial factor, which makes the labels grabbable.
            ConsiderPick(vp, cur, LabelWorldPoint(lookLabelPt, ballCenter, zrAxis, -0.08 * radius, 0.1), HandleKind.BallX, bestSq, hit)
            ConsiderPick(vp, cur, LabelWorldPoint(lookLabelPt, ballCenter, zrAxis, 0.08 * radius, 0.1), HandleKind.BallY, bestSq, hit)

            Dim ballZRad As Double = radius * 0.82
            Dim ballZLimRad As Double = ballZRad * LimitRadiusFactor
            ConsiderPick(vp, cur, PointOnArc(ballCenter, zrAxis, zrRef, ballZRad, angZ),
                         HandleKind.BallZ, bestSq, hit)
            ' Besides the grip, the twist ring itself is sampled over zL0..zL1, which covers the
            ' whole ring when limit UI is off.
            ConsiderPickRing(vp, cur, ballCenter, zrAxis, zrRef, ballZRad, zL0, zL1, HandleKind.BallZ, bestSq, hit)
            If limitUiOn Then
                Dim pxLo As Point3d = BallSectorPoint(bPlane, xL0, angY, radius)
                Dim pxHi As Point3d = BallSectorPoint(bPlane, xL1, angY, radius)
                Dim pyLo As Point3d = BallSectorPoint(bPlane, angX, yL0, radius)
                Dim pyHi As Point3d = BallSectorPoint(bPlane, angX, yL1, radius)
                If LimitsAppearMerged(vp, pxLo, pxHi, xL0, xL1) Then
                    ConsiderPick(vp, cur, BallSectorPoint(bPlane, LimitMidAngle(xL0, xL1), angY, radius), HandleKind.BallXLimitMax, bestSq, hit)
                Else
                    ConsiderPick(vp, cur, pxLo, HandleKind.BallXLimitMin, bestSq, hit)
                    ConsiderPick(vp, cur, pxHi, HandleKind.BallXLimitMax, bestSq, hit)
                End If
                If LimitsAppearMerged(vp, pyLo, pyHi, yL0, yL1) Then
                    ConsiderPick(vp, cur, BallSectorPoint(bPlane, angX, LimitMidAngle(yL0, yL1), radius), HandleKind.BallYLimitMax, bestSq, hit)
                Else
                    ConsiderPick(vp, cur, pyLo, HandleKind.BallYLimitMin, bestSq, hit)
                    ConsiderPick(vp, cur, pyHi, HandleKind.BallYLimitMax, bestSq, hit)
                End If
                Dim p0z As Point3d = PointOnArc(ballCenter, zrAxis, zrRef, ballZLimRad, zL0)
                Dim p1z As Point3d = PointOnArc(ballCenter, zrAxis, zrRef, ballZLimRad, zL1)
                If LimitsAppearMerged(vp, p0z, p1z, zL0, zL1) Then
                    ConsiderPick(vp, cur, PointOnArc(ballCenter, zrAxis, zrRef, ballZLimRad, LimitMidAngle(zL0, zL1)),
                                 HandleKind.BallZLimitMax, bestSq, hit)
                Else
                    ConsiderPick(vp, cur, p0z, HandleKind.BallZLimitMin, bestSq, hit)
                    ConsiderPick(vp, cur, p1z, HandleKind.BallZLimitMax, bestSq, hit)
                End If
            End If

            ' Checked last with the strict comparison, so the look grip takes the hit only when it
            ' is strictly closer than the best candidate so far.
            ConsiderPickStrict(vp, cur, BallSectorPoint(bPlane, angX, angY, radius),
                               HandleKind.BallLook, bestSq, hit)
        End If

        kind = hit
        pickDistSq = bestSq
        Return hit <> HandleKind.None
    End Function

    ''' <summary>
    ''' Compares squared pixel distances, which avoids square roots. The &lt;= test means an equally
    ''' close later candidate replaces the earlier hit. Invalid world points are ignored.
    ''' </summary>
    Private Sub ConsiderPick(vp As RhinoViewport, cursor As Point2d, world As Point3d, kind As HandleKind,
                             ByRef bestSq As Double, ByRef hit As HandleKind)
        If Not world.IsValid Then Return
        Dim s As Point2d = vp.WorldToClient(world)
        Dim dx As Double = s.X - cursor.X
        Dim dy As Double = s.Y - cursor.Y
        Dim dsq As Double = (dx * dx + dy * dy)
        If dsq <= bestSq Then
            bestSq = dsq
            hit = kind
        End If
    End Sub

    ''' <summary>
    ''' Identical to ConsiderPick except for the strict &lt;, so a tie keeps the earlier hit.
    ''' </summary>
    Private Sub ConsiderPickStrict(vp As RhinoViewport, cursor As Point2d, world As Point3d,
                                   kind As HandleKind, ByRef bestSq As Double, ByRef hit As HandleKind)
        If Not world.IsValid Then Return
        Dim s As Point2d = vp.WorldToClient(world)
        Dim dx As Double = s.X - cursor.X
        Dim dy As Double = s.Y - cursor.Y
        Dim dsq As Double = dx * dx + dy * dy
        If dsq < bestSq Then
            bestSq = dsq
            hit = kind
        End If
    End Sub

    ''' <summary>
    ''' Samples 25 points at t = 0, 1/24 … 1 along the straight path in angle space, the
    ''' parametrisation DrawBallSectorIsoCurve uses, and tests each one as a pick target.
    ''' </summary>
    Private Sub ConsiderPickIso(vp As RhinoViewport, cursor As Point2d, zeroPl As Plane, radius As Double,
                                ax0 As Double, ax1 As Double, ay0 As Double, ay1 As Double,
                                kind As HandleKind, ByRef bestSq As Double, ByRef hit As HandleKind)
        For i As Integer = 0 To 24
            Dim t As Double = i / 24.0
            Dim ax As Double = ax0 + (ax1 - ax0) * t
            Dim ay As Double = ay0 + (ay1 - ay0) * t
            ConsiderPick(vp, cursor, BallSectorPoint(zeroPl, ax, ay, radius), kind, bestSq, hit)
        Next
    End Sub

    ''' <summary>
    ''' A zero-width range degenerates to a single target; otherwise 25 evenly spaced angles from a0
    ''' to a1 are tested.
    ''' </summary>
    Private Sub ConsiderPickRing(vp As RhinoViewport, cursor As Point2d, origin As Point3d, axis As Vector3d,
                                 xRef As Vector3d, radius As Double, a0 As Double, a1 As Double,
                                 kind As HandleKind, ByRef bestSq As Double, ByRef hit As HandleKind)
        If Math.Abs(a1 - a0) < 0.000000001 Then
            ConsiderPick(vp, cursor, PointOnArc(origin, axis, xRef, radius, a0), kind, bestSq, hit)
            Return
        End If
        For i As Integer = 0 To 24
            Dim t As Double = i / 24.0
            Dim az As Double = a0 + (a1 - a0) * t
            ConsiderPick(vp, cursor, PointOnArc(origin, axis, xRef, radius, az), kind, bestSq, hit)
        Next
    End Sub

    ''' <summary>
    ''' Turns a pick ray into new values for the dragged handle, then calls ClampBall and
    ''' PublishAfterHandleEdit. When ApplyDrag itself cannot resolve the ray (no intersection or a
    ''' degenerate axis), it leaves with Return or Exit Sub before those two calls. A failed sphere
    ''' pick inside ApplyBallLookDrag only skips the angle update.
    ''' </summary>
    Friend Sub ApplyDrag(comp As ConstraintNodeComp, kind As HandleKind, ray As Ray3d, Optional vp As RhinoViewport = Nothing)
        If comp Is Nothing OrElse kind = HandleKind.None Then Return

        Dim zeroPl As Plane = comp.ZeroDofWorldPlane()
        If Not zeroPl.IsValid Then Return
        Dim bPlane As Plane = BallHandlePlane(comp, zeroPl)

        ' The ray becomes a finite line a million units long because the intersection and
        ' closest-point routines below take a Line; hits beyond that length are not found.
        Dim rayLine As New Line(ray.Position, ray.Position + ray.Direction * 1000000.0)
        Dim radius As Double = DisplayRadius(comp)

        Select Case kind
            Case HandleKind.Slide
                ' Curve slide: find the curve point closest to the ray, map it back into rest
                ' space, take its arc length from the curve start, snap it, then clamp it.
                If comp.RestSlideCurve IsNot Nothing Then
                    Dim slideCrv As Curve = comp.RestSlideCurve
                    ' Holds the rest-to-world mapping; TryGetInverse below overwrites it with its
                    ' own inverse to take the world point back into rest space. If the inverse
                    ' cannot be formed, the point stays in world coordinates.
                    Dim worldToRest As Transform = Transform.PlaneToPlane(comp.RestPlane, zeroPl)
                    Dim pLoc As Point3d = Point3d.Unset
                    Using wSlideC As Curve = WorldSlideCurve(comp, zeroPl)
                        If wSlideC Is Nothing Then Exit Sub
                        Dim csA As Point3d = Point3d.Unset
                        Dim csB As Point3d = Point3d.Unset
                        Using rayCurve As New LineCurve(rayLine)
                            If Not wSlideC.ClosestPoints(rayCurve, csA, csB) OrElse Not csA.IsValid Then Exit Sub
                        End Using
                        pLoc = csA
                    End Using
                    Dim pSlide As Point3d = pLoc
                    If worldToRest.IsValid AndAlso worldToRest.TryGetInverse(worldToRest) Then
                        pSlide.Transform(worldToRest)
                    End If
                    Dim tPar As Double = slideCrv.Domain.T0
                    If Not slideCrv.ClosestPoint(pSlide, tPar) Then Exit Sub
                    Dim slideAbs As Double = ConstraintNodeComp.ArcLengthFromStart(slideCrv, tPar)
                    slideAbs = SnapSlideToTickStep(comp, slideAbs)
                    comp.DofSlide = comp.ClampSlide(slideAbs)
                Else
                    ' Straight slide: the new value is the signed distance along the zero plane's
                    ' Z axis from the origin to the axis point closest to the ray, then snapped.
                    ' ClampSlide is not called on this path.
                    Dim slideAxis As Vector3d = zeroPl.ZAxis
                    If Not slideAxis.Unitize() Then Exit Sub
                    Dim onRaySld As Point3d = Point3d.Unset
                    Dim onZSld As Point3d = Point3d.Unset
                    If Not ClosestPointsLineAxis(rayLine, zeroPl.Origin, slideAxis, onRaySld, onZSld) Then Exit Sub
                    Dim slideRaw As Double = slideAxis * (onZSld - zeroPl.Origin)
                    slideRaw = SnapSlideToTickStep(comp, slideRaw)
                    comp.DofSlide = slideRaw
                End If

            Case HandleKind.Rotate
                Dim axis As Vector3d = RotateAxisWorld(comp, zeroPl)
                Dim origin As Point3d = RotateOriginWorld(comp, zeroPl)
                Dim xRef As Vector3d = RotateRefX(comp, zeroPl, axis)
                Dim ang As Double
                ' AngleFromRay yields an angle in −π..π. Unwrapping it near the current angle lets
                ' a drag run past ±π, and ClampRotate and WrapAngleToPi then bring the stored
                ' value back into range.
                If Not AngleFromRay(origin, axis, xRef, rayLine, ang) Then Return
                ang = UnwrapAngleNear(ang, comp.DofRotateZ)
                ang = SnapAngleToTickStep(comp, ang)
                comp.DofRotateZ = WrapAngleToPi(comp.ClampRotate(ang))

            Case HandleKind.RotateLimitMin, HandleKind.RotateLimitMax
                Dim axis As Vector3d = RotateAxisWorld(comp, zeroPl)
                Dim origin As Point3d = RotateOriginWorld(comp, zeroPl)
                Dim xRef As Vector3d = RotateRefX(comp, zeroPl, axis)
                Dim ang As Double
                If Not AngleFromRay(origin, axis, xRef, rayLine, ang) Then Return
                Dim a0 As Double = 0.0, a1 As Double = 0.0
                GetRotateLimitAngles(comp, a0, a1)
                ' Each limit end is unwrapped near its own current value, so dragging it across ±π
                ' does not make it jump by a full turn.
                Dim anchor As Double = If(kind = HandleKind.RotateLimitMin, a0, a1)
                ang = UnwrapAngleNear(ang, anchor)
                ang = SnapLimitAngleToTickStep(comp, ang)
                ApplyRotateLimitDrag(comp, kind, ang)

            ' BallLook moves both tilt angles. BallX keeps Y (keepY True) and BallY keeps X, so
            ' each iso-curve drag changes only its own angle.
            Case HandleKind.BallLook
                ApplyBallLookDrag(comp, bPlane, radius, rayLine, False, False)
            Case HandleKind.BallX
                ApplyBallLookDrag(comp, bPlane, radius, rayLine, False, True)
            Case HandleKind.BallY
                ApplyBallLookDrag(comp, bPlane, radius, rayLine, True, False)

            Case HandleKind.BallZ
                ' The twist angle is measured in the frame tilted by the current X/Y angles, the
                ' same frame used to draw the twist ring. Only the Z value changes.
                Dim cachedAngX As Double = 0.0
                Dim cachedAngY As Double = 0.0
                Dim cachedAngZ As Double = 0.0
                comp.GetBallTiltAngles(cachedAngX, cachedAngY, cachedAngZ)
                Dim zAxis As Vector3d = Vector3d.Unset
                Dim zRef As Vector3d = Vector3d.Unset
                BallLookTwistFrame(bPlane, cachedAngX, cachedAngY, zAxis, zRef)
                Dim zAng As Double
                If Not AngleFromRay(bPlane.Origin, zAxis, zRef, rayLine, zAng) Then Return
                zAng = UnwrapAngleNear(zAng, cachedAngZ)
                zAng = SnapAngleToTickStep(comp, zAng)
                comp.SetBallTiltAngles(cachedAngX, cachedAngY, WrapAngleToPi(zAng))
            ' X limit drags project the ray onto the sphere, convert the hit to angles, and use
            ' only the X angle, unwrapped near the end being moved.
            Case HandleKind.BallXLimitMin, HandleKind.BallXLimitMax
                Dim cachedAngX As Double = 0.0
                Dim cachedAngY As Double = 0.0
                Dim cachedAngZ As Double = 0.0
                comp.GetBallTiltAngles(cachedAngX, cachedAngY, cachedAngZ)
                Dim pickAngX As Double = 0.0
                Dim pickAngY As Double = 0.0
                If Not TryBallAnglesFromPick(bPlane, radius, rayLine, pickAngX, pickAngY) Then Return
                Dim xR0 As Double = 0.0, xR1 As Double = 0.0
                GetBallLimitAnglesX(comp, xR0, xR1)
                Dim anchorLimX As Double = If(kind = HandleKind.BallXLimitMin, xR0, xR1)
                Dim limitXNew As Double = UnwrapAngleNear(pickAngX, anchorLimX)
                limitXNew = SnapLimitAngleToTickStep(comp, limitXNew)
                ApplyBallLimitDrag(comp, kind, limitXNew)

            ' The Y counterpart does the same sphere pick and uses only the picked Y angle.
            Case HandleKind.BallYLimitMin, HandleKind.BallYLimitMax
                Dim cachedAngX As Double = 0.0
                Dim cachedAngY As Double = 0.0
                Dim cachedAngZ As Double = 0.0
                comp.GetBallTiltAngles(cachedAngX, cachedAngY, cachedAngZ)
                Dim pickAngX As Double = 0.0
                Dim pickAngY As Double = 0.0
                If Not TryBallAnglesFromPick(bPlane, radius, rayLine, pickAngX, pickAngY) Then Return
                Dim yR0 As Double = 0.0, yR1 As Double = 0.0
                GetBallLimitAnglesY(comp, yR0, yR1)
                Dim anchorLimY As Double = If(kind = HandleKind.BallYLimitMin, yR0, yR1)
                Dim limitYNew As Double = UnwrapAngleNear(pickAngY, anchorLimY)
                limitYNew = SnapLimitAngleToTickStep(comp, limitYNew)
                ApplyBallLimitDrag(comp, kind, limitYNew)

            ' Z limit ends are found by intersecting the ray with the tilted twist-ring plane, as
            ' for the twist grip.
            Case HandleKind.BallZLimitMin, HandleKind.BallZLimitMax
                Dim cachedAngX As Double = 0.0
                Dim cachedAngY As Double = 0.0
                Dim cachedAngZ As Double = 0.0
                comp.GetBallTiltAngles(cachedAngX, cachedAngY, cachedAngZ)
                Dim zAxis As Vector3d = Vector3d.Unset
                Dim zRef As Vector3d = Vector3d.Unset
                BallLookTwistFrame(bPlane, cachedAngX, cachedAngY, zAxis, zRef)
                Dim zLimAngle As Double
                If Not AngleFromRay(bPlane.Origin, zAxis, zRef, rayLine, zLimAngle) Then Return
                Dim z0 As Double = 0.0, z1 As Double = 0.0
                GetBallLimitAnglesZ(comp, z0, z1)
                Dim anchorLimZ As Double = If(kind = HandleKind.BallZLimitMin, z0, z1)
                zLimAngle = UnwrapAngleNear(zLimAngle, anchorLimZ)
                zLimAngle = SnapLimitAngleToTickStep(comp, zLimAngle)
                ApplyBallLimitDrag(comp, kind, zLimAngle)
        End Select

        comp.ClampBall()
        comp.PublishAfterHandleEdit()
    End Sub

    ''' <summary>
    ''' Picks a sphere point, converts it to X/Y angles, and replaces only the angles not marked
    ''' keep. Each new angle is unwrapped near its current value before snapping and wrapping. The
    ''' twist angle is written back unchanged.
    ''' </summary>
    Private Sub ApplyBallLookDrag(comp As ConstraintNodeComp, zeroPl As Plane, radius As Double,
                                  pickLine As Line, keepX As Boolean, keepY As Boolean)
        Dim cachedAngX As Double = 0.0
        Dim cachedAngY As Double = 0.0
        Dim cachedAngZ As Double = 0.0
        comp.GetBallTiltAngles(cachedAngX, cachedAngY, cachedAngZ)
        Dim pickAngX As Double = 0.0
        Dim pickAngY As Double = 0.0
        If Not TryBallAnglesFromPick(zeroPl, radius, pickLine, pickAngX, pickAngY) Then Return
        Dim aX As Double = If(keepX, cachedAngX, UnwrapAngleNear(pickAngX, cachedAngX))
        Dim aY As Double = If(keepY, cachedAngY, UnwrapAngleNear(pickAngY, cachedAngY))
        aX = SnapAngleToTickStep(comp, aX)
        aY = SnapAngleToTickStep(comp, aY)
        comp.SetBallTiltAngles(WrapAngleToPi(aX), WrapAngleToPi(aY), cachedAngZ)
    End Sub

    ''' <summary>
    ''' Both outputs are zeroed first, so a failed pick returns False with (0, 0).
    ''' </summary>
    Private Function TryBallAnglesFromPick(zeroPl As Plane, radius As Double, pickLine As Line,
                                           ByRef angX As Double, ByRef angY As Double) As Boolean
        angX = 0.0 : angY = 0.0
        Dim look As Vector3d = Vector3d.Unset
        If Not TrySphereLookFromPick(zeroPl, radius, pickLine, look) Then Return False
        Return BallAnglesFromLookDir(zeroPl, look, angX, angY)
    End Function

    ''' <summary>
    ''' With two hits, the one with the larger component along the plane's Z axis is used, which is
    ''' not necessarily the one nearer the camera. A miss still succeeds: the look points toward the
    ''' near point if it is valid, otherwise toward the ray's closest point to the centre, so
    ''' dragging past the silhouette keeps following the cursor. A degenerate result falls back to
    ''' plane Z.
    ''' </summary>
    Private Function TrySphereLookFromPick(zeroPl As Plane, radius As Double, pickLine As Line,
                                           ByRef look As Vector3d) As Boolean
        look = Vector3d.Unset
        If Not zeroPl.IsValid OrElse radius < 0.000000001 Then Return False
        Dim pickSphere As New Sphere(zeroPl.Origin, radius)
        Dim nearPt As Point3d = Point3d.Unset
        Dim farPt As Point3d = Point3d.Unset
        Dim hit As LineSphereIntersection = Intersection.LineSphere(pickLine, pickSphere, nearPt, farPt)
        Dim snap As Point3d = Point3d.Unset
        Select Case hit
            Case LineSphereIntersection.None
                If nearPt.IsValid Then
                    look = nearPt - zeroPl.Origin
                Else
                    Dim proj As Point3d = pickLine.ClosestPoint(zeroPl.Origin, False)
                    look = proj - zeroPl.Origin
                End If
                If Not look.Unitize() Then look = zeroPl.ZAxis
                Return True
            Case LineSphereIntersection.Single
                snap = nearPt
            Case Else
                Dim dN As Vector3d = nearPt - zeroPl.Origin
                Dim dF As Vector3d = farPt - zeroPl.Origin
                snap = If(dF * zeroPl.ZAxis > dN * zeroPl.ZAxis, farPt, nearPt)
        End Select
        If Not snap.IsValid Then Return False
        look = snap - zeroPl.Origin
        Return look.Unitize()
    End Function

    ''' <summary>
    ''' Passes the angle through when tick snapping is off. Position angles snap in radians through
    ''' SnapAngleRadiansToTicks.
    ''' </summary>
    Private Function SnapAngleToTickStep(comp As ConstraintNodeComp, ang As Double) As Double
        If comp Is Nothing OrElse Not comp.IsTicksSnapOn() Then Return ang
        Return comp.SnapAngleRadiansToTicks(ang)
    End Function

    ''' <summary>
    ''' Limit angles snap through the component's degree-based AttractDisplayToTickStep, so they are
    ''' converted to degrees and back.
    ''' </summary>
    Private Function SnapLimitAngleToTickStep(comp As ConstraintNodeComp, ang As Double) As Double
        If comp Is Nothing OrElse Not comp.IsTicksSnapOn() Then Return ang
        Dim degrees As Double = RhinoMath.ToDegrees(ang)
        Return RhinoMath.ToRadians(comp.AttractDisplayToTickStep(degrees))
    End Function

    ''' <summary>
    ''' Passes the value through when tick snapping is off.
    ''' </summary>
    Private Function SnapSlideToTickStep(comp As ConstraintNodeComp, slideAbs As Double) As Double
        If comp Is Nothing OrElse Not comp.IsTicksSnapOn() Then Return slideAbs
        Return comp.SnapSlideToTicks(slideAbs)
    End Function

    ''' <summary>
    ''' Same mapping as SlideHandlePoint, but for an arbitrary slide value instead of DofSlide. The
    ''' curve case passes through ClampSlide; the straight-axis case is not clamped here.
    ''' </summary>
    Private Function SlidePointAtAbs(comp As ConstraintNodeComp, zeroPl As Plane, slideAbs As Double) As Point3d
        If comp.RestSlideCurve IsNot Nothing Then
            Dim pt As Point3d = comp.PointOnSlideCurve(comp.ClampSlide(slideAbs))
            Dim toWorld As Transform = Transform.PlaneToPlane(comp.RestPlane, zeroPl)
            If toWorld.IsValid Then pt.Transform(toWorld)
            Return pt
        Else
            Dim ax As Vector3d = zeroPl.ZAxis
            If Not ax.Unitize() Then Return zeroPl.Origin
            Return zeroPl.Origin + ax * slideAbs
        End If
    End Function

    ''' <summary>
    ''' Draws ticks for each visible gizmo from the component's EnumerateTickDisplayValues. Rotate
    ''' ticks are radial strokes from 0.9 r to 1.08 r across the limit range in degrees (0..90
    ''' without user limits). Ball ticks are dots along the X curve, the Y curve and the twist ring
    ''' at 0.82 r, and they use the ranges from GetBallLimitAngles* rather than the widened ranges
    ''' DrawBallHandles uses when limit UI is off.
    ''' </summary>
    Private Sub DrawTickMarks(comp As ConstraintNodeComp, display As DisplayPipeline, radius As Double, zeroPl As Plane)
        If comp Is Nothing OrElse display Is Nothing OrElse Not zeroPl.IsValid OrElse Not comp.IsTicksSnapOn() Then Return

        Dim stepCol As Color = Color.FromArgb(200, 240, 240, 240)

        If comp.AllowRotate AndAlso Not comp.AllowBall AndAlso comp.IsRotateHandleOn() Then
            Dim rAxis As Vector3d = RotateAxisWorld(comp, zeroPl)
            Dim rOrigin As Point3d = RotateOriginWorld(comp, zeroPl)
            Dim rRefX As Vector3d = RotateRefX(comp, zeroPl, rAxis)
            Dim a0 As Double = 0.0
            Dim a1 As Double = 0.0
            GetRotateLimitAngles(comp, a0, a1)
            For Each tickDeg As Double In comp.EnumerateTickDisplayValues(RhinoMath.ToDegrees(a0), RhinoMath.ToDegrees(a1))
                Dim tickAngle As Double = RhinoMath.ToRadians(tickDeg)
                Dim tickA As Point3d = PointOnArc(rOrigin, rAxis, rRefX, radius * 0.9, tickAngle)
                Dim tickB As Point3d = PointOnArc(rOrigin, rAxis, rRefX, radius * 1.08, tickAngle)
                If tickA.IsValid AndAlso tickB.IsValid Then display.DrawLine(tickA, tickB, stepCol, 2)
            Next
        End If

        ' Straight slide ticks span ±1.2 r, matching the drawn axis line. On a curve, tick values
        ' are relative to PathSlide0: for a 20-unit path with PathSlide0 = 5 the range is −5..15,
        ' and a tick at 0 is drawn at arc length 5.
        If comp.AllowSlide AndAlso comp.IsSlideHandleOn() Then
            Dim a0 As Double = -radius * 1.2
            Dim a1 As Double = radius * 1.2
            If comp.RestSlideCurve IsNot Nothing Then
                Dim pathLength As Double = 0.0
                ' A GetLength call that throws is treated as a length of 0.
                Try
                    pathLength = comp.RestSlideCurve.GetLength()
                Catch
                    pathLength = 0.0
                End Try
                a0 = -comp.PathSlide0
                a1 = pathLength - comp.PathSlide0
            End If
            For Each tickVal As Double In comp.EnumerateTickDisplayValues(a0, a1)
                Dim slideAbs As Double = tickVal
                If comp.RestSlideCurve IsNot Nothing Then slideAbs = tickVal + comp.PathSlide0
                slideAbs = comp.ClampSlide(slideAbs)
                Dim pos As Point3d = SlidePointAtAbs(comp, zeroPl, slideAbs)
                If pos.IsValid Then display.DrawPoint(pos, PointStyle.RoundControlPoint, 3, stepCol)
            Next
        End If

        If comp.AllowBall AndAlso comp.IsBallHandleOn() Then
            Dim bPlane As Plane = BallHandlePlane(comp, zeroPl)
            Dim ballC As Point3d = bPlane.Origin
            Dim angX As Double = 0.0, angY As Double = 0.0, angZ As Double = 0.0
            comp.GetBallTiltAngles(angX, angY, angZ)
            Dim zrAxis As Vector3d = Vector3d.Unset, zrRef As Vector3d = Vector3d.Unset
            BallLookTwistFrame(bPlane, angX, angY, zrAxis, zrRef)
            Dim ballR As Double = radius * 0.82
            Dim zL0 As Double = 0.0
            Dim zL1 As Double = 0.0
            Dim xL0 As Double = 0.0
            Dim xL1 As Double = 0.0
            Dim yL0 As Double = 0.0
            Dim yL1 As Double = 0.0
            GetBallLimitAnglesX(comp, xL0, xL1)
            GetBallLimitAnglesY(comp, yL0, yL1)
            GetBallLimitAnglesZ(comp, zL0, zL1)
            For Each tickX As Double In comp.EnumerateTickDisplayValues(RhinoMath.ToDegrees(xL0), RhinoMath.ToDegrees(xL1))
                Dim pX As Point3d = BallSectorPoint(bPlane, RhinoMath.ToRadians(tickX), angY, radius)
                If pX.IsValid Then display.DrawPoint(pX, PointStyle.RoundControlPoint, 2, stepCol)
            Next
            For Each tickY As Double In comp.EnumerateTickDisplayValues(RhinoMath.ToDegrees(yL0), RhinoMath.ToDegrees(yL1))
                Dim pY As Point3d = BallSectorPoint(bPlane, angX, RhinoMath.ToRadians(tickY), radius)
                If pY.IsValid Then display.DrawPoint(pY, PointStyle.RoundControlPoint, 2, stepCol)
            Next
            For Each tickZ As Double In comp.EnumerateTickDisplayValues(RhinoMath.ToDegrees(zL0), RhinoMath.ToDegrees(zL1))
                Dim pZ As Point3d = PointOnArc(ballC, zrAxis, zrRef, ballR, RhinoMath.ToRadians(tickZ))
                If pZ.IsValid Then display.DrawPoint(pZ, PointStyle.RoundControlPoint, 2, stepCol)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replaces the dragged end of the current sorted pair, limits the span with
    ''' ClampLimitPairBySpan, and stores the result as user limits with limits enabled. The first
    ''' drag therefore turns the default 0..π/2 into real limits. The rotation value is re-clamped
    ''' afterwards so it stays inside the new range.
    ''' </summary>
    Private Sub ApplyRotateLimitDrag(comp As ConstraintNodeComp, kind As HandleKind, ang As Double)
        Dim a0 As Double = 0.0, a1 As Double = 0.0
        GetRotateLimitAngles(comp, a0, a1)
        Dim draggingMin As Boolean = (kind = HandleKind.RotateLimitMin)
        If draggingMin Then a0 = ang Else a1 = ang
        ClampLimitPairBySpan(a0, a1, draggingMin)
        comp.HasUserLimits = True
        comp.LimitsEnabled = True
        comp.LimitMin = a0
        comp.LimitMax = a1
        comp.DofRotateZ = WrapAngleToPi(comp.ClampRotate(comp.DofRotateZ))
    End Sub

    ''' After drag: merge coincident limit ends or nudge so min <= max only. No span redistribution between the two limits.
    Friend Sub SnapRotateLimitsIfClose(comp As ConstraintNodeComp)
        ' Acts only on a rotate-only joint with user limits. Ends merge if their angles are within
        ' LimitMergeEps or, given an active viewport, if their limit-ring points project within
        ' LimitSnapPx. Merged ends both become the wrapped midpoint (1.00 and 1.03 become 1.015)
        ' and the rotation is re-clamped; otherwise the sorted pair is written back.
        If comp Is Nothing OrElse Not comp.AllowRotate OrElse comp.AllowBall OrElse Not comp.HasUserLimits Then Return
        Dim a0 As Double = comp.LimitMin
        Dim a1 As Double = comp.LimitMax
        If a1 < a0 Then
            Dim t As Double = a0
            a0 = a1
            a1 = t
        End If
        Dim merge As Boolean = LimitsAreMerged(a0, a1)
        If Not merge Then
            Dim vp As RhinoViewport = TryActiveViewport()
            If vp IsNot Nothing Then
                comp.EnsureGraphPose()
                Dim zeroPl As Plane = comp.ZeroDofWorldPlane()
                If zeroPl.IsValid Then
                    Dim axis As Vector3d = RotateAxisWorld(comp, zeroPl)
                    Dim origin As Point3d = RotateOriginWorld(comp, zeroPl)
                    Dim xRef As Vector3d = RotateRefX(comp, zeroPl, axis)
                    Dim rML As Double = DisplayRadius(comp) * LimitRadiusFactor
                    Dim pMn As Point3d = PointOnArc(origin, axis, xRef, rML, a0)
                    Dim pMx As Point3d = PointOnArc(origin, axis, xRef, rML, a1)
                    merge = LimitsAppearMerged(vp, pMn, pMx, a0, a1)
                End If
            End If
        End If
        If Not merge Then
            comp.LimitMin = a0
            comp.LimitMax = a1
        Else
            Dim mid As Double = LimitMidAngle(a0, a1)
            comp.LimitMin = mid
            comp.LimitMax = mid
            comp.DofRotateZ = WrapAngleToPi(comp.ClampRotate(comp.DofRotateZ))
        End If
    End Sub

    ''' <summary>
    ''' The kind decides the axis: X kinds, Y kinds, and anything else is Z. Only the dragged axis
    ''' gets its user-limit flag set; the other axes keep their own limits or defaults.
    ''' </summary>
    Private Sub ApplyBallLimitDrag(comp As ConstraintNodeComp, kind As HandleKind, ang As Double)
        Dim onX As Boolean = (kind = HandleKind.BallXLimitMin OrElse kind = HandleKind.BallXLimitMax)
        Dim onY As Boolean = (kind = HandleKind.BallYLimitMin OrElse kind = HandleKind.BallYLimitMax)
        Dim a0 As Double = 0.0, a1 As Double = 0.0
        If onX Then
            GetBallLimitAnglesX(comp, a0, a1)
        ElseIf onY Then
            GetBallLimitAnglesY(comp, a0, a1)
        Else
            GetBallLimitAnglesZ(comp, a0, a1)
        End If
        Dim minDrag As Boolean = (kind = HandleKind.BallXLimitMin OrElse kind = HandleKind.BallYLimitMin OrElse kind = HandleKind.BallZLimitMin)
        If minDrag Then a0 = ang Else a1 = ang
        ClampLimitPairBySpan(a0, a1, minDrag)
        If onX Then
            comp.HasUserBallLimitX = True
            comp.LimitBallXMin = a0
            comp.LimitBallXMax = a1
        ElseIf onY Then
            comp.HasUserBallLimitY = True
            comp.LimitBallYMin = a0
            comp.LimitBallYMax = a1
        Else
            comp.HasUserBallLimitZ = True
            comp.LimitBallZMin = a0
            comp.LimitBallZMax = a1
        End If
        comp.LimitsEnabled = True
        comp.ClampBall()
    End Sub

    ''' After drag: per-axis mirror of SnapRotateLimitsIfClose, operating on the ball limit properties.
    Friend Sub SnapBallLimitsIfClose(comp As ConstraintNodeComp)
        ' Checks the three axes independently, with 0 = X, 1 = Y and 2 = Z.
        If comp Is Nothing OrElse Not comp.AllowBall Then Return
        SnapOneBallAxisLimitsIfClose(comp, 0)
        SnapOneBallAxisLimitsIfClose(comp, 1)
        SnapOneBallAxisLimitsIfClose(comp, 2)
    End Sub

    ''' <summary>
    ''' Skips axes without user limits. The screen test rebuilds the end points as TryPick does: X
    ''' and Y ends on the full-radius sphere with the other angle at its current value, and Z ends
    ''' on the twist limit ring at 0.82 × 0.58 of the radius (4.756 for r = 10). Merged ends both
    ''' become the wrapped midpoint, and ClampBall runs only in that case.
    ''' </summary>
    Private Sub SnapOneBallAxisLimitsIfClose(comp As ConstraintNodeComp, axis As Integer)
        Dim a0 As Double = 0.0, a1 As Double = 0.0
        Dim pLo As Point3d = Point3d.Unset
        Dim pHi As Point3d = Point3d.Unset
        Dim zAxis As Vector3d = Vector3d.Unset
        Dim zRef As Vector3d = Vector3d.Unset
        Dim radius As Double = 0.0
        Select Case axis
            Case 0
                If Not comp.HasUserBallLimitX Then Exit Sub
                GetBallLimitAnglesX(comp, a0, a1)
            Case 1
                If Not comp.HasUserBallLimitY Then Exit Sub
                GetBallLimitAnglesY(comp, a0, a1)
            Case Else
                If Not comp.HasUserBallLimitZ Then Exit Sub
                GetBallLimitAnglesZ(comp, a0, a1)
        End Select
        If a1 < a0 Then
            Dim swap As Double = a0
            a0 = a1
            a1 = swap
        End If
        Dim merge As Boolean = LimitsAreMerged(a0, a1)
        If Not merge Then
            Dim vp As RhinoViewport = TryActiveViewport()
            If vp IsNot Nothing Then
                comp.EnsureGraphPose()
                Dim zeroPl As Plane = comp.ZeroDofWorldPlane()
                If zeroPl.IsValid Then
                    Dim bp As Plane = BallHandlePlane(comp, zeroPl)
                    Dim ax As Double = 0.0, ay As Double = 0.0, az As Double = 0.0
                    comp.GetBallTiltAngles(ax, ay, az)
                    radius = DisplayRadius(comp)
                    If axis = 0 Then
                        pLo = BallSectorPoint(bp, a0, ay, radius)
                        pHi = BallSectorPoint(bp, a1, ay, radius)
                    ElseIf axis = 1 Then
                        pLo = BallSectorPoint(bp, ax, a0, radius)
                        pHi = BallSectorPoint(bp, ax, a1, radius)
                    Else
                        BallLookTwistFrame(bp, ax, ay, zAxis, zRef)
                        Dim zLimRad As Double = radius * 0.82 * LimitRadiusFactor
                        pLo = PointOnArc(bp.Origin, zAxis, zRef, zLimRad, a0)
                        pHi = PointOnArc(bp.Origin, zAxis, zRef, zLimRad, a1)
                    End If
                    merge = LimitsAppearMerged(vp, pLo, pHi, a0, a1)
                End If
            End If
        End If
        If Not merge Then
            If axis = 0 Then
                comp.LimitBallXMin = a0 : comp.LimitBallXMax = a1
            ElseIf axis = 1 Then
                comp.LimitBallYMin = a0 : comp.LimitBallYMax = a1
            Else
                comp.LimitBallZMin = a0 : comp.LimitBallZMax = a1
            End If
        Else
            Dim mid As Double = LimitMidAngle(a0, a1)
            If axis = 0 Then
                comp.LimitBallXMin = mid : comp.LimitBallXMax = mid
            ElseIf axis = 1 Then
                comp.LimitBallYMin = mid : comp.LimitBallYMax = mid
            Else
                comp.LimitBallZMin = mid : comp.LimitBallZMax = mid
            End If
            comp.ClampBall()
        End If
    End Sub

    ''' <summary>
    ''' Treats both lines as unbounded, with the finite-segment flag False and zero tolerance. When
    ''' LineLine reports no solution, as for a ray parallel to the axis, the axis point is the
    ''' projection of the ray's start onto the axis.
    ''' </summary>
    Private Function ClosestPointsLineAxis(pickLine As Line, origin As Point3d, dir As Vector3d,
                                           ByRef onRay As Point3d, ByRef onAxis As Point3d) As Boolean
        Dim axisLine As New Line(origin - dir * 100000.0, origin + dir * 100000.0)
        Dim ta As Double = 0.0, tb As Double = 0.0
        If Intersection.LineLine(pickLine, axisLine, ta, tb, 0.0, False) Then
            onRay = pickLine.PointAt(ta)
            onAxis = axisLine.PointAt(tb)
            Return onRay.IsValid AndAlso onAxis.IsValid
        End If
        onAxis = origin + dir * (dir * (pickLine.From - origin))
        onRay = pickLine.ClosestPoint(onAxis, False)
        Return onAxis.IsValid
    End Function

    ''' <summary>
    ''' Intersects the pick line with the ring's plane (normal = axis) and removes any axial
    ''' component from the hit's offset. It then measures the angle with Atan2 in the same xr/yr
    ''' basis PointOnArc uses, so a hit along yr gives π/2. Fails when the line is parallel to the
    ''' plane or passes through the centre.
    ''' </summary>
    Private Function AngleFromRay(origin As Point3d, axis As Vector3d, xRef As Vector3d, pickLine As Line,
                                  ByRef ang As Double) As Boolean
        Dim ax As Vector3d = axis
        Dim xr As Vector3d = xRef
        If Not ax.Unitize() OrElse Not xr.Unitize() Then Return False
        Dim yr As Vector3d = Vector3d.CrossProduct(ax, xr)
        If Not yr.Unitize() Then Return False
        Dim circPl As New Plane(origin, xr, yr)
        Dim t As Double = 0.0
        If Not Intersection.LinePlane(pickLine, circPl, t) Then Return False
        Dim v As Vector3d = pickLine.PointAt(t) - origin
        v -= ax * (v * ax)
        If Not v.Unitize() Then Return False
        ang = Math.Atan2(v * yr, v * xr)
        Return True
    End Function

End Module
