' Joins Links into a kinematic graph as a joint and keeps that joint's motion state: hinge angle,
' slide position and a ball orientation quaternion, plus the limits that clamp them. SolveInstance
' reads the fixed Plane input and any optional inputs the ZUI has added, finding each by nickname
' rather than by index, then poses the node through the graph model and writes the Angle / Slide
' outputs. Viewport handle edits run in two steps: PublishAfterHandleEdit re-poses every member as
' a live preview, and EndHandleEdit commits the edit and expires the solutions. Linked number
' sliders are kept in step both ways through one-shot Rhino idle handlers, guarded by re-entrancy
' flags and a record of the last value exchanged with each slider. Write and Read persist the
' motion mode, DOFs, limits, path anchor and slider links; the rest plane and path curve come back
' from the inputs instead.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms

Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.UI

''' <summary>
''' A Constraint Node is a joint. It owns the allowed motion DOFs
''' (Rotate about plane Z, Slide along plane Z or a Path curve, and Ball /
''' free rotation about the plane origin) and, while limits are active, the
''' limit handles that clamp them. The inputs supply the rest geometry
''' (a Plane: origin = ball pivot, Z axis = hinge/slide axis, and an optional
''' Path curve) together with optional driving inputs (Limits, Ticks, ...):
''' a wired input drives the DOF from the Grasshopper graph, an unwired input
''' leaves the live viewport value untouched.
'''
''' Every DOF lives in the node so "Clear cache" and "Reset handles" reset it:
''' rotation, slide, ball orientation, ball per-axis limits and the rest
''' plane (including the path anchor) are all recorded on the node.
''' </summary>
Public Class ConstraintNodeComp
    Inherits GraphPartComp
    Implements IGH_VariableParameterComponent

    ''' <summary>
    ''' Grasshopper uses this fixed GUID to identify the component type in saved documents, so
    ''' changing it means existing files no longer resolve to this class.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("9f2b6e43-1d7a-4c58-b3e9-27c5a8d0f222")
        End Get
    End Property

    ''' <summary>
    ''' The nicknames are the lookup keys: every ZUI input and output is found by a case-insensitive
    ''' nickname search, not by index, because the ZUI adds and removes parameters at any position.
    ''' Renaming a constant means existing parameters that carry the old nickname are no longer
    ''' found.
    ''' </summary>
    Private Const NickPlane As String = "Pl"
    Private Const NickPath As String = "C"
    Private Const NickLimits As String = "Lim"
    Private Const NickLimitsX As String = "Lx"
    Private Const NickLimitsY As String = "Ly"
    Private Const NickLimitsZ As String = "Lz"
    Private Const NickHandles As String = "H"
    Private Const NickHandleScale As String = "Hs"
    Private Const NickTicks As String = "Tk"
    Private Const NickTickValues As String = "Tv"
    Private Const NickActive As String = "Ac"
    Private Const NickClearCache As String = "Cc"
    Private Const NickAngleOut As String = "A"
    Private Const NickSlideOut As String = "S"

    Public Sub New()
        MyBase.New("Constraint Node", "Node", "A joint: allowed motion (right-click: Rotation / Sliding / Ball) at a rest Plane, with limits and viewport handles. Connect its canvas grips to one Link (joint to the ground) or between two Links.")
    End Sub

    Protected Overrides ReadOnly Property Icon() As Bitmap
        Get
            ' The icon is loaded once, on first request, and the Bitmap is shared by every
            ' instance through the Shared field below.
            If _nodeIcon Is Nothing Then
                _nodeIcon = LoadEmbeddedIcon("GHConstrains.NodeIcon.png")
            End If
            Return _nodeIcon
        End Get
    End Property
    Private Shared _nodeIcon As Bitmap = Nothing

    ''' <summary>Allow rotation (DOF)</summary>
    Friend AllowRotate As Boolean = True
    ''' <summary>Allow sliding (DOF)</summary>
    Friend AllowSlide As Boolean = False
    ''' <summary>Allow free rotation (ball joint) about the node plane origin.</summary>
    Friend AllowBall As Boolean = False
    ''' <summary>With a path: keep the rest orientation relative to the path frame.</summary>
    Friend OrientToCurve As Boolean = True
    ''' <summary>Draw this node's motion handles (slide / rotate / ball).</summary>
    Friend DrawHandles As Boolean = False

    ''' <summary>
    ''' Optional tick step (Tv input). When the Ticks (Tk) toggle is on,
    ''' <see cref="TickSnapStep"/> is the detent increment: model length for
    ''' sliding, degrees for rotation and ball tilt. Typed values snap hard to
    ''' the nearest multiple; during a drag the motion stays continuous and is
    ''' pulled onto the nearest multiple whenever it comes within
    ''' <c>TickAttractFraction</c> of a step.
    ''' </summary>
    Friend TickSnapStep As Double = 0.0

    ''' <summary>Scale factor for the viewport handle size (Hs input, 1 = default).</summary>
    Friend HandleScale As Double = 1.0

    ''' <summary>
    ''' Fraction of a tick step within which a dragged value latches onto the
    ''' nearest detent; in between the motion stays continuous.
    ''' </summary>
    Private Const TickAttractFraction As Double = 0.28

    ''' <summary>Zoom-independent DOF glyph radius (screen pixels).</summary>
    Private Const GlyphRadiusPx As Double = 32.0

    ''' <summary>
    ''' Set only when a path replaces an earlier one; EnsurePathFrame0 reads it to re-anchor the
    ''' rest point on the new curve and then clears it.
    ''' </summary>
    Private _pathNeedsReseed As Boolean = False
    ''' <summary>
    ''' Holds the Cc value from the previous solve, so a reset fires on a false-to-true change and
    ''' not on every solve while the input stays true.
    ''' </summary>
    Private _clearCacheInputPrev As Boolean = False ' "Cc" rising-edge latch
    ''' <summary>
    ''' Hinge angle in radians about the rest-plane Z, or about the path tangent when a path is
    ''' present; ClampRotate keeps it inside the active limits.
    ''' </summary>
    Friend DofRotateZ As Double = 0.0
    ''' <summary>
    ''' With a path this is an absolute arc length from the curve start, kept inside [0, length] by
    ''' ClampSlide; without a path it is a signed offset along plane Z. SlideDisplayValue converts
    ''' it for the user.
    ''' </summary>
    Friend DofSlide As Double = 0.0
    ' Ball orientation is stored as a quaternion so it stays drift-free under
    ' repeated small drag deltas; BallTiltX / Y / Z are only derived views
    ' of it for the per-axis limit UI.
    Friend BallQ As Quaternion = Quaternion.Identity
    ''' <summary>Derived per-axis view cache (about the node plane X).</summary>
    Friend BallTiltX As Double = 0.0
    ''' <summary>Derived per-axis view cache (about the node plane Y).</summary>
    Friend BallTiltY As Double = 0.0
    ''' <summary>Derived per-axis view cache (about the node plane Z).</summary>
    Friend BallTiltZ As Double = 0.0
    ''' <summary>
    ''' True when BallTiltX / Y / Z agree with BallQ. ResetBall, Read and SyncBallTiltsFromQuat
    ''' clear it; GetBallTiltAngles refills it on demand.
    ''' </summary>
    Private _hasBallTiltCache As Boolean = False
    ''' <summary>Handle currently under the cursor.</summary>
    Friend HoverHandle As ConstraintHandles.HandleKind = ConstraintHandles.HandleKind.None

    ''' <summary>
    ''' Instance GUIDs of the Grasshopper number sliders linked to this Node's DOFs.
    ''' Index order for Rotate / Sliding Nodes: rotation (degrees), then slide (length).
    ''' Index order for Ball Nodes: 0 = Rx, 1 = Ry, 2 = Rz, 3 = slide (if sliding is also on).
    ''' An index past the live channel count simply drives no slider.
    ''' </summary>
    Friend DofSliderLinks As New List(Of Guid)

    ''' <summary>Instance GUIDs of the sliders whose value / solution events are subscribed.</summary>
    Private ReadOnly _subscribedDofSliderIds As New HashSet(Of Guid)

    ''' <summary>Last value pushed to or pulled from each linked slider, keyed by instance GUID.</summary>
    Private ReadOnly _lastPulledDofSliderValue As New Dictionary(Of Guid, Double)

    ''' <summary>Re-entrancy guard for the two-way slider sync.</summary>
    Private _applyingDofSliderSync As Boolean = False
    ''' <summary>
    ''' Four matches the largest channel count (ball X, Y, Z plus slide); ToggleDofSliderSync
    ''' refuses a fifth link.
    ''' </summary>
    Private Const MaxDofSliderLinks As Integer = 4

    ''' <summary>True while a coalesced slider push is scheduled for the next idle.</summary>
    Private _pendingDofSliderPush As Boolean = False

    ''' <summary>True while a slider drag is pulling values into this Node.</summary>
    Private _dofSliderLive As Boolean = False

    ''' <summary>True while the idle settle that ends a slider edit is scheduled.</summary>
    Private _dofSliderSettleArmed As Boolean = False

    ''' <summary>True once rotation limits are active (from the Lim input, the handles or the menu).</summary>
    Friend HasUserLimits As Boolean = False
    ''' <summary>
    ''' Rotation limits in radians. The default 0 to π/2 (0–90°) is the range that
    ''' ActivateMenuLimits switches on when no Lim value or handle edit has replaced it.
    ''' </summary>
    Friend LimitMin As Double = 0.0
    Friend LimitMax As Double = Math.PI / 2.0

    ''' <summary>True while the Limits menu item is on.</summary>
    Friend LimitsEnabled As Boolean = False

    ''' <summary>
    ''' Per-axis ball limits in radians, about the node plane X / Y / Z.
    ''' </summary>
    Friend HasUserBallLimitX As Boolean = False
    ''' <summary>
    ''' Each ball axis has its own active flag, so limits can apply to any subset of X / Y / Z.
    ''' </summary>
    Friend HasUserBallLimitY As Boolean = False
    Friend HasUserBallLimitZ As Boolean = False
    ''' <summary>
    ''' Defaults of 0 to π/2 per axis; ClearBallLimits restores these values whenever ball mode is
    ''' off during a solve.
    ''' </summary>
    Friend LimitBallXMin As Double = 0.0
    Friend LimitBallXMax As Double = Math.PI / 2.0
    Friend LimitBallYMin As Double = 0.0
    Friend LimitBallYMax As Double = Math.PI / 2.0
    Friend LimitBallZMin As Double = 0.0
    Friend LimitBallZMax As Double = Math.PI / 2.0

    ''' <summary>
    ''' Replaced only by a valid plane (IngestPlane). A slide-only node without a Plane input gets
    ''' the path frame at its rest anchor instead.
    ''' </summary>
    Friend RestPlane As Plane = Plane.WorldXY
    ''' <summary>
    ''' An owned duplicate of the Path input. IngestSlideCurve disposes the previous curve before
    ''' storing a new one, and other code must not keep references to it.
    ''' </summary>
    Friend RestSlideCurve As Curve = Nothing

    ''' <summary>
    ''' Path frame at the rest anchor of the slide path.
    ''' </summary>
    Friend PathFrame0 As Plane = Plane.Unset
    ''' <summary>
    ''' Mirrors PathFrame0.IsValid; EnsurePathFrame0 recomputes the frame whenever this is False.
    ''' </summary>
    Friend HasPathFrame0 As Boolean = False
    ''' <summary>
    ''' Arc length of the rest anchor along the slide path.
    ''' </summary>
    Friend PathSlide0 As Double = 0.0
    ''' <summary>
    ''' True once PathSlide0 has been chosen for the current curve. It is saved to file, so a
    ''' reloaded node keeps its anchor instead of re-seeding from the plane.
    ''' </summary>
    Friend HasPathRestSeeded As Boolean = False
    ' The node's frame this solve.
    ' Z = hinge/slide axis, X = reference direction, origin = ball pivot.
    Friend CurrentZeroPlane As Plane = Plane.Unset
    ''' <summary>
    ''' The zero plane with the DOFs applied. UpdatePoseFrom rewrites all of these Current fields on
    ''' every pose; ChildXform reads the posed plane.
    ''' </summary>
    Friend CurrentPosedPlane As Plane = Plane.Unset
    ''' <summary>
    ''' The parent transform from the last UpdatePoseFrom call, kept for code outside this class.
    ''' </summary>
    Friend CurrentParentXform As Transform = Transform.Identity
    ''' <summary>
    ''' Axis origin and direction for the current pose: a point and tangent on the path, plane Z for
    ''' a straight slide, or the posed Z for rotation and ball. The glyph code uses them to place
    ''' the slide drawing.
    ''' </summary>
    Friend CurrentAxisOrigin As Point3d = Point3d.Origin
    Friend CurrentAxisDirection As Vector3d = Vector3d.ZAxis
    ''' <summary>
    ''' Set by the graph model, not here. They feed the warnings at the end of SolveInstance, and
    ''' GraphClosure also hides the handles and the limit UI.
    ''' </summary>
    Friend GraphOverConnected As Boolean = False
    Friend GraphUnused As Boolean = False
    Friend GraphClosure As Boolean = False

    ''' <summary>
    ''' A value of −1 means "not measured yet". IngestSlideCurve resets it whenever the curve
    ''' changes, so SlideCurveLength measures each curve only once.
    ''' </summary>
    Private _slideLenCache As Double = -1.0


    ''' <summary>
    ''' Only the Plane is fixed, at index 0; every other input is inserted by the ZUI at index 1 or
    ''' higher. That is why CanonicalInputInsertIndex starts counting at 1 and IsRemovableZuiInput
    ''' rejects index 0.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        ' Optional: with Sliding on and only a Path Curve (ZUI + → C) to place me, a Plane is not required.
        pManager.AddPlaneParameter("Plane", NickPlane, "Rest-pose joint plane (Z = hinge/slide axis, origin = ball pivot). Optional when only Sliding is enabled and a Path curve is supplied via ZUI (+).", GH_ParamAccess.item)
        ' Optional so a slide-only node can solve from a path alone. SolveInstance checks the real
        ' requirement through RequiresPlane and warns when it is not met.
        pManager.Param(0).Optional = True
    End Sub

    ''' <summary>
    ''' Angle and Slide appear only through the ZUI, so CanonicalOutputInsertIndex starts at 0.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        ' No fixed outputs: Angle / Slide outputs are added through the ZUI.
    End Sub

    ''' <summary>
    ''' Order matters: the clear-cache pulse runs before inputs are read, so the reset DOFs are
    ''' re-seeded and clamped in this same solve; then rest geometry, limits, ticks and handle scale
    ''' are read, the node is posed, warnings are raised and the outputs are written.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        ' Refresh the viewport-interaction state first so a grip responds
        ' to the mouse in this very solve.
        SyncViewportInteraction()
        ' Runs before the LiveDrag branch, so a Cc pulse also takes effect while a drag is in
        ' progress.
        ApplyClearCachePulse(DA)

        ' While a drag is live, the handle or slider code owns the DOFs. Reading inputs here would
        ' overwrite the dragged values with the graph state, so only the ball clamp is reapplied.
        If LiveDrag Then
            ' A grip event already updated the DOFs; only re-clamp here.
            ClampBall()
        Else
            Dim pl As Plane = Plane.Unset
            Dim plIx As Integer = FindInputIndexByNick(NickPlane)
            ' True only when a Plane input exists, supplies data, and the data is a valid plane.
            ' An invalid plane is treated exactly like no plane.
            Dim gotPl As Boolean = plIx >= 0 AndAlso DA.GetData(plIx, pl) AndAlso pl.IsValid
            Dim cIx As Integer = FindInputIndexByNick(NickPath)
            ' The Path input only drives sliding while Sliding is on.
            If AllowSlide Then
                ' When Sliding is on but the Path input has been removed, the stored curve is left
                ' unchanged; DestroyParameter is what clears it when the input is removed.
                If cIx >= 0 Then
                    Dim crv As Curve = Nothing
                    ' The GetData result is ignored on purpose: with no data crv stays Nothing,
                    ' and IngestSlideCurve(Nothing) then drops the stored path.
                    DA.GetData(cIx, crv)
                    IngestSlideCurve(crv)     'Path is optional; clears the path when absent
                End If
            Else
                IngestSlideCurve(Nothing)     'Sliding is off - drop any leftover path curve.
            End If

            ' The plane is stored before the path anchor is seeded. EnsurePathFrame0 falls back to
            ' RestPlane.Origin when no explicit anchor is given, so a stale plane would otherwise
            ' anchor the path.
            If gotPl Then
                IngestPlane(pl)
            Else
                ' Only a slide-only node can skip the plane. Returning here skips posing and
                ' leaves the outputs unset, while RestPlane keeps the value from earlier solves.
                If RequiresPlane() Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Plane is required when Rotation or Ball is enabled.")
                    Return
                ElseIf RestSlideCurve Is Nothing Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Slide-only Node needs a Path curve (ZUI + → C) or a Plane.")
                    Return
                End If
            End If

            ' With a plane, the anchor is the plane origin. Without one, EnsurePathFrame0 falls
            ' back to RestPlane.Origin (the WorldXY origin until a plane has been ingested), and
            ' RestPlane then becomes the path frame at the anchor. For example, with a path seeded
            ' at arc length 3, RestPlane becomes CurveFrameAtLength(3).
            If AllowSlide AndAlso RestSlideCurve IsNot Nothing Then
                Dim seed As Point3d = If(gotPl, pl.Origin, Point3d.Unset)
                EnsurePathFrame0(seed)
                If Not gotPl Then IngestPlane(CurveFrameAtLength(PathSlide0))
            End If

            ' Limits (optional). An unwired Lim input keeps the live
            ' LimitMin / LimitMax; an empty wired input clears them.
            Dim lIx As Integer = FindInputIndexByNick(NickLimits)
            ' Rotation limits apply only in plane-Z rotation mode. In ball mode or slide-only mode
            ' they are wiped back to the default 0–90° range.
            If AllowRotate AndAlso Not AllowBall Then
                ' SourceCount separates wired from unwired: an unwired Lim leaves menu- or
                ' handle-edited limits alone, while a wired Lim overrides them on every solve.
                If lIx >= 0 AndAlso Params.Input(lIx).SourceCount > 0 Then
                    Dim lim As Interval = Interval.Unset
                    ' A wired input that yields no interval turns the limits off; an invalid
                    ' interval does the same inside IngestLimits.
                    If DA.GetData(lIx, lim) Then
                        IngestLimits(lim)
                    Else
                        ClearRotateLimits()
                    End If
                End If
                ' Re-clamp the rotation to the (possibly new) limit interval.
                DofRotateZ = ClampRotate(DofRotateZ)
            Else
                ' Leaving rotate-only mode resets HasUserLimits and restores the 0 to π/2
                ' defaults, so edited rotation limits do not survive a switch to ball mode and
                ' back.
                ClearRotateLimits()
            End If

            ' Per-axis ball-limit inputs (Lx / Ly / Lz), each read independently:
            ' a wired input drives that axis from the graph; an unwired input
            ' leaves that axis's live limits as they are.
            If AllowBall Then
                ' The three axes are handled the same way but independently: a wired axis with no
                ' data turns off only that axis's limit flag and keeps its stored range.
                Dim lxIx As Integer = FindInputIndexByNick(NickLimitsX)
                If lxIx >= 0 AndAlso Params.Input(lxIx).SourceCount > 0 Then
                    Dim lim As Interval = Interval.Unset
                    If DA.GetData(lxIx, lim) Then
                        IngestBallLimitX(lim)
                    Else
                        HasUserBallLimitX = False
                    End If
                End If
                Dim lyIx As Integer = FindInputIndexByNick(NickLimitsY)
                If lyIx >= 0 AndAlso Params.Input(lyIx).SourceCount > 0 Then
                    Dim lim As Interval = Interval.Unset
                    If DA.GetData(lyIx, lim) Then
                        IngestBallLimitY(lim)
                    Else
                        HasUserBallLimitY = False
                    End If
                End If
                Dim lzIx As Integer = FindInputIndexByNick(NickLimitsZ)
                If lzIx >= 0 AndAlso Params.Input(lzIx).SourceCount > 0 Then
                    Dim lim As Interval = Interval.Unset
                    If DA.GetData(lzIx, lim) Then
                        IngestBallLimitZ(lim)
                    Else
                        HasUserBallLimitZ = False
                    End If
                End If
                ' Clamping once after all three axes are read means the orientation honours the
                ' newest set of limits together.
                ClampBall()
            Else
                ' Outside ball mode, all per-axis limit flags and ranges go back to their
                ' defaults.
                ClearBallLimits()
            End If

            ' Tick step (Tv) only applies when the user has supplied a positive value.
            TickSnapStep = 0.0
            ' TickSnapStep was reset just above, so unwiring Tv, or feeding it 0, a negative
            ' number, NaN or infinity, turns detents off (IsTicksSnapOn requires a positive step).
            Dim tvIx As Integer = FindInputIndexByNick(NickTickValues)
            If tvIx >= 0 AndAlso Params.Input(tvIx).SourceCount > 0 Then
                Dim tv As Double = 0.0
                ' For example, Tv = 5 gives detents at …, −5, 0, 5, 10, … in degrees for rotation
                ' and ball, or in model units for sliding.
                If DA.GetData(tvIx, tv) AndAlso Not Double.IsNaN(tv) AndAlso Not Double.IsInfinity(tv) AndAlso tv > 0.0 Then
                    TickSnapStep = tv
                End If
            End If

            ' ── Handle scale (Hs). Defaults to 1 when the input is unwired or invalid ──
            HandleScale = 1.0
            ' Hs follows the same pattern: only a wired, finite, positive value replaces the
            ' default of 1 that is set just above.
            Dim hsIx As Integer = FindInputIndexByNick(NickHandleScale)
            If hsIx >= 0 AndAlso Params.Input(hsIx).SourceCount > 0 Then
                Dim hs As Double = 1.0
                If DA.GetData(hsIx, hs) AndAlso Not Double.IsNaN(hs) AndAlso Not Double.IsInfinity(hs) AndAlso hs > 0.0 Then
                    HandleScale = hs
                End If
            End If
        End If

        ' Pose the node in the live graph frame whatever the mode.
        EnsureGraphPose()

        ' The count is of distinct adjacent Links, so two edges to the same Link count once and
        ' edges to non-Link parts are not counted.
        If LinkEdgeCount() = 0 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Node is not connected to any Link — drag a grip onto a Link to join the graph.")
        If GraphOverConnected Then AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Node has more than two Links — extras are ignored.")
        If GraphUnused Then AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Node connects a body to itself (welded loop) — it is ignored.")
        If GraphClosure Then AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Closes a kinematic loop — kept closed by the drag solver (DOFs are fitted automatically).")
        If AllowSlide AndAlso FindInputIndexByNick(NickPath) < 0 AndAlso RestSlideCurve Is Nothing Then AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Sliding is on — add a Path curve via the component ZUI (+) if you want a curve path.")

        ' Angle output: the hinge angle in degrees while plane-Z rotation is on, otherwise 0.
        Dim aOutIx As Integer = FindOutputIndexByNick(NickAngleOut)
        ' The output is written only when an Angle output exists. In ball mode it reports 0,
        ' because the ball angles are not exposed here.
        If aOutIx >= 0 Then
            Dim aDeg As Double = 0.0
            If AllowRotate AndAlso Not AllowBall Then
                ' DofRotateZ in radians is converted to degrees and passed through WrapDeg0To360
                ' before output.
                aDeg = ConstraintHandles.WrapDeg0To360(Rhino.RhinoMath.ToDegrees(DofRotateZ))
            End If
            DA.SetData(aOutIx, aDeg)
        End If

        ' Slide output: the slide offset from rest while Sliding is on, otherwise 0.
        Dim sOutIx As Integer = FindOutputIndexByNick(NickSlideOut)
        ' The value reported is the user-facing one: the offset from the rest anchor on a path, or
        ' the offset along plane Z.
        If sOutIx >= 0 Then DA.SetData(sOutIx, If(AllowSlide, SlideDisplayValue(), 0.0))

        ' Re-assert the interaction state after the work above.
        SyncViewportInteraction()

        ' Called on every solve so that sliders created, deleted or relinked since the last solve
        ' are subscribed or released.
        EnsureDofSliderSubscriptions()
    End Sub

    ''' <summary>
    ''' A rising-edge detector on the Cc input. For the sequence false, true, true, false, true, the
    ''' reset runs twice. An unwired input resets the latch, so wiring in a true value later fires
    ''' at once. A failed read leaves the latch unchanged.
    ''' </summary>
    Private Sub ApplyClearCachePulse(ByVal DA As IGH_DataAccess)
        Dim ccIx As Integer = FindInputIndexByNick(NickClearCache)
        If ccIx >= 0 AndAlso Params.Input(ccIx).SourceCount > 0 Then
            Dim ccVal As Boolean = False
            If DA.GetData(ccIx, ccVal) Then
                If ccVal AndAlso Not _clearCacheInputPrev Then
                    ' The graph-wide DOF reset is followed by a topology bump and an expire of
                    ' every other member without recomputing. This node is already mid-solve, so
                    ' it is not expired itself.
                    ClearGraphDofCache()
                    GraphPartComp.BumpGraphTopology()
                    For Each p As GraphPartComp In CollectGraphMembers()
                        If Not Object.ReferenceEquals(p, Me) Then p.ExpireSolution(False)
                    Next
                End If
                ' Every successful read updates the latch, so only a true that follows a false can
                ' fire the reset.
                _clearCacheInputPrev = ccVal
            End If
        Else
            _clearCacheInputPrev = False
        End If
    End Sub

    ''' <summary>
    ''' Whether handles on a node may be shown / interactive right now.
    ''' </summary>
    Friend Overrides Function IsViewportInteractionAllowed() As Boolean
        ' When the Active input is wired, its value decides and overrides the base rule, which
        ' includes Lock unselected. An unwired Active input falls back to the base class.
        Dim aIx As Integer = FindInputIndexByNick(NickActive)
        If aIx >= 0 Then
            Dim p = Params.Input(aIx)
            If p IsNot Nothing AndAlso p.SourceCount > 0 Then
                ' The value comes from the parameter's volatile data rather than DA, because this
                ' method is also called while drawing and handling the mouse, outside any solve.
                Return ReadBoolInputVolatile(aIx, True)
            End If
        End If
        Return MyBase.IsViewportInteractionAllowed()
    End Function

    ''' <summary>
    ''' Returns the first boolean in the parameter's volatile data. The default is used for a bad
    ''' index, an unwired or empty input, or a first item that is not a GH_Boolean.
    ''' </summary>
    Private Function ReadBoolInputVolatile(ByVal ix As Integer, ByVal defaultIfUnwired As Boolean) As Boolean
        If ix < 0 OrElse Params Is Nothing OrElse ix >= Params.Input.Count Then Return defaultIfUnwired
        Dim par = Params.Input(ix)
        If par Is Nothing OrElse par.SourceCount = 0 Then Return defaultIfUnwired
        If par.VolatileDataCount = 0 Then Return defaultIfUnwired
        Dim firstGoo = TryCast(par.VolatileData.AllData(True).FirstOrDefault(), GH_Boolean)
        If firstGoo IsNot Nothing Then Return firstGoo.Value
        Return defaultIfUnwired
    End Function

    ''' <summary>
    ''' A linear, case-insensitive scan; −1 means absent or that Params does not exist yet. Every
    ''' input lookup in this class goes through here.
    ''' </summary>
    Private Function FindInputIndexByNick(ByVal nick As String) As Integer
        If Params Is Nothing Then Return -1
        For i As Integer = 0 To Params.Input.Count - 1
            If String.Equals(Params.Input(i).NickName, nick, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Private Function FindOutputIndexByNick(ByVal nick As String) As Integer
        If Params Is Nothing Then Return -1
        For i As Integer = 0 To Params.Output.Count - 1
            If String.Equals(Params.Output(i).NickName, nick, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' None is a sentinel for "nothing to insert"; the other members each map to one ZUI input
    ''' through NickForInput.
    ''' </summary>
    Private Enum ZuiInputKind
        None
        Path
        Limits
        LimitsX
        LimitsY
        LimitsZ
        ShowHandles
        HandleScale
        Ticks
        TickValues
        Active
        ClearCache
    End Enum

    Private Enum ZuiOutputKind
        None
        Angle
        Slide
    End Enum

    ''' <summary>
    ''' The canonical top-to-bottom order of ZUI inputs below the fixed Plane. Insert positions are
    ''' derived from it, so reordering this array changes where new inputs appear.
    ''' </summary>
    Private Shared ReadOnly ZuiInputOrder() As ZuiInputKind = {
        ZuiInputKind.Path, ZuiInputKind.Limits, ZuiInputKind.LimitsX, ZuiInputKind.LimitsY,
        ZuiInputKind.LimitsZ, ZuiInputKind.ShowHandles, ZuiInputKind.HandleScale,
        ZuiInputKind.Ticks, ZuiInputKind.TickValues, ZuiInputKind.Active, ZuiInputKind.ClearCache}

    Private Shared ReadOnly ZuiOutputOrder() As ZuiOutputKind = {
        ZuiOutputKind.Angle, ZuiOutputKind.Slide}

    ''' <summary>
    ''' Maps each kind to its nickname constant; HasZuiInput and IsRemovableZuiInput depend on this
    ''' mapping staying one-to-one.
    ''' </summary>
    Private Shared Function NickForInput(ByVal kind As ZuiInputKind) As String
        Select Case kind
            Case ZuiInputKind.Path : Return NickPath
            Case ZuiInputKind.Limits : Return NickLimits
            Case ZuiInputKind.LimitsX : Return NickLimitsX
            Case ZuiInputKind.LimitsY : Return NickLimitsY
            Case ZuiInputKind.LimitsZ : Return NickLimitsZ
            Case ZuiInputKind.ShowHandles : Return NickHandles
            Case ZuiInputKind.HandleScale : Return NickHandleScale
            Case ZuiInputKind.Ticks : Return NickTicks
            Case ZuiInputKind.TickValues : Return NickTickValues
            Case ZuiInputKind.Active : Return NickActive
            Case ZuiInputKind.ClearCache : Return NickClearCache
            Case Else : Return String.Empty
        End Select
    End Function

    Private Shared Function NickForOutput(ByVal kind As ZuiOutputKind) As String
        Select Case kind
            Case ZuiOutputKind.Angle : Return NickAngleOut
            Case ZuiOutputKind.Slide : Return NickSlideOut
            Case Else : Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Presence is decided by nickname, so a parameter the user has renamed no longer counts as
    ''' that kind.
    ''' </summary>
    Private Function HasZuiInput(ByVal kind As ZuiInputKind) As Boolean
        If kind = ZuiInputKind.None Then Return False
        Return FindInputIndexByNick(NickForInput(kind)) >= 0
    End Function

    Private Function HasZuiOutput(ByVal kind As ZuiOutputKind) As Boolean
        If kind = ZuiOutputKind.None Then Return False
        Return FindOutputIndexByNick(NickForOutput(kind)) >= 0
    End Function

    ''' <summary>
    ''' Which kinds the ZUI may offer depends on the motion mode. Tick step is offered only after
    ''' Ticks exists, because it has no effect without the Tk toggle.
    ''' </summary>
    Private Function IsInputKindAvailable(ByVal kind As ZuiInputKind) As Boolean
        Select Case kind
            Case ZuiInputKind.Path : Return AllowSlide
            Case ZuiInputKind.Limits : Return AllowRotate AndAlso Not AllowBall
            Case ZuiInputKind.LimitsX, ZuiInputKind.LimitsY, ZuiInputKind.LimitsZ : Return AllowBall
            Case ZuiInputKind.ShowHandles, ZuiInputKind.Active, ZuiInputKind.ClearCache : Return True
            Case ZuiInputKind.HandleScale : Return True
            Case ZuiInputKind.Ticks : Return AllowRotate OrElse AllowSlide OrElse AllowBall
            ' Tv is also added automatically by VariableParameterMaintenance whenever Tk is
            ' present.
            Case ZuiInputKind.TickValues : Return HasZuiInput(ZuiInputKind.Ticks) AndAlso (AllowRotate OrElse AllowSlide OrElse AllowBall)
            Case Else : Return False
        End Select
    End Function

    Private Function IsOutputKindAvailable(ByVal kind As ZuiOutputKind) As Boolean
        Select Case kind
            Case ZuiOutputKind.Angle : Return AllowRotate OrElse AllowBall
            Case ZuiOutputKind.Slide : Return AllowSlide
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' The ZUI offers one kind at a time: the first available kind that is not yet present, in
    ''' canonical order.
    ''' </summary>
    Private Function NextZuiInputToInsert() As ZuiInputKind
        For Each kind In ZuiInputOrder
            If IsInputKindAvailable(kind) AndAlso Not HasZuiInput(kind) Then Return kind
        Next
        Return ZuiInputKind.None
    End Function

    Private Function NextZuiOutputToInsert() As ZuiOutputKind
        For Each kind In ZuiOutputOrder
            If IsOutputKindAvailable(kind) AndAlso Not HasZuiOutput(kind) Then Return kind
        Next
        Return ZuiOutputKind.None
    End Function

    ''' <summary>
    ''' Insertion is allowed at exactly one index, the canonical slot of the next kind, so the "+"
    ''' appears in one place. For example, with Sliding on and no ZUI inputs, Path goes to index 1
    ''' and every other index is refused.
    ''' </summary>
    Private Function KindToInsertInputAt(ByVal index As Integer) As ZuiInputKind
        Dim kind As ZuiInputKind = NextZuiInputToInsert()
        If kind = ZuiInputKind.None Then Return ZuiInputKind.None
        Return If(index = CanonicalInputInsertIndex(kind), kind, ZuiInputKind.None)
    End Function

    Private Function KindToInsertOutputAt(ByVal index As Integer) As ZuiOutputKind
        Dim kind As ZuiOutputKind = NextZuiOutputToInsert()
        If kind = ZuiOutputKind.None Then Return ZuiOutputKind.None
        Return If(index = CanonicalOutputInsertIndex(kind), kind, ZuiOutputKind.None)
    End Function

    ''' <summary>
    ''' Counts the present kinds that come before the requested kind, starting at 1 for the Plane.
    ''' For example, with Path, H and Hs present, Ticks gets 1 → 2 (Path) → 3 (H) → 4 (Hs), so index
    ''' 4.
    ''' </summary>
    Private Function CanonicalInputInsertIndex(ByVal kind As ZuiInputKind) As Integer
        Dim ix As Integer = 1
        For Each candidate In ZuiInputOrder
            If candidate = kind Then Return ix
            If HasZuiInput(candidate) Then ix += 1
        Next
        ' Reached only for a kind that is not in the order, such as None; it appends at the end
        ' while never going above the Plane.
        Return Math.Max(1, Params.Input.Count)
    End Function

    ''' <summary>
    ''' Same counting as for inputs, but from 0, since there are no fixed outputs.
    ''' </summary>
    Private Function CanonicalOutputInsertIndex(ByVal kind As ZuiOutputKind) As Integer
        Dim ix As Integer = 0
        For Each candidate In ZuiOutputOrder
            If candidate = kind Then Return ix
            If HasZuiOutput(candidate) Then ix += 1
        Next
        Return Math.Max(0, Params.Output.Count)
    End Function

    ''' <summary>
    ''' Index 0 (the Plane) and any input whose nickname matches no ZUI kind can never be removed
    ''' through the ZUI.
    ''' </summary>
    Private Function IsRemovableZuiInput(ByVal index As Integer) As Boolean
        If index <= 0 OrElse index >= Params.Input.Count Then Return False
        Dim nick As String = Params.Input(index).NickName
        For Each kind In ZuiInputOrder
            If String.Equals(NickForInput(kind), nick, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Function IsRemovableZuiOutput(ByVal index As Integer) As Boolean
        If index < 0 OrElse index >= Params.Output.Count Then Return False
        Dim nick As String = Params.Output(index).NickName
        For Each kind In ZuiOutputOrder
            If String.Equals(NickForOutput(kind), nick, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Every created input is optional with item access; the descriptions state the units that
    ''' SolveInstance expects (degrees for limits, model length for slide ticks).
    ''' </summary>
    Private Function CreateZuiInputParam(ByVal kind As ZuiInputKind) As IGH_Param
        Select Case kind
            Case ZuiInputKind.Path
                Dim p As New Param_Curve()
                p.Name = "Path" : p.NickName = NickPath : p.Optional = True : p.Access = GH_ParamAccess.item
                p.Description = "Slide path curve (rest pose). Shown when Sliding is enabled."
                Return p
            Case ZuiInputKind.Limits
                Dim p As New Param_Interval()
                p.Name = "Limits" : p.NickName = NickLimits : p.Optional = True : p.Access = GH_ParamAccess.item
                p.Description = "Rotation limits in degrees (min to max). Unwired: handle circles persist."
                Return p
            Case ZuiInputKind.LimitsX
                Dim p As New Param_Interval()
                p.Name = "Limits X" : p.NickName = NickLimitsX : p.Optional = True : p.Access = GH_ParamAccess.item
                p.Description = "Ball tilt limits about plane X, degrees."
                Return p
            Case ZuiInputKind.LimitsY
                Dim p As New Param_Interval()
                p.Name = "Limits Y" : p.NickName = NickLimitsY : p.Optional = True : p.Access = GH_ParamAccess.item
                p.Description = "Ball tilt limits about plane Y, degrees."
                Return p
            Case ZuiInputKind.LimitsZ
                Dim p As New Param_Interval()
                p.Name = "Limits Z" : p.NickName = NickLimitsZ : p.Optional = True : p.Access = GH_ParamAccess.item
                p.Description = "Ball twist limits about plane Z, degrees."
                Return p
            Case ZuiInputKind.ShowHandles
                Dim p As New Param_Boolean()
                p.Name = "Handles" : p.NickName = NickHandles : p.Optional = True : p.Access = GH_ParamAccess.item
                p.Description = "Show viewport DOF handles (unwired = off)."
                Return p
            Case ZuiInputKind.HandleScale
                Dim p As New Param_Number()
                p.Name = "Handle scale" : p.NickName = NickHandleScale : p.Optional = True : p.Access = GH_ParamAccess.item
                p.Description = "Scale factor for viewport DOF handle size (1 = default from adjacent Links). Unwired = 1."
                Return p
            Case ZuiInputKind.Ticks
                Dim p As New Param_Boolean()
                p.Name = "Ticks" : p.NickName = NickTicks : p.Optional = True : p.Access = GH_ParamAccess.item
                p.Description = "While dragging, soft detents near tick steps (continuous slide with pull-in bumps). Add Tick step (Tv) for the increment (e.g. 5 → …,-5,0,5,10…)."
                Return p
            Case ZuiInputKind.TickValues
                Dim p As New Param_Number()
                p.Name = "Tick step" : p.NickName = NickTickValues : p.Optional = True : p.Access = GH_ParamAccess.item
                p.Description = "Detent increment while Ticks is on: degrees for Rotation/Ball, model length for Sliding (same units as the Angle / Slide outputs). Drag pulls in near each step; typed values still snap hard to the nearest step."
                Return p
            Case ZuiInputKind.Active
                Dim p As New Param_Boolean()
                p.Name = "Active" : p.NickName = NickActive : p.Optional = True : p.Access = GH_ParamAccess.item
                p.Description = "Viewport interactivity (unwired = on; overrides Lock unselected)."
                Return p
            Case ZuiInputKind.ClearCache
                Dim p As New Param_Boolean()
                p.Name = "Clear cache" : p.NickName = NickClearCache : p.Optional = True : p.Access = GH_ParamAccess.item
                p.Description = "Pulse true to reset stored DOFs (angle / slide / ball) for every Node in this synced graph (rising edge only)."
                Return p
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The outputs are plain numbers; SolveInstance finds them again by nickname on every solve.
    ''' </summary>
    Private Function CreateZuiOutputParam(ByVal kind As ZuiOutputKind) As IGH_Param
        Select Case kind
            Case ZuiOutputKind.Angle
                Dim p As New Param_Number()
                p.Name = "Angle" : p.NickName = NickAngleOut : p.Access = GH_ParamAccess.item
                p.Description = "Current hinge rotation, degrees."
                Return p
            Case ZuiOutputKind.Slide
                Dim p As New Param_Number()
                p.Name = "Slide" : p.NickName = NickSlideOut : p.Access = GH_ParamAccess.item
                p.Description = "Current slide distance along the axis / path."
                Return p
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Input and output sides each allow insertion only at the single canonical slot; any other
    ''' side is refused.
    ''' </summary>
    Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
        If side = GH_ParameterSide.Input Then Return KindToInsertInputAt(index) <> ZuiInputKind.None
        If side = GH_ParameterSide.Output Then Return KindToInsertOutputAt(index) <> ZuiOutputKind.None
        Return False
    End Function

    ''' <summary>
    ''' Removal is allowed for any recognised ZUI parameter, not only the most recently added one.
    ''' </summary>
    Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
        If side = GH_ParameterSide.Input Then Return IsRemovableZuiInput(index)
        If side = GH_ParameterSide.Output Then Return IsRemovableZuiOutput(index)
        Return False
    End Function

    ''' <summary>
    ''' Must agree with CanInsertParameter: it builds the parameter for the kind whose canonical
    ''' slot is the requested index, or returns Nothing.
    ''' </summary>
    Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
        If side = GH_ParameterSide.Input Then
            Dim kind As ZuiInputKind = KindToInsertInputAt(index)
            Return If(kind = ZuiInputKind.None, Nothing, CreateZuiInputParam(kind))
        End If
        If side = GH_ParameterSide.Output Then
            Dim kind As ZuiOutputKind = KindToInsertOutputAt(index)
            Return If(kind = ZuiOutputKind.None, Nothing, CreateZuiOutputParam(kind))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Clears state that only the removed input was driving. Removing a Limits input keeps the
    ''' current limit values and flags. The method always reports success.
    ''' </summary>
    Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
        If side = GH_ParameterSide.Input AndAlso index >= 0 AndAlso index < Params.Input.Count Then
            Dim nick As String = Params.Input(index).NickName
            If String.Equals(nick, NickPath, StringComparison.OrdinalIgnoreCase) Then
                IngestSlideCurve(Nothing)
            ElseIf String.Equals(nick, NickTicks, StringComparison.OrdinalIgnoreCase) Then
                TickSnapStep = 0.0
            ElseIf String.Equals(nick, NickTickValues, StringComparison.OrdinalIgnoreCase) Then
                TickSnapStep = 0.0
            ElseIf String.Equals(nick, NickHandleScale, StringComparison.OrdinalIgnoreCase) Then
                HandleScale = 1.0
            ElseIf String.Equals(nick, NickClearCache, StringComparison.OrdinalIgnoreCase) Then
                _clearCacheInputPrev = False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Keeps dependent inputs paired: H brings in Hs, Tk brings in Tv, and removing Tk drops Tv
    ''' unless Tv still has a wire.
    ''' </summary>
    Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
        If HasZuiInput(ZuiInputKind.ShowHandles) AndAlso Not HasZuiInput(ZuiInputKind.HandleScale) Then
            Dim p As IGH_Param = CreateZuiInputParam(ZuiInputKind.HandleScale)
            If p IsNot Nothing Then Params.RegisterInputParam(p, CanonicalInputInsertIndex(ZuiInputKind.HandleScale))
        End If
        If HasZuiInput(ZuiInputKind.Ticks) AndAlso Not HasZuiInput(ZuiInputKind.TickValues) Then
            Dim p As IGH_Param = CreateZuiInputParam(ZuiInputKind.TickValues)
            If p IsNot Nothing Then Params.RegisterInputParam(p, CanonicalInputInsertIndex(ZuiInputKind.TickValues))
        End If
        If Not HasZuiInput(ZuiInputKind.Ticks) Then
            TryRemoveUnwiredInput(NickTickValues)
        End If
    End Sub

    ''' <summary>
    ''' Called after a motion toggle to match the ZUI to the mode. Inputs and outputs are removed
    ''' only when unwired, so existing connections are never cut; the Angle output is never removed
    ''' here.
    ''' </summary>
    Private Sub SyncMotionZuiParams()
        If Params Is Nothing Then Return
        If AllowSlide Then
            If Not HasZuiInput(ZuiInputKind.Path) Then
                Params.RegisterInputParam(CreateZuiInputParam(ZuiInputKind.Path), CanonicalInputInsertIndex(ZuiInputKind.Path))
            End If
        Else
            TryRemoveUnwiredInput(NickPath)
        End If
        ' The rotation Lim input belongs only to plane-Z rotation mode, so it goes whenever
        ' rotation is off or the ball mode is on.
        If Not AllowRotate OrElse AllowBall Then
            TryRemoveUnwiredInput(NickLimits)
        End If
        If Not AllowBall Then
            TryRemoveUnwiredInput(NickLimitsX)
            TryRemoveUnwiredInput(NickLimitsY)
            TryRemoveUnwiredInput(NickLimitsZ)
        End If
        If Not AllowSlide Then
            TryRemoveUnwiredOutput(NickSlideOut)
        End If
        ' Tells Grasshopper the parameter list changed and rebuilds the component's layout on the
        ' canvas.
        Params.OnParametersChanged()
        If Attributes IsNot Nothing Then Attributes.ExpireLayout()
    End Sub

    Private Sub TryRemoveUnwiredInput(ByVal nick As String)
        Dim ix As Integer = FindInputIndexByNick(nick)
        ' A wired input is kept even when its mode is off; SolveInstance then ignores or clears
        ' its data depending on the mode.
        If ix >= 0 AndAlso Params.Input(ix).SourceCount <= 0 Then
            Params.UnregisterInputParameter(Params.Input(ix), True)
        End If
    End Sub

    ''' <summary>
    ''' Outputs check Recipients instead of sources, since an output's wires lead away from it.
    ''' </summary>
    Private Sub TryRemoveUnwiredOutput(ByVal nick As String)
        Dim ix As Integer = FindOutputIndexByNick(nick)
        If ix >= 0 AndAlso Params.Output(ix).Recipients.Count <= 0 Then
            Params.UnregisterOutputParameter(Params.Output(ix), True)
        End If
    End Sub

    ''' <summary>
    ''' The enabled arguments tie menu items to the mode: Orient to curve only with Sliding, Limits
    ''' only with rotation or ball, and Clear slider sync / Clear connections only when there is
    ''' something to clear.
    ''' </summary>
    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As ToolStripDropDown)
        MyBase.AppendAdditionalComponentMenuItems(menu)

        GH_DocumentObject.Menu_AppendSeparator(menu)

        GH_DocumentObject.Menu_AppendItem(menu, "Allow Rotation (plane Z)", AddressOf Menu_ToggleRotate, True, AllowRotate).ToolTipText = "Rotate around the rest plane Z axis. Disabled while Ball is on. With Sliding + Path curve, rotation is about the curve tangent instead."
        GH_DocumentObject.Menu_AppendItem(menu, "Allow Sliding", AddressOf Menu_ToggleSlide, True, AllowSlide).ToolTipText = "Translate along plane Z, or along the optional Path curve."
        GH_DocumentObject.Menu_AppendItem(menu, "Allow Ball", AddressOf Menu_ToggleBall, True, AllowBall).ToolTipText = "Free rotation about the plane origin (spherical). Turns off plane-Z Rotation. Optional Lx / Ly tilt limits (degrees about plane X / Y)."

        GH_DocumentObject.Menu_AppendSeparator(menu)

        GH_DocumentObject.Menu_AppendItem(menu, "Orient to curve", AddressOf Menu_ToggleOrient, AllowSlide, OrientToCurve).ToolTipText = "Keep the rest orientation relative to the path frame while sliding along a curve."
        GH_DocumentObject.Menu_AppendItem(menu, "Draw handles", AddressOf Menu_ToggleDrawHandles, True, DrawHandles).ToolTipText = "Show interactive DOF handles in the viewport for every Node in this synced graph. Independent of the Handles (H) ZUI input (which is per-component)."
        GH_DocumentObject.Menu_AppendItem(menu, "Limits", AddressOf Menu_ToggleLimits, (AllowRotate OrElse AllowBall), LimitsEnabled).ToolTipText = "Show limit handles and clamp rotation / ball motion. Off by default — turning this on activates the default 0–90° ranges (or last edited / Lim ZUI values)."
        GH_DocumentObject.Menu_AppendItem(menu, "Reset handles", AddressOf Menu_ResetHandles, True).ToolTipText = "Reset this Node’s DOFs (angle / slide / ball) to rest. Does not clear graph connections."
        GH_DocumentObject.Menu_AppendItem(menu, "Lock unselected", AddressOf Menu_LockUnselected, True, LockUnselected).ToolTipText = "When on, viewport handles work only while this component is selected on the canvas. Overridden by the Active (Ac) input when wired."

        GH_DocumentObject.Menu_AppendSeparator(menu)

        GH_DocumentObject.Menu_AppendItem(menu, "Clear cache", AddressOf Menu_ClearCache, True).ToolTipText = "Reset stored DOFs (angle / slide / ball) for every Node in this synced graph."
        GH_DocumentObject.Menu_AppendItem(menu, "Clear slider sync", AddressOf Menu_ClearDofSliderSync, DofSliderLinks IsNot Nothing AndAlso DofSliderLinks.Count > 0).ToolTipText = "Detach Grasshopper number sliders linked from the top/bottom grips (X / Y / Z / S or A / S)."
        GH_DocumentObject.Menu_AppendItem(menu, "Clear connections", AddressOf Menu_ClearConnections, Edges.Count > 0).ToolTipText = "Remove all graph connections of this Node."
        GH_DocumentObject.Menu_AppendItem(menu, "Export graph…", AddressOf Menu_ExportGraph, True).ToolTipText = "Write this synced graph to a text file (structure, DOFs, which joints are shifted from rest)."
    End Sub

    ''' <summary>
    ''' All export logic lives in GraphExport; this node only supplies itself as the starting point.
    ''' </summary>
    Private Sub Menu_ExportGraph(ByVal sender As Object, ByVal e As EventArgs)
        GraphExport.ExportFrom(Me)
    End Sub

    ''' <summary>
    ''' The undo record is taken before any change so it captures the previous state. Rotation and
    ''' ball exclude each other. If rotation was the only motion, EnsureAtLeastOneMotion turns it
    ''' straight back on, so the toggle has no effect.
    ''' </summary>
    Private Sub Menu_ToggleRotate(ByVal sender As Object, ByVal e As EventArgs)
        RecordUndoEvent("Node Allow Rotation")
        AllowRotate = Not AllowRotate
        ' The ball state is reset so a later switch back to ball mode starts from identity, not
        ' from a stale orientation.
        If AllowRotate Then AllowBall = False : ResetBall()
        EnsureAtLeastOneMotion()
        SyncMotionZuiParams()
        ' Re-applies the Limits menu state to the new mode, so rotation limits become active after
        ' switching away from ball.
        If LimitsEnabled Then ActivateMenuLimits()
        ExpireGraphSolutions()
        RequestDofSliderPush()
    End Sub
    ''' <summary>
    ''' Turning sliding off also zeroes the slide. Turning it on leaves path reading to the next
    ''' solve and adds the Path input through SyncMotionZuiParams.
    ''' </summary>
    Private Sub Menu_ToggleSlide(ByVal sender As Object, ByVal e As EventArgs)
        RecordUndoEvent("Node Allow Sliding")
        AllowSlide = Not AllowSlide
        ' Turning sliding off resets the slide and drops the path curve.
        If Not AllowSlide Then
            DofSlide = 0.0
            ' A still-wired path is read again by the next solve once sliding is back on.
            IngestSlideCurve(Nothing)
        End If
        EnsureAtLeastOneMotion()
        SyncMotionZuiParams()
        ExpireGraphSolutions()
        RequestDofSliderPush()
    End Sub
    ''' <summary>
    ''' Enabling ball turns off rotation and zeroes its angle. Disabling it resets the ball; if
    ''' nothing else was enabled, EnsureAtLeastOneMotion then switches rotation on.
    ''' </summary>
    Private Sub Menu_ToggleBall(ByVal sender As Object, ByVal e As EventArgs)
        RecordUndoEvent("Node Allow Ball")
        AllowBall = Not AllowBall
        If AllowBall Then
            AllowRotate = False : DofRotateZ = 0.0
        Else
            ResetBall()
        End If
        EnsureAtLeastOneMotion()
        SyncMotionZuiParams()
        If LimitsEnabled Then ActivateMenuLimits()
        ExpireGraphSolutions()
        RequestDofSliderPush()
    End Sub
    ''' <summary>
    ''' Only changes how ApplyDofsToPlane orients a node on a path; no DOF values change.
    ''' </summary>
    Private Sub Menu_ToggleOrient(ByVal sender As Object, ByVal e As EventArgs)
        RecordUndoEvent("Node Orient To Curve")
        OrientToCurve = Not OrientToCurve
        ExpireGraphSolutions()
    End Sub

    ''' <summary>
    ''' The target value comes from this node and is applied to every Node in the synced graph, so a
    ''' mixed on/off state becomes uniform.
    ''' </summary>
    Private Sub Menu_ToggleDrawHandles(ByVal sender As Object, ByVal e As EventArgs)
        RecordUndoEvent("Node Draw Handles")
        Dim target As Boolean = Not DrawHandles
        For Each p As GraphPartComp In CollectGraphMembers()
            Dim n = TryCast(p, ConstraintNodeComp)
            If n IsNot Nothing Then n.DrawHandles = target
        Next
        ExpireGraphSolutions()
        ViewportPreview.TryRedrawLinkedOrActiveDoc(Me)
    End Sub

    ''' <summary>
    ''' Limits on activates stored ranges for the current mode; off deactivates only limits whose
    ''' inputs are unwired. The current DOFs are then clamped and the handle display and sliders
    ''' refreshed.
    ''' </summary>
    Private Sub Menu_ToggleLimits(ByVal sender As Object, ByVal e As EventArgs)
        RecordUndoEvent("Node Limits")
        LimitsEnabled = Not LimitsEnabled
        If LimitsEnabled Then
            ActivateMenuLimits()
        Else
            DeactivateMenuLimits()
        End If
        ' The rotation is clamped only in rotate-only mode, matching SolveInstance; ClampBall
        ' returns by itself outside ball mode.
        If AllowRotate AndAlso Not AllowBall Then DofRotateZ = ClampRotate(DofRotateZ)
        ClampBall()
        HandleDisplayConduit.Sync()
        ViewportPreview.TryRedrawLinkedOrActiveDoc(Me)
        ExpireGraphSolutions()
        RequestDofSliderPush()
    End Sub

    Private Sub Menu_ResetHandles(ByVal sender As Object, ByVal e As EventArgs)
        RecordUndoEvent("Node Reset Handles")
        ClearDofCache()
        ' With a path still present, re-seed the rest anchor on it.
        If AllowSlide AndAlso RestSlideCurve IsNot Nothing Then EnsurePathFrame0()
        ' ClearDofCache wiped the path seed, so the anchor is re-seeded at the RestPlane origin
        ' (or the curve start) before these clamps run.
        If AllowRotate AndAlso Not AllowBall Then DofRotateZ = ClampRotate(DofRotateZ)
        ClampBall()
        ExpireGraphSolutions()
        RequestDofSliderPush()
        ViewportPreview.TryRedrawLinkedOrActiveDoc(Me)
    End Sub

    ''' <summary>
    ''' Only the interaction state is refreshed; no solution is expired, since no geometry changes.
    ''' </summary>
    Private Sub Menu_LockUnselected(ByVal sender As Object, ByVal e As EventArgs)
        RecordUndoEvent("Node Lock Unselected")
        LockUnselected = Not LockUnselected
        SyncViewportInteraction()
    End Sub

    ''' <summary>
    ''' Unlike the Cc pulse, this does not bump the graph topology; it only clears the DOF cache and
    ''' expires the graph solutions.
    ''' </summary>
    Private Sub Menu_ClearCache(ByVal sender As Object, ByVal e As EventArgs)
        RecordUndoEvent("Clear Graph Cache")
        ClearGraphDofCache()
        ExpireGraphSolutions()
        RequestDofSliderPush()
    End Sub

    ''' <summary>
    ''' Drops all slider links and their event handlers, then repaints the canvas so the link
    ''' markers on the grips disappear. Canvas errors are ignored.
    ''' </summary>
    Private Sub Menu_ClearDofSliderSync(ByVal sender As Object, ByVal e As EventArgs)
        RecordUndoEvent("Clear Node Slider Sync")
        ClearAllDofSliderLinks()
        Try
            Dim cv = Instances.ActiveCanvas
            If cv IsNot Nothing Then cv.Invalidate()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Resets rotation, slide and ball orientation to their rest state.
    ''' </summary>
    Friend Sub ClearDofCache()
        ' Limits, motion mode, rest plane, path curve and graph connections are left as they are.
        ' Clearing HasPathRestSeeded makes the next EnsurePathFrame0 pick a fresh anchor.
        DofRotateZ = 0.0
        DofSlide = 0.0
        HasPathRestSeeded = False
        HasPathFrame0 = False
        PathFrame0 = Plane.Unset
        PathSlide0 = 0.0
        ResetBall()
    End Sub

    ''' <summary>
    ''' Delete every graph connection attached to this Node.
    ''' </summary>
    Private Sub Menu_ClearConnections(ByVal sender As Object, ByVal e As EventArgs)
        ' Removes every edge of this node, then expires the graph so the other members drop their
        ' link to it.
        RecordUndoEvent("Node Clear Connections")
        ClearAllEdges()
        ExpireGraphSolutions()
    End Sub

    ''' <summary>
    ''' The tilt cache is marked stale along with the reset, so no old per-axis angles are reported
    ''' for the identity orientation.
    ''' </summary>
    Private Sub ResetBall()
        BallQ = Quaternion.Identity
        BallTiltX = 0.0 : BallTiltY = 0.0 : BallTiltZ = 0.0 : _hasBallTiltCache = False
    End Sub

    ''' <summary>
    ''' Keeps the invariant that at least one motion is enabled; rotation is the fallback.
    ''' </summary>
    Private Sub EnsureAtLeastOneMotion()
        If Not AllowRotate AndAlso Not AllowSlide AndAlso Not AllowBall Then AllowRotate = True
    End Sub

    ''' <summary>
    ''' Only slide-only nodes may do without a Plane. For example, Rotation plus Sliding still
    ''' requires one.
    ''' </summary>
    Friend Function RequiresPlane() As Boolean
        Return AllowRotate OrElse AllowBall OrElse (Not AllowSlide)
    End Function

    ''' <summary>
    ''' Distinct Links among this node's edges, deduplicated by the other part's ID; parts that are
    ''' not ConstraintLinkComp are skipped.
    ''' </summary>
    Friend Function AdjacentLinks() As List(Of ConstraintLinkComp)
        Dim links As New List(Of ConstraintLinkComp)
        Dim seen As New HashSet(Of Guid)
        For Each e In Edges
            If Not seen.Add(e.OtherId) Then Continue For
            Dim l As ConstraintLinkComp = TryCast(FindPart(e.OtherId), ConstraintLinkComp)
            If l IsNot Nothing Then links.Add(l)
        Next
        Return links
    End Function

    ''' <summary>
    ''' Builds the full list each call, so use the count once rather than in a loop.
    ''' </summary>
    Friend Function LinkEdgeCount() As Integer
        Return AdjacentLinks().Count
    End Function

    ''' <summary>
    ''' During a live drag the handle code has already posed the graph, so recomputing here would
    ''' fight the drag.
    ''' </summary>
    Friend Sub EnsureGraphPose()
        If LiveDrag Then Return
        SyncGraphModel.RecomputeFor(Me, WantAutoRepairClosures())
        ConsumeClosureRepairSuppress()
    End Sub

    ''' <summary>
    ''' World plane of this node's zero-DOF pose (reference frame for ball tilts).
    ''' </summary>
    Friend Function ZeroDofWorldPlane() As Plane
        ' Falls back from the live zero plane, to the rest plane, to WorldXY, so ball tilts always
        ' have a reference frame.
        If CurrentZeroPlane.IsValid Then Return CurrentZeroPlane
        If RestPlane.IsValid Then Return RestPlane
        Return Plane.WorldXY
    End Function

    ''' <summary>
    ''' Poses the node in a given parent frame: the rest plane moved by xParent gives the zero
    ''' plane, ApplyDofsToPlane gives the posed plane, and the axis fields are then set by mode.
    ''' CurrentZeroPlane must be assigned before CurveWorldXf is used below, because that transform
    ''' reads it.
    ''' </summary>
    Friend Sub UpdatePoseFrom(ByVal xParent As Transform)
        CurrentParentXform = xParent
        Dim rest As Plane = If(RestPlane.IsValid, RestPlane, Plane.WorldXY)
        Dim posed0 As Plane = rest
        posed0.Transform(xParent)
        CurrentZeroPlane = posed0
        Dim posed As Plane = ApplyDofsToPlane(posed0)
        CurrentPosedPlane = posed
        ' With a path, the axis origin and direction are the curve point and tangent at the
        ' clamped slide, mapped from the curve's rest frame into the current zero frame.
        If AllowSlide AndAlso RestSlideCurve IsNot Nothing Then
            ' Keep the lazy path rest-frame seed current.
            EnsurePathFrame0()
            Dim len As Double = ClampSlide(DofSlide)
            ' CurveWorldXf maps the rest plane onto the zero plane just computed, so the curve
            ' follows the parent motion.
            Dim xf As Transform = CurveWorldXf()
            Dim pOnCurve As Point3d = PointOnSlideCurve(len)
            pOnCurve.Transform(xf)
            Dim tan As Vector3d = CurveTangentAtLength(len)
            tan.Transform(xf)
            CurrentAxisOrigin = pOnCurve
            CurrentAxisDirection = tan
            ' A degenerate tangent falls back to the unposed plane Z.
            If Not CurrentAxisDirection.Unitize() Then
                CurrentAxisDirection = posed0.ZAxis
            End If
        ElseIf AllowSlide Then
            ' A straight slide uses the slid origin but the unposed Z, so the slide direction does
            ' not turn with the node's own rotation or ball orientation.
            CurrentAxisOrigin = posed.Origin
            CurrentAxisDirection = posed0.ZAxis
            If Not CurrentAxisDirection.Unitize() Then
                CurrentAxisDirection = Vector3d.ZAxis
            End If
        Else
            ' In rotate or ball mode the axis is the posed Z, which includes the ball orientation.
            CurrentAxisOrigin = posed.Origin
            CurrentAxisDirection = posed.ZAxis
            If Not CurrentAxisDirection.Unitize() Then
                CurrentAxisDirection = Vector3d.ZAxis
            End If
        End If
    End Sub

    ''' <summary>
    ''' Transform from the rest plane to the node's current posed plane.
    ''' </summary>
    Friend Function ChildXform() As Transform
        ' Maps rest to posed, so a child body moved by it follows this joint. If the pose or the
        ' transform is invalid, identity is returned and the child stays at rest.
        Dim rest As Plane = If(RestPlane.IsValid, RestPlane, Plane.WorldXY)
        If Not CurrentPosedPlane.IsValid Then Return Transform.Identity
        Dim x As Transform = Transform.PlaneToPlane(rest, CurrentPosedPlane)
        If Not x.IsValid Then Return Transform.Identity
        Return x
    End Function

    ''' <summary>
    ''' Fits the DOFs so the posed plane reaches target fB under parent xA, for closing loops, and
    ''' returns a residual: origin distance plus residual angle times radiusScale (floored at 0.001)
    ''' to turn radians into length. A result of 0 also stands for "could not evaluate".
    ''' </summary>
    Friend Function FitDofsToClosure(ByVal xA As Transform, ByVal fB As Plane,
                                    ByVal radiusScale As Double) As Double

        ' Rotation DOFs are zeroed first so the zero pose below carries no old rotation. The slide
        ' is not reset here; it is overwritten further down whenever sliding is on.
        If AllowBall Then BallQ = Quaternion.Identity
        If AllowRotate Then DofRotateZ = 0.0
        UpdatePoseFrom(xA)

        If Not CurrentZeroPlane.IsValid OrElse Not fB.IsValid Then Return 0.0

        If AllowBall Then
            ' The planes are rebuilt at the world origin so the quaternion captures orientation
            ' only; the ball pivot itself cannot move.
            Dim aPlane As New Plane(Point3d.Origin, CurrentZeroPlane.XAxis, CurrentZeroPlane.YAxis)
            Dim bPlane As New Plane(Point3d.Origin, fB.XAxis, fB.YAxis)
            Dim q As Quaternion = Quaternion.Rotation(aPlane, bPlane)
            If q.IsValid Then q.Unitize() : BallQ = q
            SyncBallTiltsFromQuat() : ClampBall()
        End If

        ' A path slide is fitted by the closest point, a straight slide by projection. Limits on
        ' the slide come only from ClampSlide.
        If AllowSlide Then
            If RestSlideCurve IsNot Nothing Then
                EnsurePathFrame0()
                Dim xf As Transform = CurveWorldXf()
                ' TryGetInverse writes into xf itself, turning it into a world-to-rest-frame map
                ' so the closest point is found on the stored rest curve. If the transform is not
                ' invertible, DofSlide keeps its previous value.
                If xf.TryGetInverse(xf) Then
                    Dim pLocal As Point3d = fB.Origin : pLocal.Transform(xf)
                    DofSlide = ClampSlide(ClosestArcLengthToPoint(pLocal))
                End If
            Else
                ' This is a projection onto plane Z. For example, a zero origin at (0,0,0) with Z
                ' = (0,0,1) and a target at (1,2,5) gives DofSlide = 5.
                Dim unitZ As Vector3d = CurrentZeroPlane.ZAxis
                If unitZ.Unitize() Then DofSlide = (fB.Origin - CurrentZeroPlane.Origin) * unitZ
            End If
        End If

        ' Re-posing after the slide fit matters on a curve, where the tangent axis depends on the
        ' slide. Both X axes are projected onto the plane normal to the axis and the signed angle
        ' between them is taken.
        If AllowRotate AndAlso Not AllowBall Then
            UpdatePoseFrom(xA)
            Dim axis As Vector3d = CurrentAxisDirection
            Dim a As Vector3d = CurrentPosedPlane.XAxis
            Dim b As Vector3d = fB.XAxis
            If axis.Unitize() Then
                a -= axis * (a * axis)
                b -= axis * (b * axis)
                If a.Unitize() AndAlso b.Unitize() Then
                    ' Worked case: axis Z, a = X, b = Y gives yAxis = Z×X = Y and Atan2(1, 0) =
                    ' π/2, then clamped by ClampRotate.
                    Dim yAxis As Vector3d = Vector3d.CrossProduct(axis, a)
                    Dim ang As Double = Math.Atan2(b * yAxis, b * a)
                    DofRotateZ = ClampRotate(ang)
                End If
            End If
        End If

        ' A final pose with all fitted DOFs, which limits may have clamped, so the residual shows
        ' what the joint can really reach.
        UpdatePoseFrom(xA)
        Dim posed As Plane = CurrentPosedPlane
        Dim err As Double = posed.Origin.DistanceTo(fB.Origin)
        Dim posedFrame As New Plane(Point3d.Origin, posed.XAxis, posed.YAxis)
        Dim targetFrame As New Plane(Point3d.Origin, fB.XAxis, fB.YAxis)
        Dim qr As Quaternion = Quaternion.Rotation(posedFrame, targetFrame)
        ' Fold the residual orientation error to the shortest arc so a
        ' rotation by a whole turn does not count as an error.
        Dim rAng As Double = 0.0, rAx As New Vector3d(0, 0, 1)
        If qr.IsValid AndAlso qr.GetRotation(rAng, rAx) Then
            ' For example, a residual of 1.9π folds to 0.1π.
            If rAng > Math.PI Then rAng = Math.Abs(rAng - 2 * Math.PI)
            err += Math.Abs(rAng) * Math.Max(radiusScale, 0.001)
        End If
        ' A non-finite residual is reported as 0, so callers cannot tell it apart from a perfect
        ' fit.
        If Not Double.IsFinite(err) Then err = 0.0
        Return err
    End Function

#Region "Geometric helpers"

    ''' <summary>
    ''' The path is stored in rest-plane space; this maps it into the current zero frame, with
    ''' identity when the planes give no valid transform.
    ''' </summary>
    Friend Function CurveWorldXf() As Transform
        Dim rest As Plane = If(RestPlane.IsValid, RestPlane, Plane.WorldXY)
        Dim zeroPlane As Plane = ZeroDofWorldPlane()
        Dim xf As Transform = Transform.PlaneToPlane(rest, zeroPlane)
        If Not xf.IsValid Then Return Transform.Identity
        Return xf
    End Function

    ''' <summary>
    ''' Applies the node's DOFs to its zero-DOF plane.
    ''' </summary>
    Friend Function ApplyDofsToPlane(ByVal posed0 As Plane) As Plane
        ' Ball orientation and plane-Z rotation exclude each other (ElseIf). The slide is applied
        ' after either one, and rotation about a path tangent is applied last, at the slid point.
        Dim posed As Plane = posed0
        ' When true, the plane-Z rotation branch below is skipped and the angle is applied later
        ' as a roll about the path tangent.
        Dim rotateAboutCurve As Boolean = RotateAboutCurveActive()
        Dim curveRestXform As Transform = Transform.Identity
        ' Maps rest-space path geometry onto posed0 so the curve moves with the parent; it stays
        ' identity when there is no path.
        If RestSlideCurve IsNot Nothing Then
            Dim restBase As Plane = If(RestPlane.IsValid, RestPlane, Plane.WorldXY)
            curveRestXform = Transform.PlaneToPlane(restBase, posed0)
            If Not curveRestXform.IsValid Then curveRestXform = Transform.Identity
        End If
        If AllowBall Then
            Dim q As Quaternion = BallQ
            If Not q.IsValid Then q = Quaternion.Identity
            Dim nx As Vector3d = RotateVec(q, posed0.XAxis)
            Dim ny As Vector3d = RotateVec(q, posed0.YAxis)
            If nx.Unitize() AndAlso ny.Unitize() Then
                posed = New Plane(posed0.Origin, nx, ny)
            End If
        ElseIf AllowRotate AndAlso Not rotateAboutCurve AndAlso Math.Abs(DofRotateZ) >= 0.000000000001 Then
            Dim xf As Transform = Transform.Rotation(DofRotateZ, posed0.ZAxis, posed0.Origin)
            posed.Transform(xf)
        End If
        If AllowSlide Then
            If RestSlideCurve IsNot Nothing Then
                ' Keep the path rest seed current, then measure slide via arc length.
                EnsurePathFrame0()
                ' rawLen is the absolute arc length and dS is the travel from the rest anchor; at
                ' the anchor (dS about 0) the origin stays at posed0's origin.
                Dim rawLen As Double = ClampSlide(DofSlide)
                Dim dS As Double = rawLen - PathSlide0
                Dim p As Point3d = PointOnSlideCurve(rawLen)
                p.Transform(curveRestXform)
                ' Orienting to the curve is skipped in ball mode; there the ball keeps its own
                ' orientation and only the origin moves onto the curve.
                If OrientToCurve AndAlso Not AllowBall Then
                    Dim parFrame As Plane = ParallelFrameAtLength(rawLen)
                    ' The plane is turned by the rotation that takes the anchor's parallel frame
                    ' to the frame at rawLen, pivoting about the current origin, before the origin
                    ' is moved.
                    If HasPathFrame0 AndAlso parFrame.IsValid AndAlso Math.Abs(dS) >= 0.000000000001 Then
                        Dim startParallel As Plane = PathFrame0
                        startParallel.Transform(curveRestXform)
                        Dim targetParallel As Plane = parFrame
                        targetParallel.Transform(curveRestXform)
                        Dim fromPlane As New Plane(posed.Origin, startParallel.XAxis, startParallel.YAxis)
                        Dim toPlane As New Plane(posed.Origin, targetParallel.XAxis, targetParallel.YAxis)
                        Dim parXform As Transform = Transform.PlaneToPlane(fromPlane, toPlane)
                        If parXform.IsValid Then posed.Transform(parXform)
                    End If
                    If Math.Abs(dS) >= 0.000000000001 Then
                        posed.Origin = p
                    End If
                Else
                    posed.Origin = p
                End If
                ' The roll is applied after the origin is at p, so it pivots about the curve point
                ' and not the rest origin.
                If rotateAboutCurve AndAlso Math.Abs(DofRotateZ) >= 1.0E-12 Then
                    Dim tan As Vector3d = CurveTangentAtLength(rawLen)
                    tan.Transform(curveRestXform)
                    If tan.Unitize() Then
                        Dim xfR As Transform = Transform.Rotation(DofRotateZ, tan, p)
                        posed.Transform(xfR)
                    End If
                End If
            Else
                ' Without a path the origin moves along the unposed Z from posed0's origin; the
                ' orientation set above is kept.
                If Math.Abs(DofSlide) >= 0.000000000001 Then
                    Dim unitZ As Vector3d = posed0.ZAxis
                    If Not unitZ.Unitize() Then unitZ = Vector3d.ZAxis
                    posed.Origin = posed0.Origin + unitZ * DofSlide
                End If
            End If
        End If
        Return posed
    End Function

    ''' <summary>True when rotation is active on a sliding path: the rotation then
    ''' turns the body about the path tangent (roll) instead of about
    ''' plane Z.</summary>
    Friend Function RotateAboutCurveActive() As Boolean
        ' Both Rotation and Sliding must be on with a curve present; a straight slide keeps the
        ' rotation about plane Z.
        Return AllowRotate AndAlso Not AllowBall AndAlso AllowSlide AndAlso RestSlideCurve IsNot Nothing
    End Function

    ''' <summary>
    ''' Without limits the angle is only wrapped. With limits, lo and hi come from
    ''' GetRotateLimitAngles, the value is unwrapped next to the interval centre, and then clamped.
    ''' For example, with lo = 0 and hi = π/2, an unwrapped value of −0.1 returns 0.
    ''' </summary>
    Friend Function ClampRotate(ByVal v As Double) As Double
        ' Returned unchanged in ball mode or when rotation is off, so callers may clamp without
        ' checking the mode.
        If AllowBall OrElse Not AllowRotate Then Return v
        If Not HasUserLimits Then
            Return ConstraintHandles.WrapAngleToPi(v)
        End If

        Dim lo As Double = 0.0, hi As Double = 0.0
        ConstraintHandles.GetRotateLimitAngles(Me, lo, hi)

        ' A limit span within 1e-6 of a full turn or more cannot clamp anything, so the value
        ' is only wrapped.
        If hi - lo >= 2.0 * Math.PI - 0.000001 Then
            Return ConstraintHandles.WrapAngleToPi(v)
        End If

        ' Comparing near the centre of the interval means a value reached by wrapping past ±π is
        ' still measured on the side closest to the limits.
        Dim centre As Double = 0.5 * (lo + hi)
        Dim unwrapped As Double = ConstraintHandles.UnwrapAngleNear(v, centre)
        If unwrapped < lo Then Return lo
        If unwrapped > hi Then Return hi
        Return unwrapped
    End Function

    ''' <summary>
    ''' The length is measured once per curve and cached; IngestSlideCurve clears the cache on any
    ''' change.
    ''' </summary>
    Friend Function SlideCurveLength() As Double
        If RestSlideCurve Is Nothing Then Return 0.0
        If _slideLenCache < 0.0 Then _slideLenCache = RestSlideCurve.GetLength()
        Return _slideLenCache
    End Function

    ''' <summary>
    ''' With a path of positive length, values are clamped to [0, length]. For a path of length 10,
    ''' −2 becomes 0 and 12 becomes 10. Without a path, or with a zero-length path, the value is not
    ''' bounded.
    ''' </summary>
    Friend Function ClampSlide(ByVal v As Double) As Double
        If RestSlideCurve IsNot Nothing Then
            Dim lenCurve As Double = SlideCurveLength()
            If lenCurve > 0.000000000001 Then
                If v < 0.0 Then Return 0.0
                If v > lenCurve Then Return lenCurve
            End If
        End If
        Return v
    End Function

    ''' <summary>
    ''' Clamps only the axes that have limits. The quaternion is rebuilt only when a tilt actually
    ''' moved by more than 1e-12, so an orientation already within range keeps its exact quaternion.
    ''' </summary>
    Friend Sub ClampBall()
        If Not AllowBall Then Return
        If HasUserBallLimitX OrElse HasUserBallLimitY OrElse HasUserBallLimitZ Then
            Dim xTilt As Double = 0.0, yTilt As Double = 0.0, zTilt As Double = 0.0
            ' Uses the cached tilts when present, so the unwrapping and gimbal fallbacks in
            ' ExtractBallTiltsFromQuat see the previous values.
            GetBallTiltAngles(xTilt, yTilt, zTilt)

            Dim xRad As Double = xTilt, yRad As Double = yTilt, zRad As Double = zTilt

            ' Clamp each axis independently, only where that axis has limits.
            If HasUserBallLimitX Then
                If xRad < LimitBallXMin Then xRad = LimitBallXMin
                If xRad > LimitBallXMax Then xRad = LimitBallXMax
            End If
            If HasUserBallLimitY Then
                If yRad < LimitBallYMin Then yRad = LimitBallYMin
                If yRad > LimitBallYMax Then yRad = LimitBallYMax
            End If
            If HasUserBallLimitZ Then
                If zRad < LimitBallZMin Then zRad = LimitBallZMin
                If zRad > LimitBallZMax Then zRad = LimitBallZMax
            End If
            If Not (Math.Abs(xRad - xTilt) < 1.0E-12) OrElse Not (Math.Abs(yRad - yTilt) < 1.0E-12) OrElse Not (Math.Abs(zRad - zTilt) < 1.0E-12) Then
                SetBallTiltAngles(xRad, yRad, zRad)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Whether the cached per-axis ball angles (BallTiltX / Y / Z) are current.
    ''' </summary>
    Friend Function HasBallTiltCacheForHandles() As Boolean
        ' Handle drawing code uses this to know whether BallTiltX / Y / Z can be read directly.
        Return _hasBallTiltCache
    End Function

    ''' <summary>
    ''' The ball orientation's per-axis tilt angles (radians) about the node plane X and Y.
    ''' </summary>
    Friend Sub GetBallTiltAngles(ByRef angX As Double, ByRef angY As Double)
        ' The Z twist is computed and thrown away; callers that need it use the three-argument
        ' overload.
        Dim angZ As Double = 0.0
        GetBallTiltAngles(angX, angY, angZ)
    End Sub

    ''' <summary>
    ''' Values are served from the cache, or extracted from BallQ and cached. The extracted values
    ''' are not wrapped here, unlike in SyncBallTiltsFromQuat.
    ''' </summary>
    Friend Sub GetBallTiltAngles(ByRef angX As Double, ByRef angY As Double, ByRef angZ As Double)
        If _hasBallTiltCache Then
            angX = BallTiltX : angY = BallTiltY : angZ = BallTiltZ
        Else
            ExtractBallTiltsFromQuat(angX, angY, angZ)
            BallTiltX = angX : BallTiltY = angY : BallTiltZ = angZ : _hasBallTiltCache = True
        End If
    End Sub

    ''' <summary>
    ''' Keeps the Z twist from the BallTiltZ field as it stands, even if the cache is stale.
    ''' </summary>
    Friend Sub SetBallTiltAngles(ByVal angX As Double, ByVal angY As Double)
        SetBallTiltAngles(angX, angY, BallTiltZ)
    End Sub

    ''' <summary>
    ''' Clamps each limited axis, then builds q = (qy·qx)·qz about the zero plane's world axes.
    ''' Applied to a vector, this is the Z twist first, then the X tilt, then the Y tilt, which is
    ''' the order ExtractBallTiltsFromQuat undoes.
    ''' </summary>
    Friend Sub SetBallTiltAngles(ByVal angX As Double, ByVal angY As Double, ByVal angZ As Double)
        Dim sx As Double = angX, sy As Double = angY, sz As Double = angZ
        If HasUserBallLimitX Then
            If sx < LimitBallXMin Then sx = LimitBallXMin
            If sx > LimitBallXMax Then sx = LimitBallXMax
        End If
        If HasUserBallLimitY Then
            If sy < LimitBallYMin Then sy = LimitBallYMin
            If sy > LimitBallYMax Then sy = LimitBallYMax
        End If
        If HasUserBallLimitZ Then
            If sz < LimitBallZMin Then sz = LimitBallZMin
            If sz > LimitBallZMax Then sz = LimitBallZMax
        End If

        Dim zeroPlane As Plane = ZeroDofWorldPlane()
        If Not zeroPlane.IsValid Then zeroPlane = Plane.WorldXY

        ' The axes are world vectors of the zero plane, so the tilts are measured against the
        ' node's current parent frame, not world XY.
        Dim qx As Quaternion = Quaternion.Rotation(sx, zeroPlane.XAxis)
        Dim qy As Quaternion = Quaternion.Rotation(sy, zeroPlane.YAxis)
        Dim qz As Quaternion = Quaternion.Rotation(sz, zeroPlane.ZAxis)
        If Not qx.IsValid Then qx = Quaternion.Identity
        If Not qy.IsValid Then qy = Quaternion.Identity
        If Not qz.IsValid Then qz = Quaternion.Identity
        Dim qYx As Quaternion = qy * qx
        If Not qYx.IsValid Then qYx = Quaternion.Identity
        Dim q As Quaternion = qYx * qz
        ' The quaternion and cache are updated together and only for a valid quaternion, so BallQ
        ' and the tilt cache never disagree after a successful call.
        If q.IsValid Then
            q.Unitize()
            BallQ = q
            BallTiltX = ConstraintHandles.WrapAngleToPi(sx)
            BallTiltY = ConstraintHandles.WrapAngleToPi(sy)
            BallTiltZ = ConstraintHandles.WrapAngleToPi(sz)
            _hasBallTiltCache = True
        End If
    End Sub

    ''' <summary>
    ''' The flag is cleared before extraction so the fallbacks do not reuse the old tilts; the
    ''' result is a fresh reading of BallQ, wrapped and cached.
    ''' </summary>
    Friend Sub SyncBallTiltsFromQuat()
        Dim angX As Double = 0.0, angY As Double = 0.0, angZ As Double = 0.0
        _hasBallTiltCache = False
        ExtractBallTiltsFromQuat(angX, angY, angZ)
        BallTiltX = ConstraintHandles.WrapAngleToPi(angX)
        BallTiltY = ConstraintHandles.WrapAngleToPi(angY)
        BallTiltZ = ConstraintHandles.WrapAngleToPi(angZ)
        _hasBallTiltCache = True
    End Sub

    ''' <summary>
    ''' Swing-twist extraction of the ball angles against the node plane axes.
    ''' </summary>
    Private Sub ExtractBallTiltsFromQuat(ByRef angX As Double, ByRef angY As Double, ByRef angZ As Double)
        ' Undoes the product built in SetBallTiltAngles. The image of plane Z gives X and Y: qy·qx
        ' sends Z to (cos x·sin y, −sin x, cos x·cos y). The leftover rotation, applied to X,
        ' gives the twist about Z.
        angX = 0.0 : angY = 0.0 : angZ = 0.0
        Dim q As Quaternion = BallQ
        If Not q.IsValid Then Return
        q.Unitize()
        Dim zeroPlane As Plane = ZeroDofWorldPlane()
        If Not zeroPlane.IsValid Then zeroPlane = Plane.WorldXY
        ' Plane Z is unaffected by the Z twist, so its image depends only on the X and Y tilts.
        Dim d0 As Vector3d = RotateVec(q, zeroPlane.ZAxis)
        If Not d0.Unitize() Then Return
        Dim dx As Double = d0 * zeroPlane.XAxis
        Dim dy As Double = d0 * zeroPlane.YAxis
        Dim dz As Double = d0 * zeroPlane.ZAxis
        ' For example, a 30° X tilt alone sends Z to (0, −0.5, 0.866), so sinx = 0.5 and angX =
        ' 30°.
        Dim sinx As Double = -dy
        If sinx > 1.0 Then sinx = 1.0
        If sinx < -1.0 Then sinx = -1.0
        angX = Math.Asin(sinx)
        Dim cosx As Double = Math.Cos(angX)
        ' At an X tilt of ±90°, cos x is about 0 and the Y tilt cannot be told apart from the
        ' twist; the cached Y (or 0) is kept.
        If Math.Abs(cosx) < 0.00000001 Then
            angY = If(_hasBallTiltCache, BallTiltY, 0.0)
        Else
            angY = Math.Atan2(dx / cosx, dz / cosx)
        End If
        Dim qx As Quaternion = Quaternion.Rotation(angX, zeroPlane.XAxis)
        Dim qy As Quaternion = Quaternion.Rotation(angY, zeroPlane.YAxis)
        If Not qx.IsValid Then qx = Quaternion.Identity
        If Not qy.IsValid Then qy = Quaternion.Identity
        Dim q1 As Quaternion = qy * qx
        If Not q1.IsValid Then Return
        q1.Unitize()
        ' Removing the swing (q1⁻¹·q) leaves the pure twist about plane Z.
        Dim q1Inv As Quaternion = q1 : q1Inv.Invert()
        Dim qInv As Quaternion = q1Inv * q
        If Not qInv.IsValid Then Return
        Dim wx As Vector3d = RotateVec(qInv, zeroPlane.XAxis)
        ' The rotated X is flattened onto the plane normal to Z before its angle is measured.
        wx -= zeroPlane.ZAxis * (wx * zeroPlane.ZAxis)
        If Not wx.Unitize() Then
            angZ = If(_hasBallTiltCache, BallTiltZ, 0.0)
        Else
            ' With a cache present, the twist is unwrapped next to the previous value so it does
            ' not jump by a full turn at ±π.
            angZ = Math.Atan2(wx * zeroPlane.YAxis, wx * zeroPlane.XAxis)
            If _hasBallTiltCache Then
                angZ = ConstraintHandles.UnwrapAngleNear(angZ, BallTiltZ)
            End If
        End If
    End Sub

    ''' <summary>
    ''' An invalid quaternion leaves the vector unchanged instead of producing garbage.
    ''' </summary>
    Private Shared Function RotateVec(ByVal q As Quaternion, ByVal v As Vector3d) As Vector3d
        If Not q.IsValid Then Return v
        Return q.Rotate(v)
    End Function

    ''' <summary>
    ''' Slide value as shown to the user. With a path, DofSlide is the absolute
    ''' arc length along the curve, so the rest anchor (PathSlide0) is
    ''' subtracted. Without a path, DofSlide already is the offset along plane Z.
    ''' </summary>
    Friend Function SlideDisplayValue() As Double
        ' For example, an anchor at PathSlide0 = 4 with DofSlide = 7 reports 3.
        If RestSlideCurve IsNot Nothing Then Return DofSlide - PathSlide0
        Return DofSlide
    End Function

    ''' <summary>
    ''' The inverse of SlideDisplayValue, clamped on a path. For example, with the anchor at 4, a
    ''' display value of −10 clamps to arc length 0 and so reads back as −4.
    ''' </summary>
    Friend Sub SetSlideDisplayValue(ByVal display As Double)
        If RestSlideCurve IsNot Nothing Then
            DofSlide = ClampSlide(display + PathSlide0)
        Else
            DofSlide = display
        End If
    End Sub

    ''' <summary>
    ''' Unit tangent of the slide curve at the given arc length, in the
    ''' curve's own (rest) frame.
    ''' </summary>
    Friend Function CurveTangentAtLength(ByVal length As Double) As Vector3d
        ' The tangent is computed in rest space; callers map it with CurveWorldXf or
        ' curveRestXform.
        If RestSlideCurve Is Nothing Then Return Vector3d.Zero
        Dim crv As Curve = RestSlideCurve
        Dim t As Double = ParameterAtArcLength(crv, length, SlideCurveLength())
        Dim tan As Vector3d = crv.TangentAt(t)
        tan.Unitize()
        Return tan
    End Function

    ''' <summary>
    ''' The fallback order (plane origin, then curve start, then world origin) matches the seed
    ''' order EnsurePathFrame0 uses.
    ''' </summary>
    Friend Function RestAnchorPoint() As Point3d
        If RestPlane.IsValid Then Return RestPlane.Origin
        If RestSlideCurve IsNot Nothing Then Return RestSlideCurve.PointAtStart
        Return Point3d.Origin
    End Function

    ''' <summary>
    ''' Returns the absolute arc length of the closest curve point; 0 when there is no path or
    ''' ClosestPoint fails, which puts the anchor at the curve start.
    ''' </summary>
    Friend Function ClosestArcLengthToPoint(ByVal pt As Point3d) As Double
        If RestSlideCurve Is Nothing Then Return 0.0
        Dim crv As Curve = RestSlideCurve
        Dim t As Double = crv.Domain.T0
        If Not crv.ClosestPoint(pt, t) Then Return 0.0
        Return ArcLengthFromStart(crv, t, SlideCurveLength())
    End Function

    ''' <summary>
    ''' These Shared overloads measure the full length on every call; the instance methods pass the
    ''' cached SlideCurveLength instead.
    ''' </summary>
    Friend Shared Function ArcLengthFromStart(ByVal crv As Curve, ByVal t As Double) As Double
        Return ArcLengthFromStart(crv, t, If(crv Is Nothing, 0.0, crv.GetLength()))
    End Function

    ''' <summary>
    ''' The parameter is clamped to the domain, and arc length is measured from Domain.T0. If the
    ''' sub-length is not finite, a parameter-proportional estimate is used. For example, domain
    ''' [0,2], t = 0.5 and full = 10 give 2.5. The result is clamped to [0, full].
    ''' </summary>
    Friend Shared Function ArcLengthFromStart(ByVal crv As Curve, ByVal t As Double, ByVal full As Double) As Double
        If crv Is Nothing Then Return 0.0
        Dim dom As Interval = crv.Domain
        Dim tc As Double = t
        If tc < dom.Min Then tc = dom.Min
        If tc > dom.Max Then tc = dom.Max
        If Math.Abs(tc - dom.T0) < 1.0E-14 Then Return 0.0
        If full <= 0.000000000001 Then Return 0.0
        ' The ordering step guards the sub-interval, so GetLength always gets an increasing
        ' interval.
        Dim a As Double = dom.T0, b As Double = tc
        If a > b Then
            Dim s As Double = a : a = b : b = s
        End If
        Dim len As Double = crv.GetLength(New Interval(a, b))
        If Double.IsNaN(len) OrElse Double.IsInfinity(len) OrElse len < 0.0 Then
            Dim pa As Double = dom.NormalizedParameterAt(dom.T0)
            Dim pb As Double = dom.NormalizedParameterAt(tc)
            len = full * Math.Abs(pb - pa)
        End If
        If len > full Then len = full
        If len < 0.0 Then len = 0.0
        Return len
    End Function

    Friend Shared Function ParameterAtArcLength(ByVal crv As Curve, ByVal length As Double) As Double
        Return ParameterAtArcLength(crv, length, If(crv Is Nothing, 0.0, crv.GetLength()))
    End Function

    ''' <summary>
    ''' The wanted length is clamped to [0, full], and the exact ends map straight to T0 and T1.
    ''' LengthParameter is tried first, then a 48-step bisection on the normalised parameter, which
    ''' assumes arc length grows with the parameter.
    ''' </summary>
    Friend Shared Function ParameterAtArcLength(ByVal crv As Curve, ByVal length As Double, ByVal full As Double) As Double
        If crv Is Nothing Then Return 0.0
        Dim want As Double = length
        If want < 0.0 Then want = 0.0
        If full > 0.000000000001 AndAlso want > full Then want = full
        Dim t As Double = crv.Domain.T0
        If full <= 0.000000000001 Then Return t
        If Math.Abs(want) < 1.0E-14 Then Return crv.Domain.T0
        If Math.Abs(want - full) < 1.0E-14 Then Return crv.Domain.T1
        If crv.LengthParameter(want, t) Then Return t
        Dim lo As Double = 0.0, hi As Double = 1.0
        Dim i As Integer = 1
        ' Each pass halves the bracket, so 48 passes narrow the parameter to about 2^-48 of the
        ' domain.
        While i <= 48
            Dim mid As Double = 0.5 * (lo + hi)
            Dim pm As Double = crv.Domain.ParameterAt(mid)
            If ArcLengthFromStart(crv, pm, full) < want Then
                lo = mid
            Else
                hi = mid
            End If
            i += 1
        End While
        Return crv.Domain.ParameterAt(0.5 * (lo + hi))
    End Function

    ''' <summary>
    ''' Seeds from the RestPlane origin, or the curve start when there is no valid plane.
    ''' </summary>
    Friend Sub EnsurePathFrame0()
        EnsurePathFrame0(Point3d.Unset)
    End Sub

    ''' <summary>
    ''' Either seeds a new anchor (first use or a replaced curve), which puts the node back at its
    ''' rest point, or rebuilds a missing frame around the existing PathSlide0. A reloaded node has
    ''' HasPathRestSeeded restored from file and so takes the second branch, keeping its saved
    ''' slide.
    ''' </summary>
    Friend Sub EnsurePathFrame0(ByVal anchor As Point3d)
        If RestSlideCurve Is Nothing Then Return
        If _pathNeedsReseed OrElse Not HasPathFrame0 OrElse Not PathFrame0.IsValid Then
            Dim seedPt As Point3d
            ' Anchor priority is the explicit point, then the rest-plane origin, then the curve
            ' start.
            If anchor.IsValid Then
                seedPt = anchor
            ElseIf RestPlane.IsValid Then
                seedPt = RestPlane.Origin
            Else
                seedPt = RestSlideCurve.PointAtStart
            End If
            If _pathNeedsReseed OrElse Not HasPathRestSeeded Then
                ' A path was just (re)attached: seed the rest anchor on it once.
                PathSlide0 = ClosestArcLengthToPoint(seedPt)
                PathFrame0 = CurveFrameAtLength(PathSlide0)
                HasPathFrame0 = PathFrame0.IsValid
                ' After seeding, the display slide is 0 because DofSlide equals the anchor.
                DofSlide = PathSlide0        'the node starts at its rest point.
                HasPathRestSeeded = True
                _pathNeedsReseed = False
            Else
                ' Only the frame is rebuilt here, because frames are not saved to file; the anchor
                ' and slide are kept.
                PathFrame0 = CurveFrameAtLength(PathSlide0)
                HasPathFrame0 = PathFrame0.IsValid
                DofSlide = ClampSlide(DofSlide) ' a shortened path may clamp the coordinate
            End If
        End If
    End Sub

    ''' <summary>
    ''' A frame at the given length whose X comes from rotating the anchor frame's X by the single
    ''' rotation that takes the anchor Z to the local tangent, then making it square to the tangent.
    ''' It is one rotation from the anchor, not one accumulated along the curve.
    ''' </summary>
    Friend Function ParallelFrameAtLength(ByVal length As Double) As Plane
        If RestSlideCurve Is Nothing Then Return Plane.Unset
        ' The anchor frame must exist first; without it the plain curve frame is returned.
        EnsurePathFrame0()
        If Not HasPathFrame0 Then Return CurveFrameAtLength(length)
        Dim crv As Curve = RestSlideCurve
        Dim t As Double = ParameterAtArcLength(crv, length, SlideCurveLength())
        Dim tan As Vector3d = crv.TangentAt(t)
        If Not tan.Unitize() Then Return PathFrame0
        ' The anchor frame's Z is used as its tangent direction, as produced by
        ' PerpendicularFrameAt in CurveFrameAtLength.
        Dim n0 As Vector3d = PathFrame0.ZAxis
        If Not n0.Unitize() Then n0 = PathFrame0.XAxis
        Dim x As Vector3d = PathFrame0.XAxis
        ' The cross product and dot product give the axis and cosine of the rotation from n0 to
        ' the tangent; the cosine is clamped for Acos.
        Dim axis As Vector3d = Vector3d.CrossProduct(n0, tan)
        Dim c As Double = n0 * tan
        If c > 1.0 Then c = 1.0
        If c < -1.0 Then c = -1.0
        If axis.Unitize() Then
            Dim rot As Transform = Transform.Rotation(Math.Acos(c), axis, Point3d.Origin)
            x.Transform(rot)
        ElseIf c < 0.0 Then
            ' When the tangent points straight back (parallel but opposite), any axis normal to n0
            ' works, so a half turn is taken about one built from the frame's X, or its Y if X is
            ' nearly along n0.
            Dim h As Vector3d = PathFrame0.XAxis
            If Math.Abs(h * n0) > 0.9 Then h = PathFrame0.YAxis
            h = Vector3d.CrossProduct(n0, h)
            If h.Unitize() Then
                Dim rot As Transform = Transform.Rotation(Math.PI, h, Point3d.Origin)
                x.Transform(rot)
            End If
        End If
        ' Removing the tangent component keeps X perpendicular to the path. The fallbacks below
        ' then try the anchor X, then a cross product with the anchor Y, and finally give the
        ' plain curve frame.
        x -= tan * (x * tan)
        If Not x.Unitize() Then
            x = PathFrame0.XAxis - tan * (PathFrame0.XAxis * tan)
            If Not x.Unitize() Then x = Vector3d.CrossProduct(tan, PathFrame0.YAxis)
            If Not x.Unitize() Then Return CurveFrameAtLength(length)
        End If
        Dim y As Vector3d = Vector3d.CrossProduct(tan, x)
        If Not y.Unitize() Then Return CurveFrameAtLength(length)
        ' The plane's Z is X × Y, which equals the local tangent, so its Z follows the path.
        Return New Plane(crv.PointAt(t), x, y)
    End Function

    ''' <summary>
    ''' Prefers PerpendicularFrameAt, then FrameAt, then MakeAxisPlane. A zero-length curve returns
    ''' the frame at its start.
    ''' </summary>
    Friend Function CurveFrameAtLength(ByVal length As Double) As Plane
        If RestSlideCurve Is Nothing Then Return Plane.Unset
        Dim crv As Curve = RestSlideCurve
        Dim full As Double = SlideCurveLength()
        If full <= 0.000000000001 Then
            Dim frame0 As Plane = Plane.Unset
            If crv.FrameAt(crv.Domain.T0, frame0) Then Return frame0
            Return MakeAxisPlane(crv.PointAtStart, crv.TangentAtStart)
        End If
        Dim t As Double = ParameterAtArcLength(crv, length, full)
        Dim frame As Plane = Plane.Unset
        If crv.PerpendicularFrameAt(t, frame) AndAlso frame.IsValid Then Return frame
        If crv.FrameAt(t, frame) AndAlso frame.IsValid Then Return frame
        Dim tan As Vector3d = crv.TangentAt(t)
        Return MakeAxisPlane(crv.PointAt(t), tan)
    End Function

    Friend Function PointOnSlideCurve(ByVal length As Double) As Point3d
        ' Without a path the result is RestPlane.Origin, the same point a straight slide of 0 sits
        ' at.
        If RestSlideCurve Is Nothing Then Return RestPlane.Origin
        Dim crv As Curve = RestSlideCurve
        Dim full As Double = SlideCurveLength()
        If full <= 0.000000000001 Then Return crv.PointAtStart
        Dim l As Double = length
        If l < 0.0 Then l = 0.0
        If l > full Then l = full
        ' PointAtLength is wrapped in a try because some curves may throw; the bisection-based
        ' parameter is the fallback.
        Try
            Dim pal As Point3d = crv.PointAtLength(l)
            If pal.IsValid Then Return pal
        Catch
        End Try
        Return crv.PointAt(ParameterAtArcLength(crv, l, full))
    End Function

    ''' <summary>
    ''' Builds a plane with Z along the direction and X from Y × Z. For example, direction (0,0,1)
    ''' gives X = (1,0,0) and Y = (0,1,0). A direction along Y falls back to X × Z.
    ''' </summary>
    Friend Shared Function MakeAxisPlane(ByVal origin As Point3d, ByVal direction As Vector3d) As Plane
        Dim z As Vector3d = direction
        If Not z.Unitize() Then z = Vector3d.ZAxis
        Dim x As Vector3d = Vector3d.CrossProduct(Vector3d.YAxis, z)
        If Not x.Unitize() Then x = Vector3d.CrossProduct(Vector3d.XAxis, z)
        If Not x.Unitize() Then x = Vector3d.XAxis
        Dim y As Vector3d = Vector3d.CrossProduct(z, x)
        y.Unitize()
        Return New Plane(origin, x, y)
    End Function

#End Region

#Region "Supplied Input ingestion (graph pins, also safe outside nudge context)"

    ''' <summary>
    ''' An invalid plane is ignored, so RestPlane always stays valid.
    ''' </summary>
    Protected Friend Sub IngestPlane(ByVal pl As Plane)
        If pl.IsValid Then RestPlane = pl
    End Sub

    ''' <summary>
    ''' Replaces the stored path only when the new curve differs. Clearing the path resets the whole
    ''' anchor. Replacing an existing path forces a re-seed. A first path keeps any anchor restored
    ''' from file and is seeded lazily.
    ''' </summary>
    Protected Friend Sub IngestSlideCurve(ByVal crv As Curve)
        ' Returning early on an unchanged curve is what stops every solve from resetting the
        ' anchor and slide.
        If SameSlideCurve(RestSlideCurve, crv) Then Return
        Dim hadPrior As Boolean = (RestSlideCurve IsNot Nothing)
        If hadPrior Then RestSlideCurve.Dispose() : RestSlideCurve = Nothing
        _slideLenCache = -1.0
        HasPathFrame0 = False : PathFrame0 = Plane.Unset
        If crv Is Nothing Then PathSlide0 = 0.0 : HasPathRestSeeded = False : _pathNeedsReseed = False : Return
        ' A duplicate is stored so the node owns its curve and can dispose of it on replacement.
        RestSlideCurve = crv.DuplicateCurve()
        If hadPrior Then PathSlide0 = 0.0 : HasPathRestSeeded = False : _pathNeedsReseed = True Else _pathNeedsReseed = False
    End Sub

    ''' <summary>
    ''' A cheap fingerprint: length and both endpoints within 1e-6. A reshaped curve with the same
    ''' length and endpoints counts as the same and keeps its anchor.
    ''' </summary>
    Private Shared Function SameSlideCurve(ByVal a As Curve, ByVal b As Curve) As Boolean
        If a Is Nothing AndAlso b Is Nothing Then Return True
        If a Is Nothing OrElse b Is Nothing Then Return False
        If Math.Abs(a.GetLength() - b.GetLength()) > 0.000001 Then Return False
        If a.PointAtStart.DistanceTo(b.PointAtStart) > 0.000001 Then Return False
        If a.PointAtEnd.DistanceTo(b.PointAtEnd) > 0.000001 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' An invalid interval turns limits off. A valid one turns them on, sets the menu flag, and
    ''' stores the range in radians with the ends in order. For example, (90, −30) becomes −π/6 to
    ''' π/2. The current angle is then clamped.
    ''' </summary>
    Protected Friend Sub IngestLimits(ByVal interval As Interval)
        If Not interval.IsValid Then
            HasUserLimits = False
            Return
        End If
        HasUserLimits = True
        LimitsEnabled = True
        Dim a As Double = interval.T0, b As Double = interval.T1
        If a > b Then
            Dim s As Double = a : a = b : b = s
        End If
        LimitMin = Rhino.RhinoMath.ToRadians(a)
        LimitMax = Rhino.RhinoMath.ToRadians(b)
        ' Adjusts the pair through NormalizeLimitPairSpan before the clamp uses it.
        ConstraintHandles.NormalizeLimitPairSpan(LimitMin, LimitMax)
        DofRotateZ = ClampRotate(DofRotateZ)
    End Sub

    ''' <summary>
    ''' Same steps as IngestLimits for the X axis, ending with a ball clamp instead of a rotation
    ''' clamp.
    ''' </summary>
    Protected Friend Sub IngestBallLimitX(ByVal interval As Interval)
        If Not interval.IsValid Then
            HasUserBallLimitX = False
            Return
        End If
        HasUserBallLimitX = True
        LimitsEnabled = True
        Dim a As Double = interval.T0, b As Double = interval.T1
        If a > b Then
            Dim s As Double = a : a = b : b = s
        End If
        LimitBallXMin = Rhino.RhinoMath.ToRadians(a)
        LimitBallXMax = Rhino.RhinoMath.ToRadians(b)
        ConstraintHandles.NormalizeLimitPairSpan(LimitBallXMin, LimitBallXMax)
        ClampBall()
    End Sub
    ''' <summary>
    ''' Y-axis version of the same routine.
    ''' </summary>
    Protected Friend Sub IngestBallLimitY(ByVal interval As Interval)
        If Not interval.IsValid Then
            HasUserBallLimitY = False
            Return
        End If
        HasUserBallLimitY = True
        LimitsEnabled = True
        Dim a As Double = interval.T0, b As Double = interval.T1
        If a > b Then
            Dim s As Double = a : a = b : b = s
        End If
        LimitBallYMin = Rhino.RhinoMath.ToRadians(a)
        LimitBallYMax = Rhino.RhinoMath.ToRadians(b)
        ConstraintHandles.NormalizeLimitPairSpan(LimitBallYMin, LimitBallYMax)
        ClampBall()
    End Sub
    ''' <summary>
    ''' Z-axis (twist) version of the same routine.
    ''' </summary>
    Protected Friend Sub IngestBallLimitZ(ByVal interval As Interval)
        If Not interval.IsValid Then
            HasUserBallLimitZ = False
            Return
        End If
        HasUserBallLimitZ = True
        LimitsEnabled = True
        Dim a As Double = interval.T0, b As Double = interval.T1
        If a > b Then
            Dim s As Double = a : a = b : b = s
        End If
        LimitBallZMin = Rhino.RhinoMath.ToRadians(a)
        LimitBallZMax = Rhino.RhinoMath.ToRadians(b)
        ConstraintHandles.NormalizeLimitPairSpan(LimitBallZMin, LimitBallZMax)
        ClampBall()
    End Sub

    ''' <summary>
    ''' Restores all per-axis ball limits to the defaults used by the menu activation.
    ''' </summary>
    Private Sub ClearBallLimits()
        HasUserBallLimitX = False
        HasUserBallLimitY = False
        HasUserBallLimitZ = False
        LimitBallXMin = 0.0 : LimitBallXMax = Math.PI / 2.0
        LimitBallYMin = 0.0 : LimitBallYMax = Math.PI / 2.0
        LimitBallZMin = 0.0 : LimitBallZMax = Math.PI / 2.0
    End Sub
    ''' <summary>
    ''' Turns rotation limits off and restores the 0 to π/2 default range.
    ''' </summary>
    Private Sub ClearRotateLimits()
        HasUserLimits = False : LimitMin = 0.0 : LimitMax = Math.PI / 2.0
    End Sub

    ''' <summary>
    ''' Should the limit UI be drawn at all right now?
    ''' </summary>
    Friend Function WantLimitUi() As Boolean
        ' The limit UI needs the handles to be shown and no loop closure, since closure-driven
        ' nodes have no handles.
        If Not IsHandlesFlagOn() OrElse GraphClosure Then
            Return False
        End If
        ' Rotate-only limits
        If AllowRotate AndAlso Not AllowBall Then
            ' Either the menu switch or an active limit from an input or handle shows the UI.
            Return LimitsEnabled OrElse HasUserLimits
        End If
        If AllowBall Then
            Return LimitsEnabled OrElse HasUserBallLimitX OrElse HasUserBallLimitY OrElse HasUserBallLimitZ
        End If
        ' Slide only (rotate off, ball off)
        Return False
    End Function

    ''' <summary>
    ''' Activates the limits for the current mode when the Limits menu item is
    ''' turned on, keeping the stored limit values.
    ''' </summary>
    Private Sub ActivateMenuLimits()
        ' Stored ranges are kept, so the first activation uses the 0–90° defaults and later ones
        ' reuse the last edited values.
        If AllowRotate AndAlso Not AllowBall Then
            HasUserLimits = True
        End If
        If AllowBall Then
            HasUserBallLimitX = True
            HasUserBallLimitY = True
            HasUserBallLimitZ = True
        End If
    End Sub

    Private Sub DeactivateMenuLimits()
        ' A wired limit input keeps its axis active even when the menu switches Limits off.
        If Not ZuiInputWired(NickLimits) Then HasUserLimits = False
        If Not ZuiInputWired(NickLimitsX) Then HasUserBallLimitX = False
        If Not ZuiInputWired(NickLimitsY) Then HasUserBallLimitY = False
        If Not ZuiInputWired(NickLimitsZ) Then HasUserBallLimitZ = False
        ' A wired limit input keeps driving its limits whatever the menu says.
    End Sub

    ''' <summary>
    ''' Wired means at least one source; data is not checked.
    ''' </summary>
    Private Function ZuiInputWired(ByVal nick As String) As Boolean
        Dim ix As Integer = FindInputIndexByNick(nick)
        If ix < 0 Then Return False
        Return Params.Input(ix).SourceCount > 0
    End Function

    ''' <summary>
    ''' The graph-wide menu flag wins; otherwise a wired H input must currently read true.
    ''' </summary>
    Friend Function IsHandlesFlagOn() As Boolean
        If DrawHandles Then Return True
        Dim ix As Integer = FindInputIndexByNick(NickHandles)
        If ix < 0 Then Return False
        If Params.Input(ix).SourceCount = 0 Then Return False
        Return ReadBoolInputVolatile(ix, False)
    End Function

    ''' <summary>
    ''' Tick snapping is active when the Ticks (Tk) input is wired and true, and a
    ''' positive step (Tv) is supplied.
    ''' </summary>
    Friend Function IsTicksSnapOn() As Boolean
        ' Tk is read live from volatile data, so turning it off stops snapping at once, even
        ' before a new solve updates TickSnapStep.
        Dim tkIx As Integer = FindInputIndexByNick(NickTicks)
        If tkIx < 0 Then Return False
        If Params.Input(tkIx).SourceCount = 0 Then Return False
        If Not ReadBoolInputVolatile(tkIx, False) Then Return False
        Return TickSnapStep > 0.0 AndAlso Not Double.IsNaN(TickSnapStep) AndAlso Not Double.IsInfinity(TickSnapStep)
    End Function

    ''' <summary>
    ''' Hard snap for typed values. For example, with step 5: 7.4 gives 5, 12.5 gives 15 and −12.5
    ''' gives −15, because halves round away from zero.
    ''' </summary>
    Friend Function QuantizeDisplayToTickStep(ByVal displayValue As Double) As Double
        If Not IsTicksSnapOn() Then Return displayValue
        Dim step_ As Double = TickSnapStep
        If step_ <= 0.000000000001 Then Return displayValue
        ' half-away-from-zero so negative snaps mirror positive
        Return Math.Round(displayValue / step_, MidpointRounding.AwayFromZero) * step_
    End Function

    ''' <summary>
    ''' Soft detent snapping used while dragging. Unlike QuantizeDisplayToTickStep,
    ''' which snaps hard to the nearest step, the dragged value is pulled onto the
    ''' nearest detent only when it lies within <c>TickAttractFraction</c> of a step
    ''' and left free in between, so the motion stays smooth.
    ''' With ticks off the value is returned unchanged.
    ''' </summary>
    Friend Function AttractDisplayToTickStep(ByVal displayValue As Double) As Double
        ' Soft detent. For example, with step 10 the band is 2.8: 12 pulls to 10, 14 stays 14, and
        ' 17.5 pulls to 20.
        If Not IsTicksSnapOn() Then Return displayValue
        Dim step_ As Double = TickSnapStep
        If step_ <= 0.000000000001 OrElse Double.IsNaN(displayValue) OrElse Double.IsInfinity(displayValue) Then Return displayValue
        Dim nearest As Double = Math.Round(displayValue / step_, MidpointRounding.AwayFromZero) * step_
        Dim band As Double = step_ * TickAttractFraction
        If Math.Abs(displayValue - nearest) <= band Then Return nearest
        Return displayValue
    End Function


    ''' <summary>
    ''' Soft detent snapping of an angle in radians, with the tick step in degrees.
    ''' </summary>
    Friend Function SnapAngleRadiansToTicks(ByVal radians As Double) As Double
        ' The step is in degrees, so the angle goes through degrees and back.
        Dim deg As Double = Rhino.RhinoMath.ToDegrees(radians)
        Return Rhino.RhinoMath.ToRadians(AttractDisplayToTickStep(deg))
    End Function

    ''' <summary>
    ''' Ticks on a path are counted from the rest anchor, not the curve start. For example, with
    ''' PathSlide0 = 3.2 and step 1, 5.1 → display 1.9 → 2 → 5.2.
    ''' </summary>
    Friend Function SnapSlideToTicks(ByVal slideAbs As Double) As Double
        If RestSlideCurve IsNot Nothing Then
            Dim disp As Double = slideAbs - PathSlide0
            Return ClampSlide(AttractDisplayToTickStep(disp) + PathSlide0)
        End If
        Return AttractDisplayToTickStep(slideAbs)
    End Function

    ''' <summary>
    ''' Enumerate every tick display value (k·Tv) in the closed interval
    ''' [lo, hi] for viewport tick marks.
    ''' Returns an empty list when snapping isn't on, and caps the count so a
    ''' tiny Tv over a long range can't flood the view with markers.
    ''' </summary>
    Friend Function EnumerateTickDisplayValues(ByVal lo As Double, ByVal hi As Double) As List(Of Double)
        ' Lists k·step inside [lo, hi]. For example, lo = −7, hi = 12, step 5 gives −5, 0, 5, 10.
        ' Above 256 markers, a stride thins them; for 1000 candidates the stride is 4, giving 250
        ' markers.
        Dim result As New List(Of Double)
        If Not IsTicksSnapOn() Then Return result
        Dim step_ As Double = TickSnapStep
        If step_ <= 0.000000000001 Then Return result
        If hi < lo Then
            Dim s As Double = lo : lo = hi : hi = s
        End If
        ' The 1e-9 nudges let a bound that lies exactly on a tick still count despite rounding in
        ' the division.
        Dim kMin As Long = CLng(Math.Ceiling(lo / step_ - 0.000000001))
        Dim kMax As Long = CLng(Math.Floor(hi / step_ + 0.000000001))
        If kMax < kMin Then Return result
        Const MaxMarkers As Long = 256
        If kMax - kMin + 1 > MaxMarkers Then
            Dim stride As Long = CLng(Math.Ceiling((kMax - kMin + 1) / MaxMarkers))
            If stride < 1 Then stride = 1
            Dim k As Long = kMin
            While k <= kMax
                result.Add(k * step_) : k += stride
            End While
            Return result
        End If
        For k As Long = kMin To kMax
            result.Add(k * step_)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Whether the interactive slide handle is shown.
    ''' </summary>
    Friend Function IsSlideHandleOn() As Boolean
        ' Every handle predicate also needs the handles flag and no loop closure.
        Return AllowSlide AndAlso Not GraphClosure AndAlso IsHandlesFlagOn()
    End Function

    ''' <summary>
    ''' Whether the interactive plane-Z rotate handle is shown (not in ball mode).
    ''' </summary>
    Friend Function IsRotateHandleOn() As Boolean
        ' In ball mode the ball handle replaces the rotate handle.
        Return AllowRotate AndAlso Not AllowBall AndAlso Not GraphClosure AndAlso IsHandlesFlagOn()
    End Function

    Friend Function IsBallHandleOn() As Boolean
        Return AllowBall AndAlso Not GraphClosure AndAlso IsHandlesFlagOn()
    End Function

    ''' <summary>
    ''' The size is the largest of 1 and the adjacent Links' rest handle radii, recaching a Link
    ''' whose radius still reads as about 1 while it has geometry. If it is still about 1 and a path
    ''' exists, 12% of the path length is used, then Hs is applied. For example, no Links, a path of
    ''' 50 and Hs = 2 give 12.
    ''' </summary>
    Friend Function HandleRadius() As Double
        Dim size As Double = 1.0
        For Each link As ConstraintLinkComp In AdjacentLinks()
            If link Is Nothing Then Continue For
            If link.RestHandleRadius <= 1.000000001 AndAlso link.RestGeometry.Count > 0 Then link.RecacheRestHandleRadius()
            size = Math.Max(size, link.RestHandleRadius)
        Next
        ' The path-based size is used only when no Link gave a larger size.
        If size <= 1.000000001 AndAlso RestSlideCurve IsNot Nothing Then size = Math.Max(size, SlideCurveLength() * 0.12)
        Dim hs As Double = HandleScale
        If Double.IsNaN(hs) OrElse Double.IsInfinity(hs) OrElse hs <= 0.0 Then hs = 1.0
        ' Any non-finite or tiny result falls back to 1.
        size = size * hs
        If Double.IsNaN(size) OrElse Double.IsInfinity(size) OrElse size < 0.000001 Then size = 1.0
        Return size
    End Function

    ''' <summary>
    ''' The viewport is redrawn only when the hovered handle actually changes.
    ''' </summary>
    Friend Sub SetHoverHandle(ByVal kind As ConstraintHandles.HandleKind)
        If HoverHandle <> kind Then
            HoverHandle = kind
            ViewportPreview.TryRedrawLinkedOrActiveDoc(Me)
        End If
    End Sub
    ''' <summary>
    ''' Re-pose every graph member during a handle edit, preview only (LiveDrag),
    ''' with the closure repair applied so the viewport follows the cursor.
    ''' </summary>
    Friend Sub PublishAfterHandleEdit()
        ' The graph is re-posed without closure repair, and the result is then repaired against
        ' this node. Setting LiveDrag on every member makes their solves skip input ingestion
        ' until EndHandleEdit.
        KinematicSolve.RepairClosures(SyncGraphModel.RecomputeFor(Me, False), Me)
        For Each part As GraphPartComp In CollectGraphMembers()
            part.LiveDrag = True
            Dim lk As ConstraintLinkComp = TryCast(part, ConstraintLinkComp)
            If lk IsNot Nothing Then lk.RecomputeLocalPose()
        Next
        ViewportPreview.TryRedrawLinkedOrActiveDoc(Me)
        RequestDofSliderPush()
    End Sub

    ''' <summary>
    ''' Commit a handle edit: snap limits that are close, re-pose the graph,
    ''' end the live drag and expire every member's solution.
    ''' </summary>
    Friend Sub EndHandleEdit()
        ' Limit snapping runs before the final re-pose so the committed pose uses the snapped
        ' limits.
        ConstraintHandles.SnapRotateLimitsIfClose(Me)
        ConstraintHandles.SnapBallLimitsIfClose(Me)
        KinematicSolve.RepairClosures(SyncGraphModel.RecomputeFor(Me, False), Me)
        For Each part As GraphPartComp In CollectGraphMembers()
            ' LiveDrag is cleared on all members. The others expire without recomputing, and this
            ' node expires with recompute, so a single solution pass follows.
            part.LiveDrag = False
            Dim lk As ConstraintLinkComp = TryCast(part, ConstraintLinkComp)
            If lk IsNot Nothing Then lk.RecomputeLocalPose()
            If Not Object.ReferenceEquals(part, Me) Then part.ExpireSolution(False)
        Next
        ExpireSolution(True)
        ViewportPreview.TryRedrawLinkedOrActiveDoc(Me)
        RequestDofSliderPush()
    End Sub

    ''' <summary>
    ''' Apply a typed numeric value to a handle (degrees for angles, model length
    ''' for the slide). With ticks on, the value snaps hard to the nearest step.
    ''' </summary>
    Friend Sub CommitHandleNumeric(ByVal kind As ConstraintHandles.HandleKind, ByVal value As Double)
        ' Typed values snap hard (no soft band). Rotation-like kinds are then wrapped in degrees;
        ' slide values and ball X/Y tilts are not wrapped here.
        If IsTicksSnapOn() Then value = QuantizeDisplayToTickStep(value)
        Select Case kind
            Case ConstraintHandles.HandleKind.Rotate, ConstraintHandles.HandleKind.RotateLimitMin, ConstraintHandles.HandleKind.RotateLimitMax, ConstraintHandles.HandleKind.BallZ
                value = ConstraintHandles.WrapDeg0To360(value)
        End Select
        Select Case kind
            Case ConstraintHandles.HandleKind.Slide
                SetSlideDisplayValue(value)
            Case ConstraintHandles.HandleKind.Rotate
                ' The angle goes through a degree wrap, conversion to radians, a wrap and a limit
                ' clamp.
                DofRotateZ = ClampRotate(ConstraintHandles.WrapAngleToPi(Rhino.RhinoMath.ToRadians(value)))
            Case ConstraintHandles.HandleKind.RotateLimitMin
                ' Editing a limit by value turns limits on, keeps the pair consistent through
                ' ClampLimitPairBySpan, snaps them, and re-clamps the angle.
                HasUserLimits = True : LimitsEnabled = True : LimitMin = Rhino.RhinoMath.ToRadians(value)
                ConstraintHandles.ClampLimitPairBySpan(LimitMin, LimitMax, isMinHandle:=True)
                ConstraintHandles.SnapRotateLimitsIfClose(Me)
                DofRotateZ = ClampRotate(DofRotateZ)
            Case ConstraintHandles.HandleKind.RotateLimitMax
                HasUserLimits = True : LimitsEnabled = True : LimitMax = Rhino.RhinoMath.ToRadians(value)
                ConstraintHandles.ClampLimitPairBySpan(LimitMin, LimitMax, isMinHandle:=False)
                ConstraintHandles.SnapRotateLimitsIfClose(Me)
                DofRotateZ = ClampRotate(DofRotateZ)
            Case ConstraintHandles.HandleKind.BallX
                ' Only the edited tilt is replaced; the other two are read first so
                ' SetBallTiltAngles rebuilds the same orientation around them.
                Dim ax As Double = 0.0, ay As Double = 0.0, az As Double = 0.0
                GetBallTiltAngles(ax, ay, az) : SetBallTiltAngles(Rhino.RhinoMath.ToRadians(value), ay, az)
            Case ConstraintHandles.HandleKind.BallY
                Dim ax As Double = 0.0, ay As Double = 0.0, az As Double = 0.0
                GetBallTiltAngles(ax, ay, az) : SetBallTiltAngles(ax, Rhino.RhinoMath.ToRadians(value), az)
            Case ConstraintHandles.HandleKind.BallZ
                Dim ax As Double = 0.0, ay As Double = 0.0, az As Double = 0.0
                GetBallTiltAngles(ax, ay, az) : SetBallTiltAngles(ax, ay, Rhino.RhinoMath.ToRadians(value))
            Case ConstraintHandles.HandleKind.BallXLimitMin
                HasUserBallLimitX = True : LimitsEnabled = True : LimitBallXMin = Rhino.RhinoMath.ToRadians(value)
                ConstraintHandles.ClampLimitPairBySpan(LimitBallXMin, LimitBallXMax, isMinHandle:=True)
                ConstraintHandles.SnapBallLimitsIfClose(Me)
            Case ConstraintHandles.HandleKind.BallXLimitMax
                HasUserBallLimitX = True : LimitsEnabled = True : LimitBallXMax = Rhino.RhinoMath.ToRadians(value)
                ConstraintHandles.ClampLimitPairBySpan(LimitBallXMin, LimitBallXMax, isMinHandle:=False)
                ConstraintHandles.SnapBallLimitsIfClose(Me)
            Case ConstraintHandles.HandleKind.BallYLimitMin
                HasUserBallLimitY = True : LimitsEnabled = True : LimitBallYMin = Rhino.RhinoMath.ToRadians(value)
                ConstraintHandles.ClampLimitPairBySpan(LimitBallYMin, LimitBallYMax, isMinHandle:=True)
                ConstraintHandles.SnapBallLimitsIfClose(Me)
            Case ConstraintHandles.HandleKind.BallYLimitMax
                HasUserBallLimitY = True : LimitsEnabled = True : LimitBallYMax = Rhino.RhinoMath.ToRadians(value)
                ConstraintHandles.ClampLimitPairBySpan(LimitBallYMin, LimitBallYMax, isMinHandle:=False)
                ConstraintHandles.SnapBallLimitsIfClose(Me)
            Case ConstraintHandles.HandleKind.BallZLimitMin
                HasUserBallLimitZ = True : LimitsEnabled = True : LimitBallZMin = Rhino.RhinoMath.ToRadians(value)
                ConstraintHandles.ClampLimitPairBySpan(LimitBallZMin, LimitBallZMax, isMinHandle:=True)
                ConstraintHandles.SnapBallLimitsIfClose(Me)
            Case ConstraintHandles.HandleKind.BallZLimitMax
                HasUserBallLimitZ = True : LimitsEnabled = True : LimitBallZMax = Rhino.RhinoMath.ToRadians(value)
                ConstraintHandles.ClampLimitPairBySpan(LimitBallZMin, LimitBallZMax, isMinHandle:=False)
                ConstraintHandles.SnapBallLimitsIfClose(Me)
            ' An unrecognised kind returns before the commit, so no solution is expired.
            Case Else
                Return
        End Select
        ' A final clamp and a full commit, the same as the end of a drag.
        ClampBall()
        EndHandleEdit()
    End Sub

    Friend Function SnapshotDof() As ConstraintDofSnapshot
        ' The tilt cache is filled first so the snapshot carries current tilts that DofChanged can
        ' compare.
        If AllowBall AndAlso Not _hasBallTiltCache Then
            Dim ax As Double = 0.0, ay As Double = 0.0, az As Double = 0.0
            GetBallTiltAngles(ax, ay, az)
        End If
        Return New ConstraintDofSnapshot(DofRotateZ, DofSlide, BallQ, BallTiltX, BallTiltY, BallTiltZ, _hasBallTiltCache)
    End Function

    ''' <summary>
    ''' Restores the DOFs and cache state exactly; limits and the path anchor are not part of a
    ''' snapshot.
    ''' </summary>
    Friend Sub RestoreDof(ByVal s As ConstraintDofSnapshot)
        DofRotateZ = s.RotateZ : DofSlide = s.Slide
        BallQ = s.BallQ : BallTiltX = s.BallTiltX : BallTiltY = s.BallTiltY : BallTiltZ = s.BallTiltZ
        _hasBallTiltCache = s.HasBallTiltCache
    End Sub

    ''' <summary>
    ''' Any change above 1e-12 counts. The tilts are compared only when both states have a cache,
    ''' since stale tilts mean nothing.
    ''' </summary>
    Friend Function DofChanged(ByVal before As ConstraintDofSnapshot) As Boolean
        If Math.Abs(DofRotateZ - before.RotateZ) > 0.000000000001 Then Return True
        If Math.Abs(DofSlide - before.Slide) > 0.000000000001 Then Return True
        If Not QuatNear(BallQ, before.BallQ) Then Return True
        If _hasBallTiltCache AndAlso before.HasBallTiltCache Then
            If Math.Abs(BallTiltX - before.BallTiltX) > 0.000000000001 Then Return True
            If Math.Abs(BallTiltY - before.BallTiltY) > 0.000000000001 Then Return True
            If Math.Abs(BallTiltZ - before.BallTiltZ) > 0.000000000001 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' q and −q are the same rotation, so both the sum and the difference are checked. For example,
    ''' (1,0,0,0) and (−1,0,0,0) count as near.
    ''' </summary>
    Private Shared Function QuatNear(ByVal a As Quaternion, ByVal b As Quaternion) As Boolean
        Dim same As Double = Math.Abs(a.A - b.A) + Math.Abs(a.B - b.B) + Math.Abs(a.C - b.C) + Math.Abs(a.D - b.D)
        Dim neg As Double = Math.Abs(a.A + b.A) + Math.Abs(a.B + b.B) + Math.Abs(a.C + b.C) + Math.Abs(a.D + b.D)
        Return Math.Min(same, neg) < 0.0000000001
    End Function

#End Region

#Region "Viewport drawing (motion handles)"

    Public Overrides Sub DrawViewportWires(ByVal args As IGH_PreviewArgs)

        ' The interaction state and the handle conduit are refreshed on every draw, since
        ' selection can change without a solve.
        SyncViewportInteraction()
        HandleDisplayConduit.Sync()
        ' A hidden component skips its base wires, but the glyphs below still draw when it is
        ' selected and effectively previewed.
        If Not Hidden Then
            MyBase.DrawViewportWires(args)
        End If

        ' Motion glyphs are drawn only while the component is selected and previewed.
        If ViewportPreview.IsEffectivelyPreviewed(Me) AndAlso Attributes IsNot Nothing AndAlso Attributes.Selected Then
            DrawMotionGlyphWires(args)
        End If
    End Sub

    ''' <summary>
    ''' The mesh pass draws the ball sphere and slide cylinder again, because they belong in both
    ''' passes.
    ''' </summary>
    Public Overrides Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs)
        SyncViewportInteraction()
        HandleDisplayConduit.Sync()
        If ViewportPreview.IsEffectivelyPreviewed(Me) AndAlso Attributes IsNot Nothing AndAlso Attributes.Selected Then
            DrawMotionGlyphMeshes(args)
        End If
    End Sub

    ''' <summary>
    ''' Gets the glyph origin, axis and reference X through ConstraintHandles. A slide-only node
    ''' uses the live slide origin and direction instead. It returns False when no usable frame
    ''' exists, and the caller then draws nothing.
    ''' </summary>
    Private Function GlyphFrame(ByRef origin As Point3d, ByRef axis As Vector3d, ByRef xRef As Vector3d) As Boolean
        Dim zeroPlane As Plane = ZeroDofWorldPlane()
        If Not zeroPlane.IsValid Then Return False
        axis = ConstraintHandles.RotateAxisWorld(Me, zeroPlane)
        If Not axis.Unitize() Then Return False
        origin = ConstraintHandles.RotateOriginWorld(Me, zeroPlane)
        If AllowSlide AndAlso Not AllowRotate AndAlso Not AllowBall Then
            origin = CurrentAxisOrigin
            If CurrentAxisDirection.IsValid AndAlso Not CurrentAxisDirection.IsTiny() Then
                axis = CurrentAxisDirection : axis.Unitize()
            End If
        End If
        If Not origin.IsValid Then origin = zeroPlane.Origin
        ' If the helper's reference X cannot be normalised, the zero plane's X made square to the
        ' axis is used.
        xRef = ConstraintHandles.RotateRefX(Me, zeroPlane, axis)
        If Not xRef.Unitize() Then
            xRef = zeroPlane.XAxis - axis * (zeroPlane.XAxis * axis)
            If Not xRef.Unitize() Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A fixed 32-pixel radius converted to world units at the origin. For example, 4 pixels per
    ''' unit gives 8 units. Any failure falls back to HandleRadius.
    ''' </summary>
    Private Function GlyphScreenWorldRadius(ByVal args As IGH_PreviewArgs, ByVal origin As Point3d) As Double
        Dim fallback As Double = HandleRadius()
        If args Is Nothing OrElse args.Viewport Is Nothing OrElse Not origin.IsValid Then Return fallback
        Dim pixelsPerUnit As Double = 0.0
        Try
            If Not args.Viewport.GetWorldToScreenScale(origin, pixelsPerUnit) Then Return fallback
        Catch
            Return fallback
        End Try
        If Double.IsNaN(pixelsPerUnit) OrElse Double.IsInfinity(pixelsPerUnit) OrElse pixelsPerUnit < 1.0E-12 Then Return fallback
        Dim r As Double = GlyphRadiusPx / pixelsPerUnit
        If Double.IsNaN(r) OrElse Double.IsInfinity(r) OrElse r < 1.0E-9 Then Return fallback
        Return r
    End Function


    ''' <summary>
    ''' Each glyph is drawn only while the matching interactive handle is off, so glyph and handle
    ''' never overlap.
    ''' </summary>
    Private Sub DrawMotionGlyphWires(ByVal args As IGH_PreviewArgs)
        If args Is Nothing OrElse args.Display Is Nothing Then Return
        Dim origin As Point3d = Point3d.Origin, axis As Vector3d = Vector3d.ZAxis, xRef As Vector3d = Vector3d.XAxis
        If Not GlyphFrame(origin, axis, xRef) Then Return
        Dim r As Double = GlyphScreenWorldRadius(args, origin)
        ' Rest node origin glyph
        args.Display.DrawPoint(origin, PointStyle.RoundSimple, 5, GlyphOriginCol)
        If AllowRotate AndAlso Not AllowBall AndAlso Not IsRotateHandleOn() Then
            Dim yRef As Vector3d = Vector3d.CrossProduct(axis, xRef)
            If yRef.Unitize() Then
                Dim circle As New Circle(New Plane(origin, xRef, yRef), r)
                If circle.IsValid Then
                    args.Display.DrawCircle(circle, GlyphRotateCol, 3)
                    ' The spoke marks the current hinge angle, measured from the reference X
                    ' toward its Y.
                    Dim w As Double = DofRotateZ
                    Dim dir As Vector3d = xRef * Math.Cos(w) + yRef * Math.Sin(w)
                    If dir.Unitize() Then args.Display.DrawLine(origin, origin + dir * r, GlyphRotateCol, 2)
                End If
            End If
        End If
        ' A flat sphere marks the ball pivot.
        If AllowBall AndAlso Not IsBallHandleOn() Then
            Dim ball As New Sphere(origin, r)
            If ball.IsValid Then args.Display.DrawSphere(ball, GlyphBallCol)
        End If
        If AllowSlide AndAlso Not IsSlideHandleOn() Then
            DrawSlideCylinderWires(args.Display, origin, axis, xRef, r)
        End If
    End Sub

    Private Sub DrawMotionGlyphMeshes(ByVal args As IGH_PreviewArgs)
        If args Is Nothing OrElse args.Display Is Nothing Then Return
        Dim origin As Point3d = Point3d.Origin, axis As Vector3d = Vector3d.ZAxis, xRef As Vector3d = Vector3d.XAxis
        If Not GlyphFrame(origin, axis, xRef) Then Return
        Dim r As Double = GlyphScreenWorldRadius(args, origin)
        If AllowBall AndAlso Not IsBallHandleOn() Then
            Dim ball As New Sphere(origin, r)
            If ball.IsValid Then args.Display.DrawSphere(ball, GlyphBallCol)
        End If
        If AllowSlide AndAlso Not IsSlideHandleOn() Then
            DrawSlideCylinderWires(args.Display, origin, axis, xRef, r)
        End If
    End Sub

    Private Sub DrawSlideCylinderWires(ByVal display As Rhino.Display.DisplayPipeline,
                                       ByVal origin As Point3d, ByVal axis As Vector3d,
                                       ByVal xRef As Vector3d, ByVal r As Double)
        If display Is Nothing Then Return
        Dim center As Point3d = CurrentAxisOrigin
        Dim direction As Vector3d = CurrentAxisDirection
        If Not center.IsValid OrElse Not direction.Unitize() Then
            center = origin
            direction = axis
            If Not direction.Unitize() Then Return
        End If
        ' The cylinder's cross-section axes come from world Y or X crossed with the direction,
        ' falling back to xRef.
        Dim yRef As Vector3d = Vector3d.CrossProduct(Vector3d.YAxis, direction)
        If Not yRef.Unitize() Then yRef = Vector3d.CrossProduct(Vector3d.XAxis, direction)
        If Not yRef.Unitize() Then yRef = xRef
        If Not yRef.Unitize() Then Return
        Dim zRef As Vector3d = Vector3d.CrossProduct(direction, yRef)
        If Not zRef.Unitize() Then Return
        Dim radius As Double = r * 0.55
        Dim halfLength As Double = r * 2.4 * 0.5
        Dim lower As New Plane(center - direction * halfLength, yRef, zRef)
        Dim upper As New Plane(center + direction * halfLength, yRef, zRef)
        Dim lowerCircle As New Circle(lower, radius)
        Dim upperCircle As New Circle(upper, radius)
        If lowerCircle.IsValid Then display.DrawCircle(lowerCircle, GlyphSlideCol, 2)
        If upperCircle.IsValid Then display.DrawCircle(upperCircle, GlyphSlideCol, 2)
        For i As Integer = 0 To 7
            Dim w As Double = 2 * Math.PI * (i / 8.0)
            Dim dir As Vector3d = yRef * Math.Cos(w) + zRef * Math.Sin(w)
            If dir.Unitize() Then
                display.DrawLine(center - direction * halfLength + dir * radius,
                                 center + direction * halfLength + dir * radius,
                                 GlyphSlideCol, 1)
            End If
        Next
        display.DrawLine(center - direction * (halfLength * 1.1), center + direction * (halfLength * 1.1), GlyphSlideCol, 2)
    End Sub

    ''' <summary>
    ''' ARGB colours; the first value is alpha, so the glyphs are slightly translucent.
    ''' </summary>
    Private Shared ReadOnly GlyphRotateCol As System.Drawing.Color = System.Drawing.Color.FromArgb(230, 255, 150, 35)
    Private Shared ReadOnly GlyphBallCol As System.Drawing.Color = System.Drawing.Color.FromArgb(210, 220, 55, 200)
    Private Shared ReadOnly GlyphSlideCol As System.Drawing.Color = System.Drawing.Color.FromArgb(220, 35, 200, 210)
    Private Shared ReadOnly GlyphOriginCol As System.Drawing.Color = System.Drawing.Color.FromArgb(240, 255, 255, 255)

#End Region

#Region "Dof slider two-way sync (Grasshopper number sliders)"
    ' Up to four Grasshopper number sliders can be linked to a Node's DOFs
    ' (X / Y / Z / S for ball Nodes, A / S otherwise). Dragging a linked slider
    ' drives the DOF; handle drags, menu edits and typed values push the DOF
    ' back to the sliders on the next idle.

    ''' <summary>Set while a relink of the stored slider links is scheduled for the next idle
    ''' (after the document is loaded or opened, when the sliders can be resolved).</summary>
    Private _dofSliderRelinkArmed As Boolean = False

    ''' <summary>
    ''' Subscribes to sliders that can already be found, and schedules an idle relink in case linked
    ''' sliders are not yet in the document.
    ''' </summary>
    Public Overrides Sub AddedToDocument(ByVal document As GH_Document)
        MyBase.AddedToDocument(document)
        EnsureDofSliderSubscriptions()
        RequestDofSliderRelink()
    End Sub

    Public Overrides Sub DocumentContextChanged(ByVal document As GH_Document, ByVal context As GH_DocumentContext)
        MyBase.DocumentContextChanged(document, context)
        ' Opening or loading the document schedules a relink, since stored slider GUIDs can only
        ' be resolved once the objects exist.
        If context = GH_DocumentContext.Open OrElse context = GH_DocumentContext.Loaded Then
            RequestDofSliderRelink()
        End If
    End Sub

    ''' <summary>
    ''' One-shot idle handler: the flag prevents adding the handler twice, and there is nothing to
    ''' do without links.
    ''' </summary>
    Private Sub RequestDofSliderRelink()
        If _dofSliderRelinkArmed OrElse Not HasDofSliderLinks() Then Return
        _dofSliderRelinkArmed = True
        AddHandler Rhino.RhinoApp.Idle, AddressOf OnIdleDofSliderRelink
    End Sub

    Private Sub OnIdleDofSliderRelink(ByVal sender As Object, ByVal e As EventArgs)
        ' The handler removes itself first, so each request runs exactly once.
        RemoveHandler Rhino.RhinoApp.Idle, AddressOf OnIdleDofSliderRelink
        _dofSliderRelinkArmed = False
        EnsureDofSliderSubscriptions()
        RequestDofSliderPush()
        Try
            Dim cv = Instances.ActiveCanvas
            If cv IsNot Nothing Then cv.Invalidate()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Pending idle handlers are detached so none fires for a component that has left the document,
    ''' then all slider events are released.
    ''' </summary>
    Public Overrides Sub RemovedFromDocument(ByVal document As GH_Document)
        Try
            If _pendingDofSliderPush Then
                RemoveHandler Rhino.RhinoApp.Idle, AddressOf OnIdleDofSliderPush
                _pendingDofSliderPush = False
            End If
            If _dofSliderSettleArmed Then
                RemoveHandler Rhino.RhinoApp.Idle, AddressOf OnIdleDofSliderSettle
                _dofSliderSettleArmed = False
            End If
            If _dofSliderRelinkArmed Then
                RemoveHandler Rhino.RhinoApp.Idle, AddressOf OnIdleDofSliderRelink
                _dofSliderRelinkArmed = False
            End If
        Catch
        End Try
        UnsubscribeAllDofSliders()
        MyBase.RemovedFromDocument(document)
    End Sub

    ''' <summary>
    ''' Ball nodes have 3 channels, or 4 with slide; other nodes have one each for rotation and
    ''' slide, never fewer than 1.
    ''' </summary>
    Friend Function ActiveDofSliderChannelCount() As Integer

        ' Ball joint channels: X, Y and Z rotation, plus slide when sliding is on.
        If AllowBall Then Return If(AllowSlide, 4, 3)

        ' Rotate and / or slide: one channel each, at least one.
        Dim n As Integer = 0
        If AllowRotate Then n += 1
        If AllowSlide Then n += 1
        Return Math.Max(1, n)
    End Function

    ''' <summary>Short channel label letter.</summary>
    Friend Function DofSliderChannelLabel(ByVal channel As Integer) As String
        ' The labels follow the same channel order as GetDofDisplayValue. For example, a
        ' slide-only node labels channel 0 "S".
        If channel < 0 Then Return ""
        If AllowBall Then
            Select Case channel
                Case 0 : Return "X"
                Case 1 : Return "Y"
                Case 2 : Return "Z"
                Case 3 : Return If(AllowSlide, "S", "")
                Case Else : Return ""
            End Select
        End If
        ' Rotate and/or slide mode
        Dim labels As New List(Of String)
        If AllowRotate Then labels.Add("A")
        If AllowSlide Then labels.Add("S")
        If labels.Count = 0 Then labels.Add("A")
        If channel >= labels.Count Then Return ""
        Return labels(channel)
    End Function

    ''' <summary>True when at least one Grasshopper number slider is linked to this
    ''' Node.</summary>
    Friend Function HasDofSliderLinks() As Boolean
        Return DofSliderLinks IsNot Nothing AndAlso DofSliderLinks.Count > 0
    End Function

    ''' <summary>Resolve a stored slider instance GUID to a live number slider in
    ''' this component's document; Nothing when the ID is missing or stale.</summary>
    Friend Function TryGetDofNumberSlider(ByVal id As Guid) As GH_NumberSlider
        ' An empty GUID, or a node that is not in a document, returns Nothing. A GUID that does
        ' not resolve to a number slider also returns Nothing.
        If id = Guid.Empty Then Return Nothing
        Dim doc As GH_Document = OnPingDocument()
        If doc Is Nothing Then Return Nothing
        Return TryCast(doc.FindObject(id, True), GH_NumberSlider)
    End Function

    ''' <summary>
    ''' Links the slider if it is not linked, or unlinks it if it is. An undo record is taken either
    ''' way. A fifth link is refused silently after the record.
    ''' </summary>
    Friend Sub ToggleDofSliderSync(ByVal ns As GH_NumberSlider)
        If ns Is Nothing Then Return
        Dim id As Guid = ns.InstanceGuid
        If id = Guid.Empty Then Return
        If DofSliderLinks Is Nothing Then DofSliderLinks = New List(Of Guid)()
        RecordUndoEvent("Node Slider Sync")
        If DofSliderLinks.Contains(id) Then
            DofSliderLinks.Remove(id)
            UnsubscribeDofSlider(ns)
        Else
            If DofSliderLinks.Count >= MaxDofSliderLinks Then Return
            ' A new link takes the next channel index. The current value is pushed only if that
            ' index is a live channel; for example, on a ball node without slide, a fourth link
            ' gets no push.
            DofSliderLinks.Add(id)
            SubscribeDofSlider(ns)
            ' Push the current DOF value to a slider that was linked to a live channel.
            If DofSliderLinks.Count - 1 < ActiveDofSliderChannelCount() Then
                RequestDofSliderPush()
            End If
        End If
        EnsureDofSliderSubscriptions()
        Try
            Dim cv = Instances.ActiveCanvas
            If cv IsNot Nothing Then cv.Invalidate()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Events are released before the list is cleared, since the unsubscribe needs the IDs.
    ''' </summary>
    Friend Sub ClearAllDofSliderLinks()
        UnsubscribeAllDofSliders()
        If DofSliderLinks IsNot Nothing Then DofSliderLinks.Clear()
    End Sub

    ''' <summary>
    ''' Channel mapping: ball nodes use 0–2 for X/Y/Z in wrapped degrees and 3 for slide; other
    ''' nodes number rotation first, then slide. Unused channels read 0.
    ''' </summary>
    Friend Function GetDofDisplayValue(ByVal channel As Integer) As Double
        If AllowBall Then
            If channel = 3 AndAlso AllowSlide Then Return SlideDisplayValue()
            Dim rx As Double = 0.0, ry As Double = 0.0, rz As Double = 0.0
            GetBallTiltAngles(rx, ry, rz)
            Select Case channel
                Case 0 : Return ConstraintHandles.WrapDeg0To360(Rhino.RhinoMath.ToDegrees(rx))
                Case 1 : Return ConstraintHandles.WrapDeg0To360(Rhino.RhinoMath.ToDegrees(ry))
                Case 2 : Return ConstraintHandles.WrapDeg0To360(Rhino.RhinoMath.ToDegrees(rz))
                Case Else : Return 0.0
            End Select
        End If

        Dim idx As Integer = 0
        If AllowRotate Then
            If channel = idx Then Return ConstraintHandles.WrapDeg0To360(Rhino.RhinoMath.ToDegrees(DofRotateZ))
            idx += 1
        End If
        If AllowSlide AndAlso channel = idx Then Return SlideDisplayValue()
        Return 0.0
    End Function

    Friend Sub SetDofDisplayValue(ByVal channel As Integer, ByVal displayValue As Double)
        ' Non-finite slider values are ignored, so the DOFs never become NaN.
        If Double.IsNaN(displayValue) OrElse Double.IsInfinity(displayValue) Then Return

        If AllowBall Then
            If channel = 3 AndAlso AllowSlide Then
                SetSlideDisplayValue(displayValue)
                Return
            End If
            Dim rx As Double = 0.0, ry As Double = 0.0, rz As Double = 0.0
            GetBallTiltAngles(rx, ry, rz)
            ' The value is converted from degrees, wrapped, and set as one tilt; SetBallTiltAngles
            ' and the ClampBall below apply the axis limits.
            Dim rw As Double = ConstraintHandles.WrapAngleToPi(Rhino.RhinoMath.ToRadians(displayValue))
            Select Case channel
                Case 0 : SetBallTiltAngles(rw, ry, rz)
                Case 1 : SetBallTiltAngles(rx, rw, rz)
                Case 2 : SetBallTiltAngles(rx, ry, rw)
            End Select
            ClampBall()
            Return
        End If

        ' The same ordering as GetDofDisplayValue, so a slider's channel index means the same in
        ' both directions.
        Dim idx As Integer = 0
        If AllowRotate Then
            If channel = idx Then
                DofRotateZ = ClampRotate(ConstraintHandles.WrapAngleToPi(Rhino.RhinoMath.ToRadians(displayValue)))
                Return
            End If
            idx += 1
        End If
        If AllowSlide AndAlso channel = idx Then SetSlideDisplayValue(displayValue)
    End Sub

    Friend Sub PushAllActiveDofSliders()
        ' Pushes only channels that are both live and linked, up to the smaller of the two counts.
        If _applyingDofSliderSync Then Return
        For ch As Integer = 0 To Math.Min(ActiveDofSliderChannelCount(), If(DofSliderLinks Is Nothing, 0, DofSliderLinks.Count)) - 1
            PushDofSliderChannel(ch)
        Next
    End Sub

    ''' <summary>Schedule one coalesced push of the DOF values to the linked sliders
    ''' on the next idle, outside any running solution.</summary>
    Friend Sub RequestDofSliderPush()
        ' Pushes are coalesced to one per idle. They are skipped while a sync is being applied (it
        ' would echo) and when there are no links.
        If _applyingDofSliderSync OrElse Not HasDofSliderLinks() OrElse _pendingDofSliderPush Then Return
        _pendingDofSliderPush = True
        AddHandler Rhino.RhinoApp.Idle, AddressOf OnIdleDofSliderPush
    End Sub

    Private Sub OnIdleDofSliderPush(ByVal sender As Object, ByVal e As EventArgs)
        ' The handler is detached first; the push is dropped while a slider drag is live, since
        ' that slider is the source.
        RemoveHandler Rhino.RhinoApp.Idle, AddressOf OnIdleDofSliderPush
        _pendingDofSliderPush = False
        If _applyingDofSliderSync OrElse _dofSliderLive Then Return
        PushAllActiveDofSliders()
    End Sub

    Private Sub PushDofSliderChannel(ByVal channel As Integer)
        ' A link whose index is beyond the live channels is never written.
        If _applyingDofSliderSync OrElse DofSliderLinks Is Nothing OrElse channel < 0 OrElse channel >= DofSliderLinks.Count OrElse channel >= ActiveDofSliderChannelCount() Then Return
        Dim ns As GH_NumberSlider = TryGetDofNumberSlider(DofSliderLinks(channel))
        If ns Is Nothing Then Return

        Dim v As Double = GetDofDisplayValue(channel)
        ' The guard makes the slider's own ValueChanged during SetSliderValue return at once. The
        ' recorded value also lets PullFromDofSlider ignore later echoes.
        _applyingDofSliderSync = True
        Try
            ns.SetSliderValue(New Decimal(v))
            _lastPulledDofSliderValue(ns.InstanceGuid) = v
        Catch
        Finally
            _applyingDofSliderSync = False
        End Try
    End Sub

    ''' <summary>Subscribe to the events of every linked slider that exists and
    ''' unsubscribe from sliders that are no longer linked or no longer exist.</summary>
    Friend Sub EnsureDofSliderSubscriptions()
        ' Compares the live, linked sliders with the current subscriptions: it unsubscribes IDs
        ' that are gone or unlinked and subscribes new ones. For a deleted slider, only the ID is
        ' dropped.
        Dim doc As GH_Document = OnPingDocument()
        Dim live As New HashSet(Of Guid)()
        If doc IsNot Nothing AndAlso DofSliderLinks IsNot Nothing Then
            For Each id As Guid In DofSliderLinks
                If TypeOf doc.FindObject(id, True) Is GH_NumberSlider Then live.Add(id)
            Next
        End If

        For Each id As Guid In _subscribedDofSliderIds.ToArray()
            If live.Contains(id) Then Continue For
            Dim ns As GH_NumberSlider = If(doc IsNot Nothing, TryCast(doc.FindObject(id, True), GH_NumberSlider), Nothing)
            UnsubscribeDofSlider(ns, id)
        Next
        For Each id As Guid In live
            If Not _subscribedDofSliderIds.Contains(id) Then
                Dim ns As GH_NumberSlider = TryCast(doc.FindObject(id, True), GH_NumberSlider)
                SubscribeDofSlider(ns)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Subscribes at most once per ID. ValueChanged covers drags, and SolutionExpired covers other
    ''' value changes.
    ''' </summary>
    Private Sub SubscribeDofSlider(ByVal ns As GH_NumberSlider)
        If ns Is Nothing Then Return
        Dim id As Guid = ns.InstanceGuid
        If id = Guid.Empty OrElse _subscribedDofSliderIds.Contains(id) Then Return
        If ns.Slider IsNot Nothing Then AddHandler ns.Slider.ValueChanged, AddressOf OnLinkedDofSliderValueChanged
        AddHandler ns.SolutionExpired, AddressOf OnLinkedDofSliderSolutionExpired
        _subscribedDofSliderIds.Add(id)
    End Sub

    ''' <summary>
    ''' knownId lets a deleted slider's ID be dropped when no object can be found. The last-value
    ''' record is removed so a relinked slider pulls fresh.
    ''' </summary>
    Private Sub UnsubscribeDofSlider(ByVal ns As GH_NumberSlider, Optional ByVal knownId As Guid = Nothing)
        Dim id As Guid = Guid.Empty
        If ns IsNot Nothing Then
            id = ns.InstanceGuid
        ElseIf knownId <> Guid.Empty Then
            id = knownId
        End If
        If id = Guid.Empty OrElse Not _subscribedDofSliderIds.Remove(id) Then Return
        If ns IsNot Nothing Then
            Try
                If ns.Slider IsNot Nothing Then RemoveHandler ns.Slider.ValueChanged, AddressOf OnLinkedDofSliderValueChanged
            Catch
            End Try
            Try
                RemoveHandler ns.SolutionExpired, AddressOf OnLinkedDofSliderSolutionExpired
            Catch
            End Try
        End If
        _lastPulledDofSliderValue.Remove(id)
    End Sub

    ''' <summary>
    ''' The set is cleared at the end in case an ID was not in it when UnsubscribeDofSlider ran.
    ''' </summary>
    Private Sub UnsubscribeAllDofSliders()
        Dim doc As GH_Document = OnPingDocument()
        For Each id As Guid In _subscribedDofSliderIds.ToArray()
            UnsubscribeDofSlider(If(doc IsNot Nothing, TryCast(doc.FindObject(id, True), GH_NumberSlider), Nothing), id)
        Next
        _subscribedDofSliderIds.Clear()
    End Sub

    ''' <summary>
    ''' The channel is the slider's position in DofSliderLinks; −1 means not linked.
    ''' </summary>
    Private Function FindDofSliderChannel(ByVal ns As GH_NumberSlider) As Integer
        If ns Is Nothing OrElse DofSliderLinks Is Nothing Then Return -1
        Return DofSliderLinks.IndexOf(ns.InstanceGuid)
    End Function

    ''' <summary>
    ''' ValueChanged reports the inner slider control, so it is matched by reference back to its
    ''' number slider among the subscribed ones.
    ''' </summary>
    Private Function FindSubscribedDofSliderByBase(ByVal slider As GH_SliderBase) As GH_NumberSlider
        If slider Is Nothing Then Return Nothing
        Dim doc As GH_Document = OnPingDocument()
        If doc Is Nothing Then Return Nothing
        For Each id As Guid In _subscribedDofSliderIds
            Dim ns As GH_NumberSlider = TryCast(doc.FindObject(id, True), GH_NumberSlider)
            If ns IsNot Nothing AndAlso ns.Slider IsNot Nothing AndAlso ReferenceEquals(ns.Slider, slider) Then
                Return ns
            End If
        Next
        Return Nothing
    End Function

    Private Sub OnLinkedDofSliderValueChanged(ByVal sender As Object, ByVal e As GH_SliderEventArgs)
        ' Events raised by this node's own pushes are ignored.
        If _applyingDofSliderSync Then Return
        Dim slider As GH_SliderBase = Nothing
        If e IsNot Nothing Then slider = e.Slider
        If slider Is Nothing Then slider = TryCast(sender, GH_SliderBase)
        Dim ns As GH_NumberSlider = FindSubscribedDofSliderByBase(slider)
        If ns IsNot Nothing Then PullFromDofSlider(ns)
    End Sub

    ''' <summary>
    ''' Expiry events are ignored during a live drag (ValueChanged handles those) and while the
    ''' document is in its process step, so DOFs are not changed mid-solution.
    ''' </summary>
    Private Sub OnLinkedDofSliderSolutionExpired(ByVal sender As IGH_DocumentObject, ByVal e As GH_SolutionExpiredEventArgs)
        If _applyingDofSliderSync OrElse _dofSliderLive Then Return
        Dim doc As GH_Document = OnPingDocument()
        If doc IsNot Nothing AndAlso doc.SolutionState = GH_ProcessStep.Process Then Return
        Dim ns As GH_NumberSlider = TryCast(sender, GH_NumberSlider)
        If ns IsNot Nothing Then PullFromDofSlider(ns)
    End Sub

    ''' <summary>Drive this Node's DOF from a changed linked slider. A value equal to
    ''' the last pushed or pulled one is ignored, so the Node's own pushes do not
    ''' drive it again.</summary>
    Private Sub PullFromDofSlider(ByVal ns As GH_NumberSlider)
        ' Drives one channel from a slider. Channels beyond the live count are ignored, as is a
        ' value equal to the last one exchanged. For example, after pushing 45, the echo of 45 is
        ' ignored and a drag to 46 is applied.
        If _applyingDofSliderSync OrElse ns Is Nothing Then Return
        Dim ch As Integer = FindDofSliderChannel(ns)
        If ch < 0 OrElse ch >= ActiveDofSliderChannelCount() Then Return
        Dim v As Double = 0.0
        Try
            v = Convert.ToDouble(ns.CurrentValue)
        Catch
            Return
        End Try

        Dim lastPush As Double
        If _lastPulledDofSliderValue.TryGetValue(ns.InstanceGuid, lastPush) AndAlso
           Math.Abs(lastPush - v) < 1.0E-12 Then Return
        _lastPulledDofSliderValue(ns.InstanceGuid) = v
        _applyingDofSliderSync = True
        ' Marks a drag in progress; this blocks idle pushes and expiry pulls until the settle
        ' handler commits.
        _dofSliderLive = True
        Try
            ' The value is applied as a preview and the graph is re-posed; the commit waits for
            ' the settle.
            SetDofDisplayValue(ch, v)
            PublishAfterHandleEdit()
        Finally
            _applyingDofSliderSync = False
        End Try
        ArmDofSliderSettle()
    End Sub

    ''' <summary>Schedule the idle settle that ends the slider edit once the slider is quiet.</summary>
    Private Sub ArmDofSliderSettle()
        ' At most one settle handler is pending at a time.
        If _dofSliderSettleArmed Then Return
        _dofSliderSettleArmed = True
        AddHandler Rhino.RhinoApp.Idle, AddressOf OnIdleDofSliderSettle
    End Sub

    Private Sub OnIdleDofSliderSettle(ByVal sender As Object, ByVal e As EventArgs)
        ' Two-phase settle: a pull since the last idle clears the flag and re-arms, so
        ' EndHandleEdit runs only after a full idle with no new slider movement.
        RemoveHandler Rhino.RhinoApp.Idle, AddressOf OnIdleDofSliderSettle
        _dofSliderSettleArmed = False
        If _dofSliderLive Then
            _dofSliderLive = False
            ArmDofSliderSettle()
            Return
        End If
        EndHandleEdit()
    End Sub

#End Region

#Region "Serialization"

    ''' <summary>
    ''' Keys carry a CN_ prefix. The ball orientation is stored as four quaternion doubles. The tilt
    ''' cache, rest plane, path curve and path frame are not saved; they come back from the inputs
    ''' and lazy seeding.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        Dim result = MyBase.Write(writer)
        writer.SetBoolean("CN_AllowRotate", AllowRotate)
        writer.SetBoolean("CN_AllowSlide", AllowSlide)
        writer.SetBoolean("CN_AllowBall", AllowBall)
        writer.SetBoolean("CN_OrientToCurve", OrientToCurve)

        writer.SetBoolean("CN_DrawHandles", DrawHandles)
        writer.SetDouble("CN_DofRotateZ", DofRotateZ)
        writer.SetDouble("CN_DofSlide", DofSlide)
        writer.SetDouble("CN_BallA", BallQ.A)
        writer.SetDouble("CN_BallB", BallQ.B)
        writer.SetDouble("CN_BallC", BallQ.C)
        writer.SetDouble("CN_BallD", BallQ.D)
        writer.SetBoolean("CN_HasUserLimits", HasUserLimits)
        writer.SetDouble("CN_LimitMin", LimitMin)
        writer.SetDouble("CN_LimitMax", LimitMax)
        writer.SetBoolean("CN_LimitsEnabled", LimitsEnabled)
        writer.SetBoolean("CN_HasBallLimX", HasUserBallLimitX)
        writer.SetBoolean("CN_HasBallLimY", HasUserBallLimitY)
        writer.SetBoolean("CN_HasBallLimZ", HasUserBallLimitZ)
        writer.SetDouble("CN_BallLimXMin", LimitBallXMin)
        writer.SetDouble("CN_BallLimXMax", LimitBallXMax)
        writer.SetDouble("CN_BallLimYMin", LimitBallYMin)
        writer.SetDouble("CN_BallLimYMax", LimitBallYMax)
        writer.SetDouble("CN_BallLimZMin", LimitBallZMin)
        writer.SetDouble("CN_BallLimZMax", LimitBallZMax)
        writer.SetBoolean("CN_HasPathRestSeeded", HasPathRestSeeded)
        writer.SetDouble("CN_PathSlide0", PathSlide0)

        ' Slider links are saved as an indexed GUID list, with the count stored first.
        Dim sliderCount As Integer = If(DofSliderLinks Is Nothing, 0, DofSliderLinks.Count)
        writer.SetInt32("CN_DofSliderCount", sliderCount)
        For i As Integer = 0 To sliderCount - 1
            writer.SetGuid("CN_DofSlider", i, DofSliderLinks(i))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Restores the saved fields. The ball quaternion is used only when all four parts are present,
    ''' and an invalid one becomes identity. The mode invariants are reapplied and the tilt cache is
    ''' invalidated. Slider links are stored here and resolved later by the relink.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        Dim result = MyBase.Read(reader)
        reader.TryGetBoolean("CN_AllowRotate", AllowRotate)
        reader.TryGetBoolean("CN_AllowSlide", AllowSlide)
        reader.TryGetBoolean("CN_AllowBall", AllowBall)
        ' The invariants are reapplied right after reading the mode: ball excludes rotation, and
        ' at least one motion stays on.
        If AllowBall Then AllowRotate = False
        EnsureAtLeastOneMotion()
        reader.TryGetBoolean("CN_OrientToCurve", OrientToCurve)

        reader.TryGetBoolean("CN_DrawHandles", DrawHandles)
        reader.TryGetDouble("CN_DofRotateZ", DofRotateZ)
        reader.TryGetDouble("CN_DofSlide", DofSlide)
        Dim ba As Double = 1.0, bb As Double = 0.0, bc As Double = 0.0, bd As Double = 0.0
        If reader.TryGetDouble("CN_BallA", ba) AndAlso
           reader.TryGetDouble("CN_BallB", bb) AndAlso
           reader.TryGetDouble("CN_BallC", bc) AndAlso
           reader.TryGetDouble("CN_BallD", bd) Then
            BallQ = New Quaternion(ba, bb, bc, bd)
            If Not BallQ.IsValid Then BallQ = Quaternion.Identity
        End If
        ' The cache is stale until GetBallTiltAngles extracts tilts from the loaded quaternion.
        _hasBallTiltCache = False
        reader.TryGetBoolean("CN_HasUserLimits", HasUserLimits)
        reader.TryGetDouble("CN_LimitMin", LimitMin)
        reader.TryGetDouble("CN_LimitMax", LimitMax)
        reader.TryGetBoolean("CN_LimitsEnabled", LimitsEnabled)
        reader.TryGetBoolean("CN_HasBallLimX", HasUserBallLimitX)
        reader.TryGetBoolean("CN_HasBallLimY", HasUserBallLimitY)
        reader.TryGetBoolean("CN_HasBallLimZ", HasUserBallLimitZ)
        reader.TryGetDouble("CN_BallLimXMin", LimitBallXMin)
        reader.TryGetDouble("CN_BallLimXMax", LimitBallXMax)
        reader.TryGetDouble("CN_BallLimYMin", LimitBallYMin)
        reader.TryGetDouble("CN_BallLimYMax", LimitBallYMax)
        reader.TryGetDouble("CN_BallLimZMin", LimitBallZMin)
        reader.TryGetDouble("CN_BallLimZMax", LimitBallZMax)
        reader.TryGetBoolean("CN_HasPathRestSeeded", HasPathRestSeeded)
        reader.TryGetDouble("CN_PathSlide0", PathSlide0)
        If DofSliderLinks Is Nothing Then DofSliderLinks = New List(Of Guid)()
        DofSliderLinks.Clear()
        Dim sliderCount As Integer = 0
        If reader.TryGetInt32("CN_DofSliderCount", sliderCount) AndAlso sliderCount > 0 Then
            For i As Integer = 0 To sliderCount - 1
                Dim sid As Guid = Guid.Empty
                ' If the indexed item is absent, a key with the index appended to its name is
                ' tried; empty GUIDs are skipped.
                If Not reader.TryGetGuid("CN_DofSlider", i, sid) Then
                    reader.TryGetGuid("CN_DofSlider_" & i.ToString(), sid)
                End If
                If sid <> Guid.Empty Then DofSliderLinks.Add(sid)
            Next
        End If
        Return result
    End Function

#End Region
End Class
