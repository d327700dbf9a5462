' Lets the user pick and drag parts of a constraint graph in a Rhino viewport through a single
' mouse callback. Parts register and unregister through shared methods, and the callback stays
' enabled only while the registered set is non-empty. A left press first looks for the nearest
' node handle in screen pixels. Failing that, it picks the link whose geometry lies nearest along
' the pick ray and stores the hit as a tip in that link's local frame. Move either refreshes idle
' hover or feeds the active drag to ConstraintHandles or KinematicSolve. Release either ends the
' drag or, for a handle press that never passed the slop, opens a value box; the instance fields
' carry this state from press to release.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.Runtime
Imports Rhino.UI
Imports RhinoMath = Rhino.RhinoMath

Friend NotInheritable Class GraphMouse
    Inherits MouseCallback

    ''' <summary>
    ''' Screen distance in client pixels, compared squared, that separates a handle click from a
    ''' drag; a move of (3,2) gives 13 &lt; 16 and still counts as a click.
    ''' </summary>
    Private Const ClickSlopPx As Double = 4.0

    ''' <summary>
    ''' Created on the first registration and then kept; later changes only toggle its Enabled flag.
    ''' </summary>
    Private Shared _instance As GraphMouse

    ''' <summary>
    ''' A HashSet, so registering a part twice keeps one entry and one Unregister removes it; every
    ''' access goes through _lock.
    ''' </summary>
    Private Shared ReadOnly _parts As New HashSet(Of GraphPartComp)
    Private Shared ReadOnly _lock As New Object

    ''' <summary>
    ''' At most one of _dragLink and _dragNode is set during a drag; node handle drags also set
    ''' _handleKind.
    ''' </summary>
    Private _dragLink As ConstraintLinkComp
    Private _dragNode As ConstraintNodeComp
    Private _handleKind As ConstraintHandles.HandleKind = ConstraintHandles.HandleKind.None
    ''' <summary>
    ''' Press position in client pixels, used by both move and release for the slop test.
    ''' </summary>
    Private _downClient As System.Drawing.Point
    ''' <summary>
    ''' The picked tip in the link's local frame, fixed for the whole drag and passed to the solver
    ''' on every move.
    ''' </summary>
    Private _tipRest As Point3d
    ''' <summary>
    ''' Set only when a press picks something; move and release do nothing drag-related while it is
    ''' False.
    ''' </summary>
    Private _dragging As Boolean

    ''' <summary>
    ''' The set is updated before UpdateEnabled reads its count, so a part's first registration
    ''' enables the callback; a Nothing part is ignored.
    ''' </summary>
    Friend Shared Sub Register(part As GraphPartComp)
        If part Is Nothing Then Return
        SyncLock _lock
            _parts.Add(part)
        End SyncLock
        UpdateEnabled()
        HandleDisplayConduit.Sync()
    End Sub

    ''' <summary>
    ''' Removing a part that was never added leaves the set unchanged, but enabled state and the
    ''' conduit are still re-synced.
    ''' </summary>
    Friend Shared Sub Unregister(part As GraphPartComp)
        If part Is Nothing Then Return
        SyncLock _lock
            _parts.Remove(part)
        End SyncLock
        UpdateEnabled()
        HandleDisplayConduit.Sync()
    End Sub

    ''' <summary>
    ''' The count is read under the lock, but Enabled is toggled outside it; with no parts and no
    ''' instance yet, nothing is created.
    ''' </summary>
    Private Shared Sub UpdateEnabled()
        Dim any As Boolean
        SyncLock _lock
            any = _parts.Count > 0
        End SyncLock
        If any Then
            If _instance Is Nothing Then _instance = New GraphMouse()
            If Not _instance.Enabled Then _instance.Enabled = True
        ElseIf Not _instance Is Nothing AndAlso _instance.Enabled Then
            _instance.Enabled = False
        End If
    End Sub

    ''' <summary>Recomputes MouseCallback.Enabled from registered parts (call after Nested / Active / Kind changes).</summary>
    Friend Shared Sub SyncEnabled()
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Returns a copy, so handlers can loop over parts while Register or Unregister changes the
    ''' live set.
    ''' </summary>
    Friend Shared Function SnapshotParts() As List(Of GraphPartComp)
        SyncLock _lock
            Return New List(Of GraphPartComp)(_parts)
        End SyncLock
    End Function

    ''' <summary>
    ''' Only a left press is handled; node handles are tried before link geometry, so a handle in
    ''' front of a link always wins.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseCallbackEventArgs)
        MyBase.OnMouseDown(e)
        If e Is Nothing OrElse e.Button <> MouseButtons.Left Then Return
        Dim view As RhinoView = e.View
        If view Is Nothing Then Return
        ViewportCursor.NotifyRhinoClientPick(view, e.ViewportPoint)
        Dim vp As RhinoViewport = view.ActiveViewport
        If vp Is Nothing Then Return
        Dim candNodes As New List(Of ConstraintNodeComp)
        Dim candLinks As New List(Of ConstraintLinkComp)
        For Each part As GraphPartComp In SnapshotParts()
            If Not part.IsInteractive() Then Continue For
            Dim nd As ConstraintNodeComp = TryCast(part, ConstraintNodeComp)
            If nd IsNot Nothing Then
                candNodes.Add(nd)
                Continue For
            End If
            Dim lk As ConstraintLinkComp = TryCast(part, ConstraintLinkComp)
            If lk IsNot Nothing Then candLinks.Add(lk)
        Next
        ' Returning here leaves e.Cancel unset, so Rhino handles the press normally when no part
        ' is interactive.
        If candNodes.Count = 0 AndAlso candLinks.Count = 0 Then Return

        ' Any open value box and the previous drag state are cleared before a new pick is made.
        FormConstraintValueBox.CloseActive()
        _dragging = False
        _dragLink = Nothing
        _dragNode = Nothing
        _handleKind = ConstraintHandles.HandleKind.None
        _downClient = e.ViewportPoint

        Dim bestNode As ConstraintNodeComp = Nothing
        Dim bestHk As ConstraintHandles.HandleKind = ConstraintHandles.HandleKind.None
        Dim bestPx As Double = Double.MaxValue
        For Each nd As ConstraintNodeComp In candNodes
            nd.EnsureGraphPose()
            Dim hk As ConstraintHandles.HandleKind = ConstraintHandles.HandleKind.None
            Dim dist As Double = Double.MaxValue
            ' The strict comparison keeps the earlier node in snapshot order when two handles are
            ' the same pixel distance away.
            If ConstraintHandles.TryPick(nd, vp, e.ViewportPoint, hk, dist) AndAlso dist < bestPx Then
                bestNode = nd
                bestHk = hk
                bestPx = dist
            End If
        Next
        ' Only the winning node keeps a hover handle, every other candidate is cleared, and
        ' cancelling the event keeps Rhino from also acting on the press.
        If Not bestNode Is Nothing Then
            _dragNode = bestNode
            _handleKind = bestHk
            _dragging = True
            bestNode.LiveDrag = True
            bestNode.SetHoverHandle(bestHk)
            For Each nd As ConstraintNodeComp In candNodes
                If Not ReferenceEquals(nd, bestNode) Then nd.SetHoverHandle(ConstraintHandles.HandleKind.None)
            Next
            e.Cancel = True
            Return
        End If

        ' A zero-length view direction cannot form a ray, so link picking is skipped without
        ' cancelling the event.
        Dim line As Line = vp.ClientToWorld(e.ViewportPoint)
        Dim dir As Vector3d = line.Direction
        If Not dir.Unitize() Then Return
        Dim ray As New Ray3d(line.From, dir)

        Dim bestLink As ConstraintLinkComp = Nothing
        Dim bestRayT As Double = Double.MaxValue
        Dim bestW As Point3d = Point3d.Unset
        ' Links compete on distance along the ray rather than on screen distance, so the hit
        ' nearest the camera wins.
        For Each lk As ConstraintLinkComp In candLinks
            lk.EnsureGraphPose()
            lk.RecomputeLocalPose()
            Dim world As Point3d = Point3d.Unset
            Dim rayT As Double = Double.MaxValue
            If TryPickOnGeometry(lk, vp, e.ViewportPoint, ray, world, rayT) Then
                If rayT < bestRayT Then
                    bestLink = lk
                    bestRayT = rayT
                    bestW = world
                End If
            End If
        Next
        If bestLink Is Nothing OrElse Not bestW.IsValid Then Return

        ' TryGetInverse writes into the same variable; an invalid or non-invertible transform
        ' falls back to identity, which keeps the pick point in world coordinates.
        Dim toLocal As Transform = bestLink.CurrentXform
        If Not toLocal.IsValid OrElse Not toLocal.TryGetInverse(toLocal) Then toLocal = Transform.Identity
        Dim tipAtPick As Point3d = bestW
        tipAtPick.Transform(toLocal)
        ' Clearing the tip flag on the other links of the same graph leaves the dragged link as
        ' the only one with a tip.
        For Each member As GraphPartComp In bestLink.CollectGraphMembers()
            Dim lnk As ConstraintLinkComp = TryCast(member, ConstraintLinkComp)
            If lnk IsNot Nothing AndAlso Not ReferenceEquals(lnk, bestLink) Then lnk.HasTipLocal = False
        Next
        bestLink.TipLocal = tipAtPick
        bestLink.HasTipLocal = True
        bestLink.LiveDrag = True
        _dragLink = bestLink
        _tipRest = tipAtPick
        _dragging = True
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Runs for any button; without an active drag it only refreshes hover highlights.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(e As MouseCallbackEventArgs)
        MyBase.OnMouseMove(e)
        If e Is Nothing Then Return
        Dim view As RhinoView = e.View
        If view Is Nothing Then Return
        ViewportCursor.NotifyRhinoClientPick(view, e.ViewportPoint)
        Dim vp As RhinoViewport = view.ActiveViewport
        If vp Is Nothing Then Return
        If Not _dragging Then
            UpdateIdleHover(vp, e.ViewportPoint)
            Return
        End If

        Dim line As Line = vp.ClientToWorld(e.ViewportPoint)
        Dim dir As Vector3d = line.Direction
        If Not dir.Unitize() Then Return
        Dim ray As New Ray3d(line.From, dir)

        ' A handle drag is forwarded only after the cursor passes the slop, but the event is
        ' cancelled either way, so small jitter neither moves the handle nor reaches Rhino.
        If Not _dragNode Is Nothing AndAlso _handleKind <> ConstraintHandles.HandleKind.None Then
            Dim dx As Integer = e.ViewportPoint.X - _downClient.X
            Dim dy As Integer = e.ViewportPoint.Y - _downClient.Y
            If dx * dx + dy * dy >= ClickSlopPx * ClickSlopPx Then
                ConstraintHandles.ApplyDrag(_dragNode, _handleKind, ray, vp)
            End If
            e.Cancel = True
            Return
        End If

        If Not _dragLink Is Nothing Then
            ' The camera direction is used as the drag plane's view axis, falling back to the ray
            ' direction when it cannot be unitized.
            Dim viewDir As Vector3d = vp.CameraDirection
            If Not viewDir.Unitize() Then viewDir = dir
            KinematicSolve.ApplyDrag(_dragLink, _tipRest, ray, viewDir)
            ViewportPreview.TryRedrawLinkedOrActiveDoc(_dragLink)
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' The first pass finds the closest handle among interactive nodes. The second pass visits
    ''' every node, so non-interactive nodes are always cleared. If nothing is hit, bestNode stays
    ''' Nothing and all nodes lose their hover.
    ''' </summary>
    Private Shared Sub UpdateIdleHover(vp As RhinoViewport, clientPt As System.Drawing.Point)
        Dim bestNode As ConstraintNodeComp = Nothing
        Dim bestHk As ConstraintHandles.HandleKind = ConstraintHandles.HandleKind.None
        Dim bestPx As Double = Double.MaxValue
        For Each part As GraphPartComp In SnapshotParts()
            Dim nd As ConstraintNodeComp = TryCast(part, ConstraintNodeComp)
            If nd Is Nothing OrElse Not nd.IsInteractive() Then Continue For
            Dim hk As ConstraintHandles.HandleKind = ConstraintHandles.HandleKind.None
            Dim dist As Double = Double.MaxValue
            If ConstraintHandles.TryPick(nd, vp, clientPt, hk, dist) AndAlso dist < bestPx Then
                bestNode = nd
                bestHk = hk
                bestPx = dist
            End If
        Next
        For Each part As GraphPartComp In SnapshotParts()
            Dim nd As ConstraintNodeComp = TryCast(part, ConstraintNodeComp)
            If nd Is Nothing Then Continue For
            If ReferenceEquals(nd, bestNode) Then
                nd.SetHoverHandle(bestHk)
            Else
                nd.SetHoverHandle(ConstraintHandles.HandleKind.None)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The slop test here uses the release point. A release at (2,2) from the press gives 8 &lt; 16
    ''' and counts as a click. With no event args, dx and dy are 0, yet the value-box branch still
    ''' requires e, so that case ends the edit instead.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(e As MouseCallbackEventArgs)
        MyBase.OnMouseUp(e)
        If Not _dragging Then Return
        _dragging = False
        If Not _dragNode Is Nothing AndAlso _handleKind <> ConstraintHandles.HandleKind.None Then
            Dim dxUp As Integer = If(e Is Nothing, 0, e.ViewportPoint.X - _downClient.X)
            Dim dyUp As Integer = If(e Is Nothing, 0, e.ViewportPoint.Y - _downClient.Y)
            Dim slopHit As Boolean = dxUp * dxUp + dyUp * dyUp >= ClickSlopPx * ClickSlopPx
            Dim nodeHit As ConstraintNodeComp = _dragNode
            Dim hkHit As ConstraintHandles.HandleKind = _handleKind
            ' Drag state is cleared before the value box is built, so a new press starts clean.
            _dragNode = Nothing
            _handleKind = ConstraintHandles.HandleKind.None
            If Not slopHit AndAlso Not e Is Nothing Then
                ' A click on the BallLook handle only ends the edit. A click on any other handle
                ' opens a value box at the screen cursor, prefilled with that handle's current
                ' value.
                If hkHit = ConstraintHandles.HandleKind.BallLook Then
                    nodeHit.EndHandleEdit()
                Else
                    Dim txt As String = HandleInitialText(nodeHit, hkHit)
                    Dim mouseAbs As System.Drawing.Point = Cursor.Position
                    Dim valueBox As New FormConstraintValueBox(mouseAbs, nodeHit, hkHit, txt)
                End If
            Else
                nodeHit.EndHandleEdit()
            End If
            If Not e Is Nothing Then e.Cancel = True
            Return
        End If
        ' The solver's drag is ended before the final redraw, so the redraw shows the released
        ' pose.
        If Not _dragLink Is Nothing Then
            Dim dl As ConstraintLinkComp = _dragLink
            _dragLink = Nothing
            KinematicSolve.EndLiveDrag(dl)
            ViewportPreview.TryRedrawLinkedOrActiveDoc(dl)
        End If
        If Not e Is Nothing Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Values are formatted with the invariant culture, so the decimal separator is always a dot.
    ''' Slide shows up to three decimals and angles in degrees show up to two. Rotation and tilt
    ''' pass through WrapDeg0To360, while limits are shown unwrapped. Kinds not listed, such as None
    ''' or BallLook, give an empty string.
    ''' </summary>
    Private Shared Function HandleInitialText(node As ConstraintNodeComp, kind As ConstraintHandles.HandleKind) As String
        If node Is Nothing Then Return ""
        Select Case kind
            Case ConstraintHandles.HandleKind.Slide
                Return node.SlideDisplayValue().ToString("0.###", Globalization.CultureInfo.InvariantCulture)
            Case ConstraintHandles.HandleKind.Rotate
                Return ConstraintHandles.WrapDeg0To360(RhinoMath.ToDegrees(node.DofRotateZ)).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
            Case ConstraintHandles.HandleKind.RotateLimitMin
                ' Without user limits, a minimum shows 0 and a maximum shows π/2 rad; ToDegrees
                ' turns that into 90, formatted as "90".
                Return RhinoMath.ToDegrees(If(node.HasUserLimits, node.LimitMin, 0.0)).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
            Case ConstraintHandles.HandleKind.RotateLimitMax
                Return RhinoMath.ToDegrees(If(node.HasUserLimits, node.LimitMax, Math.PI / 2.0)).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
            Case ConstraintHandles.HandleKind.BallX, ConstraintHandles.HandleKind.BallY, ConstraintHandles.HandleKind.BallZ
                Dim tiltX As Double = 0.0
                Dim tiltY As Double = 0.0
                Dim tiltZ As Double = 0.0
                ' All three tilt angles are filled, and the handle kind picks which one is shown;
                ' BallX keeps the X default.
                node.GetBallTiltAngles(tiltX, tiltY, tiltZ)
                Dim tiltRad As Double = tiltX
                If kind = ConstraintHandles.HandleKind.BallY Then tiltRad = tiltY
                If kind = ConstraintHandles.HandleKind.BallZ Then tiltRad = tiltZ
                Return ConstraintHandles.WrapDeg0To360(RhinoMath.ToDegrees(tiltRad)).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
            Case ConstraintHandles.HandleKind.BallXLimitMin
                Return RhinoMath.ToDegrees(If(node.HasUserBallLimitX, node.LimitBallXMin, 0.0)).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
            Case ConstraintHandles.HandleKind.BallXLimitMax
                Return RhinoMath.ToDegrees(If(node.HasUserBallLimitX, node.LimitBallXMax, Math.PI / 2.0)).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
            Case ConstraintHandles.HandleKind.BallYLimitMin
                Return RhinoMath.ToDegrees(If(node.HasUserBallLimitY, node.LimitBallYMin, 0.0)).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
            Case ConstraintHandles.HandleKind.BallYLimitMax
                Return RhinoMath.ToDegrees(If(node.HasUserBallLimitY, node.LimitBallYMax, Math.PI / 2.0)).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
            Case ConstraintHandles.HandleKind.BallZLimitMin
                Return RhinoMath.ToDegrees(If(node.HasUserBallLimitZ, node.LimitBallZMin, 0.0)).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
            Case ConstraintHandles.HandleKind.BallZLimitMax
                Return RhinoMath.ToDegrees(If(node.HasUserBallLimitZ, node.LimitBallZMax, Math.PI / 2.0)).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns the smallest along-ray distance over all pieces of the link's current geometry.
    ''' Meshes, including Breps meshed here, use an exact ray hit. Curves, points and other geometry
    ''' must project within 22 pixels of the cursor. Because the ray direction is a unit vector,
    ''' both kinds of test measure in the same world units.
    ''' </summary>
    Private Shared Function TryPickOnGeometry(link As ConstraintLinkComp, vp As RhinoViewport, clientPt As System.Drawing.Point, ray As Ray3d,
                                               ByRef tipWorld As Point3d, ByRef bestRayT As Double) As Boolean
        tipWorld = Point3d.Unset
        bestRayT = Double.MaxValue
        Dim bestPxSq As Double = Double.MaxValue
        Dim hit As Boolean = False
        Dim cursor As New Point2d(clientPt.X, clientPt.Y)
        Dim pickPx As Double = 22.0
        Dim pickRadiusSq As Double = pickPx * pickPx
        ' A 1e6-unit segment along the ray is used where a Line is required, so curve and box
        ' candidates beyond that length are not found.
        Dim infRay As Line = New Line(ray.Position, ray.Position + ray.Direction * 1.0E+06)

        For Each g As GeometryBase In link.CurrentGeometry
            If g Is Nothing Then Continue For

            Dim mesh As Mesh = TryCast(g, Mesh)
            Dim ownedMesh As Mesh = Nothing
            If mesh Is Nothing Then
                Dim brep As Brep = TryCast(g, Brep)
                If Not brep Is Nothing Then
                    ' A Brep is meshed with fast render settings and all its pieces are appended
                    ' into the first mesh. That mesh is created here, so only it is disposed in
                    ' the Finally, and each appended piece right after it is appended; meshes from
                    ' CurrentGeometry are left alone.
                    Dim quick As Mesh() = Mesh.CreateFromBrep(brep, MeshingParameters.FastRenderMesh)
                    If Not quick Is Nothing AndAlso quick.Length > 0 Then
                        ownedMesh = quick(0)
                        For m As Integer = 1 To quick.Length - 1
                            ownedMesh.Append(quick(m))
                            quick(m).Dispose()
                        Next
                        mesh = ownedMesh
                    End If
                End If
            End If

            Try
                If Not mesh Is Nothing Then
                    ' MeshRay gives a negative parameter on a miss, which the tp >= 0 test filters
                    ' out. A mesh hit sets the pixel distance to 0, so an equal-depth screen
                    ' candidate cannot replace it.
                    Dim tp As Double = Intersect.Intersection.MeshRay(mesh, ray)
                    If tp >= 0.0 AndAlso tp < bestRayT Then
                        bestRayT = tp
                        tipWorld = ray.PointAt(tp)
                        hit = True
                        bestPxSq = 0.0
                    End If
                End If

                Dim curve As Curve = TryCast(g, Curve)
                If Not curve Is Nothing Then
                    Dim onCrv As Point3d = Point3d.Unset
                    Dim onLine As Point3d = Point3d.Unset
                    Using lc As New LineCurve(infRay)
                        ' Only the curve-side closest point is used; it must then pass the
                        ' screen-radius test in ConsiderScreenHit.
                        If curve.ClosestPoints(lc, onCrv, onLine) AndAlso onCrv.IsValid Then
                            ConsiderScreenHit(vp, cursor, pickRadiusSq, onCrv, ray, tipWorld, bestRayT, bestPxSq, hit)
                        End If
                    End Using
                End If

                Dim pt As Rhino.Geometry.Point = TryCast(g, Rhino.Geometry.Point)
                If Not pt Is Nothing Then
                    If pt.Location.IsValid Then
                        ConsiderScreenHit(vp, cursor, pickRadiusSq, pt.Location, ray, tipWorld, bestRayT, bestPxSq, hit)
                    End If
                End If

                ' Geometry with no exact test above (not a mesh, curve or point) gets a candidate
                ' at the point where the ray enters its box. The box is padded by 2% of its
                ' diagonal, never less than 1e-6, so thin or flat parts stay pickable.
                Dim bb As BoundingBox = g.GetBoundingBox(True)
                If bb.IsValid AndAlso mesh Is Nothing AndAlso curve Is Nothing AndAlso pt Is Nothing Then
                    Dim pad As Double = Math.Max(bb.Diagonal.Length * 0.02, 0.000001)
                    Dim pb As New BoundingBox(bb.Min, bb.Max)
                    pb.Inflate(pad)
                    Dim boxSpan As Interval = Interval.Unset
                    ' The tolerance defaults to 0.001 and takes the active document's absolute
                    ' tolerance when one exists; any exception while reading it keeps the default.
                    Dim tol As Double = 0.001
                    Try
                        If Not Rhino.RhinoDoc.ActiveDoc Is Nothing Then tol = Rhino.RhinoDoc.ActiveDoc.ModelAbsoluteTolerance
                    Catch
                    End Try
                    If Intersect.Intersection.LineBox(infRay, pb, tol, boxSpan) AndAlso boxSpan.IsValid Then
                        ' T0 of the intersection span is the entry side of the padded box, so the
                        ' candidate is the box face nearest the camera.
                        Dim entryPt As Point3d = infRay.PointAt(boxSpan.T0)
                        ConsiderScreenHit(vp, cursor, pickRadiusSq, entryPt, ray, tipWorld, bestRayT, bestPxSq, hit)
                    End If
                End If
            Finally
                ' The Brep-derived mesh is disposed even if an intersection test throws.
                If Not ownedMesh Is Nothing Then ownedMesh.Dispose()
            End Try
        Next
        Return hit AndAlso tipWorld.IsValid
    End Function

    ''' <summary>
    ''' With a 22-pixel radius the squared limit is 484. A point 15 pixels right and 10 down gives
    ''' 325, so it passes. Points behind the ray origin have a negative projection on the unit
    ''' direction and are dropped. A candidate replaces the best one if it is nearer along the ray
    ''' by more than 1e-9. Within 1e-9, the smaller screen distance wins.
    ''' </summary>
    Private Shared Sub ConsiderScreenHit(vp As RhinoViewport, cursor As Point2d, pickRadiusSq As Double, worldPt As Point3d,
                                          ray As Ray3d, ByRef tipWorld As Point3d, ByRef bestRayT As Double, ByRef bestPxSq As Double,
                                          ByRef hit As Boolean)
        If Not worldPt.IsValid Then Return
        Dim sc As Point2d = vp.WorldToClient(worldPt)
        Dim dx As Double = sc.X - cursor.X
        Dim dy As Double = sc.Y - cursor.Y
        Dim dPx As Double = dx * dx + dy * dy
        If dPx > pickRadiusSq Then Return
        Dim alongRay As Double = ray.Direction * (worldPt - ray.Position)
        If alongRay < 0.0 Then Return
        If alongRay < bestRayT - 1.0E-9 OrElse (Math.Abs(alongRay - bestRayT) <= 1.0E-9 AndAlso dPx < bestPxSq) Then
            bestRayT = alongRay
            bestPxSq = dPx
            tipWorld = worldPt
            hit = True
        End If
    End Sub
End Class
