Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Geometry

Friend Module GraphExport

    '============================================================
    '  Export the constraint graph seeded from this part to a
    '  plain-text report, for debugging. Covers joints and links
    '  shifted from rest, the kinematic tree, closures, per-node
    '  and per-link details and the raw edge table.
    '============================================================

    ' Tolerances used when deciding whether a node is shifted from
    ' its rest pose: a tiny rotate/slide delta isn't a real deviation.
    Private Const DofEps As Double = 0.000000001
    ''' <summary>
    ''' DofEps is compared against DofRotateZ in radians, before any conversion to degrees. PosEps
    ''' is compared against slide values in document units.
    ''' </summary>
    Private Const PosEps As Double = 0.000001

    ''' <summary>
    ''' Reasons a joint is currently carrying a residual deviation
    ''' from rest: a non-zero rotate DOF (rotate mode without ball),
    ''' a slide DOF away from its rest value, or a non-identity
    ''' ball-joint quaternion. Empty list = at rest.
    ''' </summary>
    Friend Function NodeShiftReasons(n As ConstraintNodeComp) As List(Of String)
        Dim reasons As New List(Of String)
        ' A null node yields an empty list, which callers read as "at rest".
        If n Is Nothing Then Return reasons
        ' In plain rotate mode the DOF is DofRotateZ and a nonzero value
        ' is residual shift.
        If n.AllowRotate AndAlso Not n.AllowBall AndAlso Math.Abs(n.DofRotateZ) > DofEps Then
            ' Only in rotate mode without ball. With ball enabled, DofRotateZ is ignored here even
            ' when nonzero. A flagged value just above DofEps can still print as "0" after F
            ' rounds the degrees to six places.
            reasons.Add("rotateZ=" & F(RhinoMath.ToDegrees(n.DofRotateZ)) & "° (rest 0)")
        End If
        If n.AllowSlide Then
            ' Compare DofSlide to the relative rest (PathSlide0 if seeded
            ' to a path, else 0).
            Dim restSlide As Double = If(n.RestSlideCurve IsNot Nothing, n.PathSlide0, 0.0)
            If Math.Abs(n.DofSlide - restSlide) > PosEps Then
                reasons.Add("slide=" & F(n.DofSlide) & " (rest " & F(restSlide) & ", display=" & F(n.SlideDisplayValue()) & ")")
            End If
        End If
        ' The ball check does not depend on AllowRotate. A node with both flags set is judged only
        ' by its quaternion and slide.
        If n.AllowBall AndAlso Not QuatNearIdentity(n.BallQ) Then
            Dim tx As Double = 0.0
            Dim ty As Double = 0.0
            Dim tz As Double = 0.0
            n.GetBallTiltAngles(tx, ty, tz)
            reasons.Add("ballQ tilted  x=" & F(RhinoMath.ToDegrees(tx)) & "° y=" & F(RhinoMath.ToDegrees(ty)) & "° z=" & F(RhinoMath.ToDegrees(tz)) & "°")
        End If
        Return reasons
    End Function

    ''' <summary>Build the full text report and write it to a path the
    ''' user picks. Seeded at the given part; the report covers every
    ''' graph member collected from it.</summary>
    Friend Sub ExportFrom(seed As GraphPartComp)
        If seed Is Nothing Then Return

        Dim model As SyncGraphModel = SyncGraphModel.RecomputeFor(seed, False)
        Dim members As List(Of GraphPartComp) = seed.CollectGraphMembers()

        Dim dlg As New SaveFileDialog()
        dlg.Title = "Export Constraint Graph"
        dlg.Filter = "Constraint graph (*.txt)|*.txt|All files (*.*)|*.*"
        dlg.FileName = "constraint-graph.txt"
        dlg.AddExtension = True
        dlg.OverwritePrompt = True
        ' Cancelling returns before anything is written. The model recompute above has already run
        ' by then.
        If dlg.ShowDialog() <> DialogResult.OK Then Return

        Dim report As String = BuildReport(seed, model, members)
        ' Encoding.UTF8 is needed because the report contains °, ≠, →, ↔, Δ and —. IO or access
        ' failures here are not caught and reach the caller.
        File.WriteAllText(dlg.FileName, report, Encoding.UTF8)

        ' The file is already written at this point. A failure to post the remark is swallowed so
        ' it cannot mask a successful export.
        Try
            seed.AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Exported graph → " & dlg.FileName)
        Catch
        End Try
    End Sub

    ' Assemble the whole report. Pure string-building — no UI, no
    ' attribute touching beyond what the readers already do.
    Private Function BuildReport(seed As GraphPartComp, model As SyncGraphModel,
                                 members As List(Of GraphPartComp)) As String
        Dim sb As New StringBuilder()
        ' Invariant culture keeps dots as decimal separators whatever the user's locale. The
        ' timestamp is still local time.
        Dim inv As CultureInfo = CultureInfo.InvariantCulture

        sb.AppendLine("GHConstrains graph export")
        sb.AppendLine("timestamp: " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", inv))
        sb.AppendLine("seed: " & PartLabel(seed))
        ' Members come from the seed's own collection, while links and nodes come from the model.
        ' A mismatch between the two counts is itself a useful signal.
        sb.AppendLine("members: " & members.Count.ToString(inv) _
                      & " (links=" & model.Links.Count.ToString(inv) _
                      & ", nodes=" & model.Nodes.Count.ToString(inv) & ")")
        sb.AppendLine("closures: " & model.Closures.Count.ToString(inv) _
                      & "  closureError: " & F(model.ClosureError))
        sb.AppendLine()

        ' ---- Shifted from rest --------------------------------
        ' A residual DOF (slide / ball quaternion / rotate) means the
        ' joint is carrying a deviation from rest into the posed
        ' planes. Surface the per-node reason plus the rest-vs-current
        ' origin delta so the user has a quantitative handle on it.
        sb.AppendLine("=== SHIFTED FROM REST ===")
        Dim anyShift As Boolean = False
        For Each nNode As ConstraintNodeComp In model.Nodes
            Dim reasons As List(Of String) = NodeShiftReasons(nNode)
            ' Nodes with no reasons are skipped. anyShift records whether any node or link was
            ' listed, so the "(none)" line can be printed afterwards.
            If reasons.Count = 0 Then Continue For
            anyShift = True
            sb.AppendLine("* NODE " & PartLabel(nNode))
            For Each r As String In reasons
                sb.AppendLine("    - " & r)
            Next
            AppendPoseDelta(sb, nNode)
        Next
        For Each l As ConstraintLinkComp In model.Links
            If Not TransformNearIdentity(l.CurrentXform) Then
                anyShift = True
                sb.AppendLine("* LINK " & PartLabel(l) & "  body transform ≠ identity")
                AppendTransform(sb, "    xform", l.CurrentXform)
                ' Transforming the world origin gives the translation part of the xform. A pure
                ' move by (5,0,0) prints origin → (5, 0, 0).
                Dim origin As New Point3d(Point3d.Origin)
                origin.Transform(l.CurrentXform)
                sb.AppendLine("    origin → " & Pt(origin))
            End If
        Next
        If Not anyShift Then sb.AppendLine("(none — all joints at rest, all link transforms identity)")
        sb.AppendLine()

        ' ---- Tree stack, root-first ---------------------------
        ' Each entry shows the joint and the active motion DOFs (R /
        ' S / B) plus the closure flag.
        sb.AppendLine("=== KINEMATIC TREE (root-first) ===")
        Dim treeStack As List(Of ConstraintNodeComp) = model.TreeJoints()
        If treeStack.Count = 0 Then
            sb.AppendLine("(no tree joints — free / fixed roots only)")
        Else
            ' The index is the position in root-first order from TreeJoints.
            For i As Integer = 0 To treeStack.Count - 1
                sb.AppendLine("  [" & i.ToString(inv) & "] " _
                              & PartLabel(treeStack(i)) & MotionFlags(treeStack(i)))
            Next
        End If
        sb.AppendLine()

        ' ---- Closures -----------------------------------------
        ' One line per closure the model found: the closing node,
        ' the clusters it joins and the closing link.
        sb.AppendLine("=== CLOSURES ===")
        If model.Closures.Count = 0 Then
            sb.AppendLine("(none)")
        Else
            For Each closure As SyncGraphModel.ClosureInfo In model.Closures
                sb.AppendLine("* node=" & PartLabel(closure.Node) _
                              & "  clusterA=" & closure.ClusterA.ToString(inv) _
                              & "  clusterB=" & closure.ClusterB.ToString(inv) _
                              & "  linkB=" & PartLabel(closure.LinkB) _
                              & "  radiusScale=" & F(closure.RadiusScale))
            Next
        End If
        sb.AppendLine()

        ' ---- Nodes --------------------------------------------
        sb.AppendLine("=== NODES ===")
        For Each n As ConstraintNodeComp In model.Nodes
            AppendNode(sb, n, model)
            sb.AppendLine()
        Next

        ' ---- Links --------------------------------------------
        sb.AppendLine("=== LINKS ===")
        For Each l As ConstraintLinkComp In model.Links
            AppendLink(sb, l, model)
            sb.AppendLine()
        Next

        ' ---- Raw edge table -----------------------------------
        ' Belt-and-suspenders view: every member's edges as reported
        ' by the edge readers. Useful when something looks
        ' structurally off — the model output is easier to
        ' eyeball next to the raw store.
        sb.AppendLine("=== EDGES (raw) ===")
        ' This section walks the collected members, not model.Nodes/Links, so parts the model left
        ' out still show up here.
        For Each m As GraphPartComp In members
            For Each e As GraphPartComp.GraphEdgeRec In m.Edges
                ' FindPart may return Nothing for an id it cannot resolve. PartLabel then prints
                ' "(null)", and the trailing short guid still identifies the missing part.
                Dim other As GraphPartComp = m.FindPart(e.OtherId)
                sb.AppendLine(PartLabel(m) & " :" & PortName(e.MyPort) _
                              & "  ↔  " & PartLabel(other) _
                              & " :" & PortName(e.OtherPort) _
                              & "  [" & ShortGuid(e.OtherId) & "]")
            Next
        Next

        Return sb.ToString()
    End Function

    Private Sub AppendNode(sb As StringBuilder, n As ConstraintNodeComp,
                           model As SyncGraphModel)
        sb.AppendLine("NODE " & PartLabel(n))
        sb.AppendLine("  guid: " & n.InstanceGuid.ToString("D"))
        sb.AppendLine("  motions: rotate=" & Yn(n.AllowRotate) _
                      & "  slide=" & Yn(n.AllowSlide) _
                      & "  ball=" & Yn(n.AllowBall) _
                      & "  orientToCurve=" & Yn(n.OrientToCurve))
        sb.AppendLine("  flags: closure=" & Yn(n.GraphClosure) _
                      & "  unused=" & Yn(n.GraphUnused) _
                      & "  overConnected=" & Yn(n.GraphOverConnected) _
                      & "  lockUnselected=" & Yn(n.LockUnselected))
        sb.AppendLine("  canvas: " & CanvasPivot(n))
        sb.AppendLine("  restPlane: o=" & Pt(n.RestPlane.Origin) _
                      & "  x=" & Vec(n.RestPlane.XAxis) _
                      & "  y=" & Vec(n.RestPlane.YAxis) _
                      & "  z=" & Vec(n.RestPlane.ZAxis))
        If n.RestSlideCurve IsNot Nothing Then
            Dim c As Curve = n.RestSlideCurve
            sb.AppendLine("  path: length=" & F(c.GetLength()) _
                          & "  start=" & Pt(c.PointAtStart) _
                          & "  end=" & Pt(c.PointAtEnd) _
                          & "  domain=[" & F(c.Domain.T0) & "," & F(c.Domain.T1) & "]" _
                          & "  type=" & c.GetType().Name)
            sb.AppendLine("  pathSeed: PathSlide0=" & F(n.PathSlide0) _
                          & "  HasPathFrame0=" & Yn(n.HasPathFrame0) _
                          & "  HasPathRestSeeded=" & Yn(n.HasPathRestSeeded))
        Else
            sb.AppendLine("  path: (none)")
        End If
        ' Raw DOF values are printed for every node, whatever its motion flags, so stale values on
        ' disabled motions stay visible.
        sb.AppendLine("  DOF: rotateZ_deg=" & F(RhinoMath.ToDegrees(n.DofRotateZ)) _
                      & "  slide=" & F(n.DofSlide) _
                      & "  slideDisplay=" & F(n.SlideDisplayValue()) _
                      & "  ballQ=" & Quat(n.BallQ))
        If n.AllowBall Then
            Dim tiltX As Double = 0.0
            Dim tiltY As Double = 0.0
            Dim tiltZ As Double = 0.0
            n.GetBallTiltAngles(tiltX, tiltY, tiltZ)
            sb.AppendLine("  ballTilt_deg: x=" & F(RhinoMath.ToDegrees(tiltX)) _
                          & "  y=" & F(RhinoMath.ToDegrees(tiltY)) _
                          & "  z=" & F(RhinoMath.ToDegrees(tiltZ)))
        End If
        If n.HasUserLimits Then
            sb.AppendLine("  rotateLimits_deg: [" & F(RhinoMath.ToDegrees(n.LimitMin)) _
                          & ", " & F(RhinoMath.ToDegrees(n.LimitMax)) & "]")
        End If
        ' Both ranges are printed if either limit is set. The hasX/hasY flags tell which pair is
        ' meaningful.
        If n.HasUserBallLimitX OrElse n.HasUserBallLimitY Then
            sb.AppendLine("  ballLimits_deg: x=[" & F(RhinoMath.ToDegrees(n.LimitBallXMin)) _
                          & "," & F(RhinoMath.ToDegrees(n.LimitBallXMax)) & "]" _
                          & "  y=[" & F(RhinoMath.ToDegrees(n.LimitBallYMin)) _
                          & "," & F(RhinoMath.ToDegrees(n.LimitBallYMax)) & "]" _
                          & "  hasX=" & Yn(n.HasUserBallLimitX) _
                          & "  hasY=" & Yn(n.HasUserBallLimitY))
        End If
        Dim shiftReasons As List(Of String) = NodeShiftReasons(n)
        If shiftReasons.Count = 0 Then
            sb.AppendLine("  shiftedFromRest: NO")
        Else
            sb.AppendLine("  shiftedFromRest: YES — " & String.Join("; ", shiftReasons))
        End If
        AppendPoseDelta(sb, n)
        sb.AppendLine("  zeroPlane: o=" & Pt(n.CurrentZeroPlane.Origin) _
                      & "  z=" & Vec(n.CurrentZeroPlane.ZAxis))
        sb.AppendLine("  posedPlane: o=" & Pt(n.CurrentPosedPlane.Origin) _
                      & "  z=" & Vec(n.CurrentPosedPlane.ZAxis))
        sb.AppendLine("  axis: o=" & Pt(n.CurrentAxisOrigin) _
                      & "  d=" & Vec(n.CurrentAxisDirection))
        Dim adj As List(Of ConstraintLinkComp) = n.AdjacentLinks()
        If adj.Count = 0 Then
            sb.AppendLine("  adjacentLinks: (none)")
        Else
            Dim labels As New List(Of String)
            For Each l As ConstraintLinkComp In adj
                labels.Add(PartLabel(l) & " cluster=" & model.ClusterOfLink(l).ToString(CultureInfo.InvariantCulture))
            Next
            sb.AppendLine("  adjacentLinks: " & String.Join(", ", labels))
        End If
        ' Edge dump for THIS part only, in a labeled block.
        sb.AppendLine("  edges:")
        AppendEdges(sb, n)
    End Sub

    Private Sub AppendLink(sb As StringBuilder, l As ConstraintLinkComp,
                           model As SyncGraphModel)
        sb.AppendLine("LINK " & PartLabel(l))
        sb.AppendLine("  guid: " & l.InstanceGuid.ToString("D"))
        sb.AppendLine("  base(fixed)=" & Yn(l.SyncLeader) _
                      & "  lockUnselected=" & Yn(l.LockUnselected))
        sb.AppendLine("  canvas: " & CanvasPivot(l))
        sb.AppendLine("  cluster: " & model.ClusterOfLink(l).ToString(CultureInfo.InvariantCulture))
        ' Post a coarse summary of the rest geometry instead of full
        ' geometry dumps.
        sb.AppendLine("  restGeometry: count=" & l.RestGeometry.Count.ToString(CultureInfo.InvariantCulture) _
                      & "  bbox=" & BBoxSummary(l.RestGeometry))
        Dim shifted As Boolean = Not TransformNearIdentity(l.CurrentXform)
        sb.AppendLine("  shiftedFromRest: " & If(shifted, "YES (CurrentXform ≠ identity)", "NO"))
        AppendTransform(sb, "  xform", l.CurrentXform)
        sb.AppendLine("  edges:")
        AppendEdges(sb, l)
    End Sub

    Private Sub AppendEdges(sb As StringBuilder, part As GraphPartComp)
        If part.Edges.Count = 0 Then
            sb.AppendLine("    (none)")
            Return
        End If
        For Each e As GraphPartComp.GraphEdgeRec In part.Edges
            Dim other As GraphPartComp = part.FindPart(e.OtherId)
            sb.AppendLine("    :" & PortName(e.MyPort) _
                          & " → " & PartLabel(other) _
                          & " :" & PortName(e.OtherPort))
        Next
    End Sub

    ' Print both the rest origin and the current posed origin plus
    ' their distance in document units. Skips the pose line when
    ' either plane is invalid — avoids printing junk into the report.
    Private Sub AppendPoseDelta(sb As StringBuilder, n As ConstraintNodeComp)
        ' OrElse stops at the first invalid plane, so Origin is only read from valid planes.
        If Not n.RestPlane.IsValid OrElse Not n.CurrentPosedPlane.IsValid Then Return
        Dim d As Double = n.RestPlane.Origin.DistanceTo(n.CurrentPosedPlane.Origin)
        sb.AppendLine("    posedOrigin=" & Pt(n.CurrentPosedPlane.Origin) _
                      & "  restOrigin=" & Pt(n.RestPlane.Origin) _
                      & "  |Δorigin|=" & F(d))
    End Sub

    ' ============================================================
    '  Formatters
    ' ============================================================

    Private Function PartLabel(p As GraphPartComp) As String
        If p Is Nothing Then Return "(null)"
        Dim kind As String
        If TypeOf p Is ConstraintNodeComp Then
            kind = "Node"
        ElseIf TypeOf p Is ConstraintLinkComp Then
            kind = "Link"
        Else
            kind = "Part"
        End If
        ' An empty or null nickname falls back to the component's Name.
        Dim nick As String = If(String.IsNullOrEmpty(p.NickName), p.Name, p.NickName)
        Return kind & "(""" & nick & """ " & ShortGuid(p.InstanceGuid) & ")"
    End Function

    Private Function ShortGuid(id As System.Guid) As String
        ' The "N" format is 32 hex digits without hyphens. Eight digits can collide, so the full
        ' "D" guid is printed in each NODE and LINK block.
        Dim s As String = id.ToString("N")
        Return If(s.Length >= 8, s.Substring(0, 8), s)
    End Function

    Private Function PortName(port As Integer) As String
        ' Any port other than PortTop or PortBottom, including PortNone, prints as "None".
        Select Case port
            Case GraphPartComp.PortTop : Return "Top"
            Case GraphPartComp.PortBottom : Return "Bottom"
            Case Else : Return "None"
        End Select
    End Function

    Private Function MotionFlags(n As ConstraintNodeComp) As String
        Dim parts As New List(Of String)
        If n.AllowRotate Then parts.Add("R")
        If n.AllowSlide Then parts.Add("S")
        If n.AllowBall Then parts.Add("B")
        If n.GraphClosure Then parts.Add("closure")
        ' A node with no flags set prints " []".
        Return " [" & String.Join(",", parts) & "]"
    End Function

    Private Function CanvasPivot(p As GraphPartComp) As String
        ' Attributes can be Nothing, so the pivot is not read in that case.
        If p.Attributes Is Nothing Then Return "(no attrs)"
        Dim pvt As PointF = p.Attributes.Pivot
        Return "(" & F(pvt.X) & ", " & F(pvt.Y) & ")"
    End Function

    Private Function BBoxSummary(geos As List(Of GeometryBase)) As String
        If geos Is Nothing OrElse geos.Count = 0 Then Return "(empty)"
        ' BoundingBox.Empty is invalid. If every geometry is Nothing or has an invalid box, bb
        ' stays invalid and the summary reads "(invalid)".
        Dim bb As BoundingBox = BoundingBox.Empty
        For Each g As GeometryBase In geos
            If g Is Nothing Then Continue For
            ' With accurate = False, RhinoCommon may return a box looser than the true extents.
            ' That is acceptable for a coarse summary.
            Dim gb As BoundingBox = g.GetBoundingBox(False)
            If gb.IsValid Then bb.Union(gb)
        Next
        If Not bb.IsValid Then Return "(invalid)"
        Return "diag=" & F(bb.Diagonal.Length) _
               & "  min=" & Pt(bb.Min) _
               & "  max=" & Pt(bb.Max)
    End Function

    Private Sub AppendTransform(sb As StringBuilder, label As String, xf As Transform)
        ' The validity check comes first, so an invalid matrix is never dumped entry by entry.
        If Not xf.IsValid Then
            sb.AppendLine(label & ": (invalid)")
            Return
        End If
        If TransformNearIdentity(xf) Then
            sb.AppendLine(label & ": Identity")
            Return
        End If
        sb.AppendLine(label & ":")
        ' Rows are printed outer and columns inner, so each bracketed line is one matrix row.
        For r As Integer = 0 To 3
            sb.Append("      [")
            For c As Integer = 0 To 3
                If c > 0 Then sb.Append(", ")
                sb.Append(F(xf(r, c)))
            Next
            sb.AppendLine("]")
        Next
    End Sub

    Private Function TransformNearIdentity(xf As Transform) As Boolean
        ' An invalid transform never counts as identity, so such a link is always listed under
        ' SHIFTED FROM REST and its xform prints as "(invalid)".
        If Not xf.IsValid Then Return False
        Dim id As Transform = Transform.Identity
        For r As Integer = 0 To 3
            For c As Integer = 0 To 3
                ' Each of the 16 entries is checked on its own against 1e-8. A link translated by
                ' 1e-7 is therefore reported as shifted, even though F prints that offset as 0.
                If Math.Abs(xf(r, c) - id(r, c)) > 0.00000001 Then Return False
            Next
        Next
        Return True
    End Function

    ' The identity quaternion is (1, 0, 0, 0); (-1, 0, 0, 0) represents
    ' the same rotation. Treat either sign as identity so a sign flip
    ' doesn't spuriously flag a part as "shifted". An invalid
    ' quaternion counts as identity too.
    Private Function QuatNearIdentity(q As Quaternion) As Boolean
        If Not q.IsValid Then Return True
        ' Sum of absolute component differences against (1,0,0,0) and (-1,0,0,0). For example,
        ' (0.99999999995, 0, 0, 0) differs by 5e-11 and counts as identity. A tilt of about 1e-10
        ' in any single component counts as shifted.
        Dim posD As Double = Math.Abs(q.A - 1.0) + Math.Abs(q.B) + Math.Abs(q.C) + Math.Abs(q.D)
        Dim negD As Double = Math.Abs(q.A + 1.0) + Math.Abs(q.B) + Math.Abs(q.C) + Math.Abs(q.D)
        Return Math.Min(posD, negD) < 0.0000000001
    End Function

    Private Function Yn(v As Boolean) As String
        Return If(v, "yes", "no")
    End Function

    Private Function F(v As Double) As String
        ' NaN and infinities are printed as-is by their invariant names.
        If Not Double.IsFinite(v) Then Return v.ToString(CultureInfo.InvariantCulture)
        ' At most six decimals, with trailing zeros dropped. For example, 1.23456789 prints
        ' "1.234568" and 2.0 prints "2".
        Return v.ToString("0.######", CultureInfo.InvariantCulture)
    End Function

    Private Function Pt(p As Point3d) As String
        If Not p.IsValid Then Return "(invalid)"
        Return "(" & F(p.X) & ", " & F(p.Y) & ", " & F(p.Z) & ")"
    End Function

    Private Function Vec(v As Vector3d) As String
        If Not v.IsValid Then Return "(invalid)"
        Return "(" & F(v.X) & ", " & F(v.Y) & ", " & F(v.Z) & ")"
    End Function

    Private Function Quat(q As Quaternion) As String
        If Not q.IsValid Then Return "(invalid)"
        Return "(" & F(q.A) & ", " & F(q.B) & ", " & F(q.C) & ", " & F(q.D) & ")"
    End Function

End Module
