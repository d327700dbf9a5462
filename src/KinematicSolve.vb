Imports Grasshopper.Kernel
Imports Rhino.Geometry

''' <summary>World-position IK core (Levenberg–Marquardt over joint DOFs with
''' closures as weighted residual rows). Drag a link by giving its TIP a world
''' target: the cursor ray meets the plane through the tip's current position
''' facing the view normal. <see cref="IsSolving"/> is the reentry flag against
''' the expire→resolve feedback.</summary>
Friend Module KinematicSolve

    ''' <summary>DOF kinds a parameter can name.</summary>
    Private Enum DofKind
        RotateZ
        Slide
        BallX
        BallY
        BallZ
    End Enum

    ''' <summary>One named parameter handle: joint + which component DOF.</summary>
    Private Structure ParamRef
        Public Joint As ConstraintNodeComp
        Public Kind As DofKind
        ''' <summary>Finite-difference / step scale: handle radius for slides,
        ''' 1 for angles.</summary>
        Public Scale As Double
    End Structure

    Private _solving As Boolean = False
    Private Const MaxIterations As Integer = 24
    Private Const DragIterations As Integer = 8
    Private Const MaxLambdaRetries As Integer = 5
    Private Const ConvergeEps As Double = 0.00001
    Private Const ClosureWeight As Double = 20.0
    Private Const FdAngle As Double = 0.0001
    Private Const MaxAngleStep As Double = 0.4
    Private Const MaxSlideStepFactor As Double = 0.35

    ''' <summary>True while a drag re-solve is in flight.</summary>
    Friend ReadOnly Property IsSolving As Boolean
        Get
            Return _solving
        End Get
    End Property

    ''' <summary>Drag <paramref name="dragged"/>'s tip (rest pose <paramref name="tipRest"/>)
    ''' toward the cursor <paramref name="cursorRay"/>: the target lies on the plane
    ''' through the tip facing <paramref name="viewNormal"/> (falling back to the
    ''' ray direction), and the connected mechanism is solved toward it.</summary>
    Friend Sub ApplyDrag(ByVal dragged As ConstraintLinkComp, ByVal tipRest As Point3d, ByVal cursorRay As Ray3d, ByVal viewNormal As Vector3d)
        ' Reentry guard: a drag arriving while a solve is in flight is dropped, not queued.
        If dragged Is Nothing OrElse _solving Then Return

        ' A degenerate cursor ray gives no target.
        If Not cursorRay.Direction.IsValid OrElse cursorRay.Direction.IsTiny Then Return
        ' Set before any recompute or expire so the expire→resolve feedback sees IsSolving;
        ' Finally clears it on every exit, including the early Return.
        _solving = True
        Try
            Dim model As SyncGraphModel = SyncGraphModel.RecomputeFor(dragged, True)
            ' DOF set = the chain to the dragged link; with a closure in play,
            ' widen to all tree joints so the loop can follow.
            Dim chain As List(Of ConstraintNodeComp) = model.ChainToLink(dragged)
            If model.Closures.Count > 0 Then chain = model.TreeJoints()
            Dim prms As List(Of ParamRef) = BuildParams(chain, Nothing)
            If prms.Count = 0 Then Return

            ' Unitize the cursor ray and the view normal.
            Dim rayDir As Vector3d = cursorRay.Direction
            rayDir.Unitize()
            Dim liveRay As New Ray3d(cursorRay.Position, rayDir)
            Dim liveN As Vector3d = viewNormal
            If Not liveN.Unitize() Then liveN = rayDir
            ' Only 8 iterations per drag event, against 24 for closure repair; each event resumes
            ' from the pose the last one left.
            SolveLm(model, prms, dragged, tipRest, liveRay, liveN, True, DragIterations)
            ' Snapping runs after the solve, and the recompute happens only when a DOF actually
            ' moved.
            If SnapChainDofsToTicks(chain) Then model.Recompute()

            ' Publish the postures for the live preview.
            PublishLive(model, dragged)
        Finally
            _solving = False
        End Try
    End Sub

    ''' <summary>Snap every chain slide/rotate/ball tilt to its adjustment tick
    ''' when ticks snapping is on. Returns true if any DOF moved, so the caller
    ''' recomputes.</summary>
    Private Function SnapChainDofsToTicks(ByVal chain As List(Of ConstraintNodeComp)) As Boolean
        If chain Is Nothing Then Return False
        Dim moved As Boolean = False
        For Each j As ConstraintNodeComp In chain
            If j Is Nothing OrElse j.GraphClosure OrElse Not j.IsTicksSnapOn() Then Continue For
            If j.AllowSlide Then
                Dim d As Double = j.DofSlide
                Dim ds As Double = j.SnapSlideToTicks(d)
                ' Differences under 1e-12 count as no move, so rounding alone does not force a
                ' recompute.
                If Math.Abs(ds - d) > 0.000000000001 Then j.DofSlide = ds : moved = True
            End If
            ' A ball joint's rotation is handled by its tilts, matching BuildParams where ball
            ' takes precedence over rotate.
            If j.AllowRotate AndAlso Not j.AllowBall Then
                Dim a As Double = j.DofRotateZ
                Dim snapped As Double = j.ClampRotate(j.SnapAngleRadiansToTicks(a))
                If Math.Abs(snapped - a) > 0.000000000001 Then j.DofRotateZ = snapped : moved = True
            End If
            If j.AllowBall Then
                Dim tx As Double = 0.0 : Dim ty As Double = 0.0 : Dim tz As Double = 0.0
                j.GetBallTiltAngles(tx, ty, tz)
                Dim sx As Double = j.SnapAngleRadiansToTicks(tx)
                Dim sy As Double = j.SnapAngleRadiansToTicks(ty)
                Dim sz As Double = j.SnapAngleRadiansToTicks(tz)
                If Math.Abs(sx - tx) > 0.000000000001 OrElse
                   Math.Abs(sy - ty) > 0.000000000001 OrElse
                   Math.Abs(sz - tz) > 0.000000000001 Then
                    j.SetBallTiltAngles(sx, sy, sz)
                    ' Clamp after setting, since snapped tilts may lie outside the ball limits.
                    j.ClampBall()
                    moved = True
                End If
            End If
        Next
        Return moved
    End Function

    ''' <summary>Re-solve the mechanism's closures (over its tree joints, with
    ''' <paramref name="frozen"/> left out of the parameters) and recompute.</summary>
    Friend Sub RepairClosures(ByVal model As SyncGraphModel, Optional ByVal frozen As ConstraintNodeComp = Nothing)
        If model Is Nothing OrElse model.Closures.Count = 0 Then Return
        ' Only the caller that set the flag clears it, so a call nested in a running solve leaves
        ' the outer flag set.
        Dim owns As Boolean = Not _solving
        If owns Then _solving = True
        Try
            Dim prms As List(Of ParamRef) = BuildParams(model.TreeJoints(), frozen)
            ' Nothing free to move: still recompute so the model reflects the current settings.
            If prms.Count = 0 Then model.Recompute() : Return
            ' With includeDrag False the drag arguments are ignored and only closure rows are
            ' fitted.
            SolveLm(model, prms, Nothing, Point3d.Origin, New Ray3d(), Vector3d.Zero, False, MaxIterations)
        Finally
            If owns Then _solving = False
        End Try
    End Sub

    ''' <summary>A live gesture just ended: clear every member's live flag and
    ''' fire one final expire cascade, driven by the dragged link.</summary>
    Friend Sub EndLiveDrag(ByVal dragged As ConstraintLinkComp)
        If dragged Is Nothing Then Return
        For Each m As GraphPartComp In dragged.CollectGraphMembers()
            ' Cleared before any expire so the final solution runs with no member in live mode.
            m.LiveDrag = False
            ' Other members are only marked expired; the dragged link's ExpireSolution(True) below
            ' requests the single new solution.
            If Not ReferenceEquals(m, dragged) Then m.ExpireSolution(False)
        Next
        dragged.ExpireSolution(True)
    End Sub

    ''' <summary>Flag every member of <paramref name="model"/> as live-dragging,
    ''' recompute each link's local pose from its just-solved posture, and expire
    ''' the graph; the dragged link's expire drives the cascade.</summary>
    Private Sub PublishLive(ByVal model As SyncGraphModel, ByVal dragged As ConstraintLinkComp)
        For Each m As GraphPartComp In model.Members()
            m.LiveDrag = True
            Dim lk As ConstraintLinkComp = TryCast(m, ConstraintLinkComp)
            ' Local poses are refreshed from the solved postures before anything is expired.
            If lk IsNot Nothing Then lk.RecomputeLocalPose()
            If Not ReferenceEquals(m, dragged) Then m.ExpireSolution(False)
        Next
        dragged.ExpireSolution(True)
    End Sub

    ' ---- parameters -----------------------------------------------------------

    ''' <summary>One parameter per free DOF on the chain, deduped. A ball joint
    ''' gets three (X/Y/Z) parameters.</summary>
    Private Function BuildParams(ByVal chain As List(Of ConstraintNodeComp),
                                 ByVal frozen As ConstraintNodeComp) As List(Of ParamRef)
        Dim ps As New List(Of ParamRef)
        If chain Is Nothing Then Return ps
        Dim seen As New HashSet(Of ConstraintNodeComp)()
        For Each j As ConstraintNodeComp In chain
            ' Frozen joints, closure joints and repeats are skipped; a repeated joint would
            ' duplicate Jacobian columns.
            If j Is Nothing OrElse j Is frozen OrElse j.GraphClosure OrElse Not seen.Add(j) Then Continue For
            ' The 0.001 floor keeps slide steps and the scaled step norm finite for a zero handle
            ' radius.
            Dim s As Double = Math.Max(j.HandleRadius(), 0.001)
            If j.AllowSlide Then ps.Add(New ParamRef() With {.Joint = j, .Kind = DofKind.Slide, .Scale = s})
            ' Ball takes precedence: a joint flagged both ball and rotate gets only the three ball
            ' parameters.
            If j.AllowBall Then
                ps.Add(New ParamRef() With {.Joint = j, .Kind = DofKind.BallX, .Scale = 1.0})
                ps.Add(New ParamRef() With {.Joint = j, .Kind = DofKind.BallY, .Scale = 1.0})
                ps.Add(New ParamRef() With {.Joint = j, .Kind = DofKind.BallZ, .Scale = 1.0})
            ElseIf j.AllowRotate Then
                ps.Add(New ParamRef() With {.Joint = j, .Kind = DofKind.RotateZ, .Scale = 1.0})
            End If
        Next
        Return ps
    End Function

    ''' <summary>Change a parameter's DOF by ADDING <paramref name="d"/> to the live
    ''' setting (clamped to its limits). Ball X/Y/Z compose an incremental rotation
    ''' about the world X/Y/Z axis onto the joint's quaternion, then clamp.</summary>
    Private Sub ApplyDelta(ByVal p As ParamRef, ByVal d As Double)
        Select Case p.Kind
            Case DofKind.RotateZ
                ' Clamping means the applied change can be smaller than d, or zero at a limit.
                p.Joint.DofRotateZ = p.Joint.ClampRotate(p.Joint.DofRotateZ + d)
            Case DofKind.Slide
                p.Joint.DofSlide = p.Joint.ClampSlide(p.Joint.DofSlide + d)
            Case DofKind.BallX, DofKind.BallY, DofKind.BallZ
                Dim ax As Vector3d
                Select Case p.Kind
                    Case DofKind.BallX : ax = Vector3d.XAxis
                    Case DofKind.BallY : ax = Vector3d.YAxis
                    Case Else : ax = Vector3d.ZAxis
                End Select
                ' d is an angle in radians, since ball parameters have scale 1.
                Dim incr As Quaternion = Quaternion.Rotation(d, ax)
                If incr.IsValid Then
                    ' Compose, re-normalise, clamp and resync the tilt angles.
                    Dim nq As Quaternion = incr * p.Joint.BallQ
                    If nq.IsValid Then
                        ' Unitize to keep repeated composition from drifting off unit length.
                        nq.Unitize()
                        p.Joint.BallQ = nq
                        p.Joint.ClampBall()
                        p.Joint.SyncBallTiltsFromQuat()
                    End If
                End If
        End Select
    End Sub

    ' Snapshot / restore the live DOF settings of every joint a parameter names.
    Private Function SnapshotJoints(ByVal prms As List(Of ParamRef)) As Dictionary(Of ConstraintNodeComp, ConstraintDofSnapshot)
        Dim m As New Dictionary(Of ConstraintNodeComp, ConstraintDofSnapshot)()
        For Each q As ParamRef In prms
            ' A ball joint is named by three parameters but gets one snapshot.
            If Not m.ContainsKey(q.Joint) Then m(q.Joint) = q.Joint.SnapshotDof()
        Next
        Return m
    End Function

    Private Sub RestoreJoints(ByVal snaps As Dictionary(Of ConstraintNodeComp, ConstraintDofSnapshot))
        For Each kvp As KeyValuePair(Of ConstraintNodeComp, ConstraintDofSnapshot) In snaps
            kvp.Key.RestoreDof(kvp.Value)
        Next
    End Sub

    ' ---- solver ---------------------------------------------------------------

    ''' <summary>Levenberg–Marquardt fitter over <paramref name="prms"/>: when
    ''' <paramref name="includeDrag"/>, each iteration targets the ray∩plane of
    ''' (<paramref name="ray"/>, <paramref name="viewNormal"/>) at the tip's current
    ''' position; closures are always residual rows. With
    ''' <paramref name="includeDrag"/> false it fits closures only.</summary>
    Private Sub SolveLm(ByVal model As SyncGraphModel, ByVal prms As List(Of ParamRef),
                        ByVal dragged As ConstraintLinkComp, ByVal tipRest As Point3d,
                        ByVal ray As Ray3d, ByVal viewNormal As Vector3d, ByVal includeDrag As Boolean,
                        Optional ByVal maxIterations As Integer = KinematicSolve.MaxIterations)
        Dim lambda As Double = 0.001
        For iter As Integer = 1 To maxIterations
            ' The target is rebuilt each iteration from the tip's current position, so the plane
            ' follows the tip as it moves.
            Dim tWorld As Point3d = Point3d.Unset
            If includeDrag AndAlso dragged IsNot Nothing Then
                Dim tipWorld0 As Point3d = TipWorld(dragged, tipRest)
                tWorld = TipTarget(ray, tipWorld0, viewNormal)
            End If
            Dim base As List(Of Double) = EvalResiduals(model, dragged, tipRest, tWorld, includeDrag)
            Dim baseNorm As Double = ResNorm(base)
            ' Converged once the stacked residual norm, closures weighted, is under 1e-5.
            If baseNorm < ConvergeEps Then Exit For

            Dim n As Integer = base.Count
            Dim p As Integer = prms.Count
            If n = 0 OrElse p = 0 Then Exit For

            ' Jacobian by forward differences: +h, or -h when the clamp left the
            ' DOF unmoved.
            Dim jac(n - 1, p - 1) As Double
            For j As Integer = 0 To p - 1
                Dim q As ParamRef = prms(j)
                Dim snap As ConstraintDofSnapshot = q.Joint.SnapshotDof()
                ' Step is 1e-4 times the scale: 1e-4 rad for angles, 2e-4 for a slide whose handle
                ' radius is 2.
                Dim h As Double = FdAngle * q.Scale
                ApplyDelta(q, h)
                ' At a limit the clamp can leave the DOF unmoved by +h; probing with -h keeps the
                ' column meaningful. If neither side moves, the column stays zero.
                If Not q.Joint.DofChanged(snap) Then
                    q.Joint.RestoreDof(snap)
                    h = -h
                    ApplyDelta(q, h)
                End If
                Dim col As List(Of Double) = EvalResiduals(model, dragged, tipRest, tWorld, includeDrag)
                ' Restore before the next column so each column differs from base in one DOF only.
                q.Joint.RestoreDof(snap)
                For i As Integer = 0 To n - 1
                    jac(i, j) = (col(i) - base(i)) / h
                Next
            Next

            ' Normal equations g = -Jᵀ r, N = Jᵀ J.
            Dim nrm(p - 1, p - 1) As Double
            Dim g(p - 1) As Double
            For j As Integer = 0 To p - 1
                For k As Integer = j To p - 1
                    Dim s As Double = 0.0
                    For i As Integer = 0 To n - 1 : s += jac(i, j) * jac(i, k) : Next
                    nrm(j, k) = s : nrm(k, j) = s
                Next
                Dim sg As Double = 0.0
                For i As Integer = 0 To n - 1 : sg += jac(i, j) * base(i) : Next
                ' The sign makes dx a descent step for the squared residual.
                g(j) = -sg
            Next

            Dim accepted As Boolean = False
            Dim stepNorm As Double = 0.0
            For attempt As Integer = 1 To MaxLambdaRetries
                ' Solve (N + lambda*diag(N)) dx = g; a singular system raises lambda.
                Dim At(p - 1, p - 1) As Double
                For jj As Integer = 0 To p - 1
                    For kk As Integer = 0 To p - 1 : At(jj, kk) = nrm(jj, kk) : Next
                    ' Marquardt diagonal scaling; the 1e-9 floor keeps the damping term nonzero
                    ' when a diagonal entry of N is zero.
                    At(jj, jj) += lambda * Math.Max(nrm(jj, jj), 0.000000001)
                Next
                Dim dx() As Double = SolveDense(At, g)
                If dx Is Nothing Then
                    ' A singular system raises lambda tenfold; five failed attempts count as a
                    ' stall.
                    lambda *= 10.0
                Else
                    ' Cap the step to each joint's per-iteration move.
                    CapStep(dx, prms)

                    ' Accept only if the residual improves; capture the step size.
                    Dim snapLm As Dictionary(Of ConstraintNodeComp, ConstraintDofSnapshot) =
                        SnapshotJoints(prms)
                    For j As Integer = 0 To p - 1 : ApplyDelta(prms(j), dx(j)) : Next
                    ' A trial counts only if it lowers the residual norm by a relative margin of
                    ' 1e-9, so a no-change step is refused.
                    If ResNorm(EvalResiduals(model, dragged, tipRest, tWorld, includeDrag)) < baseNorm * 0.999999999 Then
                        ' Success relaxes damping by 3, floored at 1e-8; a refusal below raises it
                        ' by 5.
                        lambda = Math.Max(lambda / 3.0, 0.00000001)
                        accepted = True
                        stepNorm = 0.0
                        ' Slide moves are divided by their handle radius so the stall test
                        ' compares slides and angles in the same scaled units.
                        For j As Integer = 0 To p - 1 : stepNorm += (dx(j) / prms(j).Scale) ^ 2 : Next
                        stepNorm = Math.Sqrt(stepNorm)
                        Exit For
                    End If
                    ' Refused: roll back and damp harder.
                    RestoreJoints(snapLm)
                    ' The refused trial was the last one evaluated, so the model is recomputed to
                    ' match the restored settings.
                    model.Recompute()
                    lambda *= 5.0
                End If
            Next
            ' Stall ends the fit.
            If Not accepted OrElse stepNorm < 0.0000001 Then Exit For
        Next

        model.Recompute()

    End Sub

    ''' <summary>Stacked residuals: weighted closure residuals plus, when a valid
    ''' <paramref name="target"/>, the dragged link's current TIP minus it (x,y,z).
    ''' Pass <paramref name="target"/> Unset (or <paramref name="includeDrag"/>
    ''' false) to drop the drag rows — closures-only for
    ''' <see cref="RepairClosures"/>. Recomputes first.</summary>
    Private Function EvalResiduals(ByVal model As SyncGraphModel, ByVal dragged As ConstraintLinkComp,
                                   ByVal tipRest As Point3d, ByVal target As Point3d,
                                   ByVal includeDrag As Boolean) As List(Of Double)
        model.Recompute()
        Dim b As New List(Of Double)()
        ' Closure rows are weighted 20 against the unweighted tip rows: a closure gap of 0.1 costs
        ' as much as a tip miss of 2, so the fit favours keeping loops shut over reaching the
        ' cursor.
        model.AppendClosureResiduals(b, ClosureWeight)
        If includeDrag AndAlso dragged IsNot Nothing AndAlso target.IsValid Then
            Dim tip As Point3d = TipWorld(dragged, tipRest)
            b.Add(tip.X - target.X) : b.Add(tip.Y - target.Y) : b.Add(tip.Z - target.Z)
        End If
        Return b
    End Function

    Private Function ResNorm(ByVal r As List(Of Double)) As Double
        Dim s As Double = 0.0
        For Each v As Double In r : s += v * v : Next
        Return Math.Sqrt(s)
    End Function

    ''' <summary>Shrink <paramref name="dx"/> uniformly so its largest parameter
    ''' move sits at the joint's per-iteration step — scaling, not clipping, so
    ''' the step direction is kept.</summary>
    Private Sub CapStep(ByVal dx() As Double, ByVal prms As List(Of ParamRef))
        Dim alpha As Double = 1.0
        For i As Integer = 0 To dx.Length - 1
            ' Slides are capped at 0.35 × handle radius, angles at 0.4 rad. E.g. two angle steps
            ' dx = [0.8, 0.1] give alpha = 0.5 and [0.4, 0.05].
            Dim maxStep As Double = If(prms(i).Kind = DofKind.Slide, MaxSlideStepFactor * prms(i).Scale, MaxAngleStep)
            Dim a As Double = Math.Abs(dx(i))
            If a > maxStep Then alpha = Math.Min(alpha, maxStep / a)
        Next
        If alpha < 1.0 Then
            For i As Integer = 0 To dx.Length - 1 : dx(i) *= alpha : Next
        End If
    End Sub

    ''' <summary>Dense Gaussian elimination with partial pivoting; Nothing if singular.</summary>
    Private Function SolveDense(ByVal a(,) As Double, ByVal b() As Double) As Double()
        Dim n As Integer = b.Length
        Dim m(n - 1, n) As Double
        For i As Integer = 0 To n - 1
            For j As Integer = 0 To n - 1 : m(i, j) = a(i, j) : Next
            m(i, n) = b(i)
        Next
        For c As Integer = 0 To n - 1
            Dim piv As Integer = c
            Dim best As Double = Math.Abs(m(c, c))
            For r As Integer = c + 1 To n - 1
                Dim v As Double = Math.Abs(m(r, c))
                If v > best Then best = v : piv = r
            Next
            ' A pivot under 1e-14 after partial pivoting counts as singular.
            If best < 0.00000000000001 Then Return Nothing
            If piv <> c Then
                For k As Integer = c To n
                    Dim tmp As Double = m(c, k) : m(c, k) = m(piv, k) : m(piv, k) = tmp
                Next
            End If
            For r As Integer = c + 1 To n - 1
                Dim f As Double = m(r, c) / m(c, c)
                If f <> 0.0 Then
                    For k As Integer = c To n : m(r, k) -= f * m(c, k) : Next
                End If
            Next
        Next
        Dim x(n - 1) As Double
        For i As Integer = n - 1 To 0 Step -1
            Dim s As Double = m(i, n)
            For k As Integer = i + 1 To n - 1 : s -= m(i, k) * x(k) : Next
            x(i) = s / m(i, i)
        Next
        For i As Integer = 0 To n - 1
            ' A non-finite result counts as failure too, so the caller raises damping instead of
            ' applying it.
            If Not Double.IsFinite(x(i)) Then Return Nothing
        Next
        Return x
    End Function

    ' ---- geometry helpers -----------------------------------------------------

    ''' <summary>World position of <paramref name="tipRest"/> (rest-pose segment
    ''' coords) through the dragged link's current world transform.</summary>
    Private Function TipWorld(ByVal dragged As ConstraintLinkComp, ByVal tipRest As Point3d) As Point3d
        Dim p As Point3d = tipRest
        p.Transform(dragged.CurrentXform)
        Return p
    End Function

    Private Function RayPlaneHit(ByVal ray As Ray3d, ByVal plane As Plane, ByRef hit As Point3d) As Boolean
        Dim n As Vector3d = plane.Normal
        If Not n.Unitize() Then Return False
        ' A ray parallel to the plane gives no hit.
        Dim denom As Double = ray.Direction * n
        If Math.Abs(denom) < 0.0000000001 Then Return False
        Dim t As Double = ((plane.Origin - ray.Position) * n) / denom
        ' Hits behind the ray origin are rejected, falling back to the closest point on the ray.
        If t < 0.0 Then Return False
        hit = ray.Position + ray.Direction * t
        Return True
    End Function

    ''' <summary>Nearest point on the FINITE ray (t≥0) — a cursor behind the
    ''' camera must not drag the tip.</summary>
    Private Function ClosestPointOnRay(ByVal ray As Ray3d, ByVal pt As Point3d) As Point3d
        Dim d As Vector3d = ray.Direction
        If Not d.Unitize() Then Return ray.Position
        Dim t As Double = d * (pt - ray.Position)
        If t < 0.0 Then t = 0.0
        Return ray.Position + d * t
    End Function

    ''' <summary>The view-following target: intersect the cursor ray with the
    ''' plane through <paramref name="tip"/> (the tip's current world position)
    ''' facing <paramref name="viewNormal"/>; no hit → closest point on the ray.</summary>
    Private Function TipTarget(ByVal ray As Ray3d, ByVal tip As Point3d, ByVal viewNormal As Vector3d) As Point3d
        Dim n As Vector3d = viewNormal
        If n.Unitize() Then
            Dim hit As Point3d = Point3d.Unset
            If RayPlaneHit(ray, New Plane(tip, n), hit) Then Return hit
        End If
        Return ClosestPointOnRay(ray, tip)
    End Function

End Module
