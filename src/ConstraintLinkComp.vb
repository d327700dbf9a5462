' Turns input geometry into one rigid body of a shared constraint graph and outputs that body's
' posed geometry and world transform. On each solve it captures the input as rest geometry
' (skipped while a live drag is in progress) and asks SyncGraphModel to recompute the pose for
' this component. It then rebuilds CurrentGeometry from RestGeometry through CurrentXform. For
' output it prefers transformed copies of the original input goos and falls back to duplicates of
' CurrentGeometry. During a live drag the viewport draws CurrentGeometry directly instead of the
' base preview. The context-menu handlers change graph-wide state, record an undo event first, and
' expire the graph solutions afterwards.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Windows.Forms

''' <summary>
''' A rigid body of the constraint graph. <see cref="RestGeometry"/> is rest-pose geometry collected from the input
''' geometry parameter. After <see cref="SyncGraphModel.RecomputeFor"/>, <see cref="CurrentGeometry"/> holds the geometry
''' posed by <see cref="CurrentXform"/>.
''' </summary>
Public Class ConstraintLinkComp
    Inherits GraphPartComp

    ' ── Per-link pose pipeline ──────────────────────────────────────────────
    Friend RestGeometry As New List(Of GeometryBase)()
    ''' <summary>
    ''' Holds one duplicated goo per input item that resolves to geometric goo, while RestGeometry
    ''' can hold several entries per item because groups are expanded, so the two lists are not
    ''' index-aligned.
    ''' </summary>
    Friend RestSourceGoos As New List(Of IGH_GeometricGoo)()
    ''' <summary>
    ''' Rebuilt from scratch by RecomputeLocalPose on every solve, and used for the fallback output
    ''' and for live-drag drawing.
    ''' </summary>
    Friend CurrentGeometry As New List(Of GeometryBase)()
    ''' <summary>
    ''' Written by RecacheRestHandleRadius, which never stores a value below 1.0.
    ''' </summary>
    Friend RestHandleRadius As Double = 1.0
    ''' <summary>
    ''' Applied both to RestGeometry, producing CurrentGeometry, and to RestSourceGoos, producing
    ''' the goo output.
    ''' </summary>
    Friend CurrentXform As Transform = Transform.Identity
    ''' <summary>
    ''' Stored in body-local coordinates and drawn only when HasTipLocal is set, after being moved
    ''' into world space by CurrentXform.
    ''' </summary>
    Friend TipLocal As Point3d = Point3d.Origin
    Friend HasTipLocal As Boolean = False

    ''' <summary>
    ''' Shared by all instances and loaded on first access to Icon.
    ''' </summary>
    Private Shared _linkIcon As System.Drawing.Bitmap = Nothing

    Public Sub New()
        MyBase.New(
            "Constraint Link",
            "Link",
            "A rigid body: rest-pose geometry that moves with the constraint graph. Connect its canvas grips to Nodes (joints) or to other Links (rigid weld). Drag the geometry in the viewport to pose the chain.")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            ' Grasshopper uses this value to identify the component type in saved definitions, so
            ' changing it breaks loading of existing files.
            Return New Guid("3a7d2c91-6b1e-4f5a-8c2d-91e4b7a0c111")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            If _linkIcon Is Nothing Then _linkIcon = GraphPartComp.LoadEmbeddedIcon("GHConstrains.LinkIcon.png")
            Return _linkIcon
        End Get
    End Property

#Region "Parameters"

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddGeometryParameter("Geometry", "G", "Rest-pose geometry of this body.", GH_ParamAccess.list)
        ' With the input optional, an unconnected input yields an empty list, and the component
        ' still solves using whatever rest geometry it already holds.
        pManager.Param(0).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.AddGeometryParameter("Geometry", "G", "Posed geometry.", GH_ParamAccess.list)
        pManager.AddTransformParameter("Transform", "X", "World body transform for downstream GH.", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        SyncViewportInteraction()

        ' ── 1. Geometry ingestion (param rest pose) ──
        If Not LiveDrag Then
            ' Reading is skipped during a live drag, so the rest pose stays fixed while the chain
            ' is being posed.
            Dim inputGoos As New List(Of IGH_Goo)()
            DA.GetDataList(0, inputGoos)
            ' An empty input leaves the previously captured rest geometry in place rather than
            ' clearing it.
            If inputGoos.Count > 0 Then IngestGeometryGoos(inputGoos)
        End If

        ' ── 2. Pose propagation — base chain → rest poses → CurrentXform ──
        SyncGraphModel.RecomputeFor(Me, WantAutoRepairClosures())
        ConsumeClosureRepairSuppress()

        ' ── 3. CurrentGeometry ← RestGeometry transformed by CurrentXform ──
        RecomputeLocalPose()

        ' ── 4. Geometry output — transformed source goos, else duplicates of CurrentGeometry ──
        Dim transformedOut = BuildTransformedOutputGoos()
        ' The list is non-empty only when at least one input item resolved to geometric goo and
        ' could be duplicated.
        If transformedOut.Count > 0 Then
            DA.SetDataList(0, transformedOut)
        Else
            ' Duplicates are emitted so that downstream components never hold the same instances
            ' that live-drag drawing reads from CurrentGeometry.
            Dim mirrored As New List(Of GeometryBase)()
            For Each g In CurrentGeometry
                If g Is Nothing Then Continue For
                mirrored.Add(g.Duplicate())
            Next
            DA.SetDataList(0, mirrored)
        End If

        ' ── 5. Transform output — CurrentXform from the graph solve ──
        DA.SetData(1, New GH_Transform(CurrentXform))
        SyncViewportInteraction()
    End Sub

#End Region

#Region "UI — Component context menu"

    Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As ToolStripDropDown)
        MyBase.AppendAdditionalComponentMenuItems(menu)

        Menu_AppendSeparator(menu)

        ' The last two arguments are the enabled and checked states, so the check mark reflects
        ' the current SyncLeader value.
        Dim itemLeader = Menu_AppendItem(menu, "Base (fixed)",
                                         AddressOf Menu_ToggleLeader, True, SyncLeader)
        itemLeader.ToolTipText = "Fixed base of the kinematic chain when no Node grounds the graph. Only one base per graph."

        Dim itemLock = Menu_AppendItem(menu, "Lock unselected",
                                       AddressOf Menu_LockUnselected, True, LockUnselected)
        itemLock.ToolTipText = "When on, viewport dragging works only while this component is selected on the canvas."

        Menu_AppendSeparator(menu)

        Dim itemClearCache = Menu_AppendItem(menu, "Clear cache",
                                         AddressOf Menu_ClearCache, True)
        itemClearCache.ToolTipText = "Reset stored DOFs (angle / slide / ball) for every Node in this synced graph."

        ' The item is disabled when the Link has no edges, since there is nothing to remove.
        Dim itemClearConnections = Menu_AppendItem(menu, "Clear connections",
                                         AddressOf Menu_ClearConnections, Edges.Count > 0)
        itemClearConnections.ToolTipText = "Remove all graph connections of this Link."

        Dim itemExport = Menu_AppendItem(menu, "Export graph…",
                                         AddressOf Menu_ExportGraph, True)
        itemExport.ToolTipText = "Write this synced graph to a text file (structure, DOFs, which joints are shifted from rest)."
    End Sub

    Private Sub Menu_ExportGraph(sender As Object, e As EventArgs)
        GraphExport.ExportFrom(Me)
    End Sub

    Private Sub Menu_ClearCache(sender As Object, e As EventArgs)
        RecordUndoEvent("Clear Graph Cache")
        ClearGraphDofCache()
        ExpireGraphSolutions()
    End Sub

    Private Sub Menu_ToggleLeader(sender As Object, e As EventArgs)
        RecordUndoEvent("Link Base")
        SyncLeader = Not SyncLeader
        If SyncLeader Then
            ' Turning the base on for this Link clears the flag on every other graph member,
            ' keeping at most one base. Turning it off changes no other member.
            For Each other In CollectGraphMembers()
                If Not ReferenceEquals(other, Me) Then
                    other.SyncLeader = False
                End If
            Next
        End If
        ExpireGraphSolutions()
    End Sub

    Private Sub Menu_LockUnselected(sender As Object, e As EventArgs)
        RecordUndoEvent("Link Lock Unselected")
        LockUnselected = Not LockUnselected
        SyncViewportInteraction()
    End Sub

    Private Sub Menu_ClearConnections(sender As Object, e As EventArgs)
        RecordUndoEvent("Link Clear Connections")
        ClearAllEdges()
        ExpireGraphSolutions()
    End Sub

#End Region

#Region "Geometry ingestion"

    ''' <summary>
    ''' Returns the goo itself when it is geometric goo, otherwise converts it with
    ''' <see cref="GH_Convert.ToGeometricGoo"/>.
    ''' </summary>
    Private Shared Function TryAsGeometricGoo(goo As IGH_Goo) As IGH_GeometricGoo
        ' A null goo returns Nothing, geometric goo is returned as-is, and anything else goes
        ' through GH_Convert.
        If goo Is Nothing Then Return Nothing
        Dim geometric = TryCast(goo, IGH_GeometricGoo)
        If geometric IsNot Nothing Then Return geometric
        Return GH_Convert.ToGeometricGoo(goo)
    End Function

    ''' <summary>
    ''' Converts IGH_Goo → GeometryBase with <see cref="GH_Convert.ToGeometryBase"/>, falling back to CastTo.
    ''' </summary>
    Private Shared Function TryConvertToGeometryBase(goo As IGH_Goo) As GeometryBase
        If goo Is Nothing Then Return Nothing
        Dim direct As GeometryBase = GH_Convert.ToGeometryBase(goo)
        If direct IsNot Nothing Then Return direct
        Dim cast As GeometryBase = Nothing
        ' CastTo is tried only when GH_Convert finds nothing, and its result is accepted only when
        ' non-null.
        If goo.CastTo(cast) AndAlso cast IsNot Nothing Then Return cast
        Return Nothing
    End Function

    ''' <summary>
    ''' Recursively appends geometry to the sink, expanding GH_GeometryGroup wrappers.
    ''' Geometric goo that cannot be converted to <see cref="GeometryBase"/> is replaced by its bounding box.
    ''' </summary>
    Private Shared Sub AppendExpandedGeometry(goo As IGH_Goo, sink As List(Of GeometryBase))
        If goo Is Nothing OrElse sink Is Nothing Then Return

        ' GH_GeometryGroup — recurse into children
        Dim group = TryCast(goo, GH_GeometryGroup)
        ' A group is never converted as a whole. Each child is expanded on its own, so nested
        ' groups flatten into the sink in order.
        If group IsNot Nothing Then
            If group.Objects IsNot Nothing Then
                For Each child In group.Objects
                    AppendExpandedGeometry(child, sink)
                Next
            End If
            Return
        End If

        ' GeometryBase — add a deformable duplicate
        Dim geom As GeometryBase = TryConvertToGeometryBase(goo)
        If geom IsNot Nothing Then
            ' The duplicate decouples the rest pose from the input instance. MakeDeformable
            ' prepares it to accept general transforms, and if it throws, the plain duplicate is
            ' kept.
            Dim captured = geom.Duplicate()
            Try
                captured.MakeDeformable()
            Catch
            End Try
            sink.Add(captured)
            Return
        End If

        ' IGH_GeometricGoo fallback (bounding box as brep, else its centre point)
        Dim primitive As IGH_GeometricGoo = TryAsGeometricGoo(goo)
        If primitive IsNot Nothing Then
            ' This fallback runs only when no GeometryBase could be obtained. An invalid bounding
            ' box adds nothing, and a box whose Brep is null or invalid is reduced to a point at
            ' its centre.
            Dim bb = primitive.Boundingbox
            If bb.IsValid Then
                Dim boxBrep = Brep.CreateFromBox(bb)
                If boxBrep IsNot Nothing AndAlso boxBrep.IsValid Then
                    sink.Add(boxBrep)
                Else
                    sink.Add(New Point(bb.Center))
                End If
            End If
        End If
    End Sub

    Protected Friend Sub IngestGeometryGoos(goos As IEnumerable(Of IGH_Goo))
        ' Both lists are cleared before reading, so each call fully replaces the rest pose.
        ' Nothing input resets the radius and leaves both lists empty.
        RestGeometry.Clear()
        RestSourceGoos.Clear()

        If goos Is Nothing Then
            RestHandleRadius = 1.0
            Return
        End If

        For Each goo In goos
            If goo Is Nothing Then Continue For
            Dim geo As IGH_GeometricGoo = TryAsGeometricGoo(goo)
            If geo IsNot Nothing Then
                ' A duplicated goo is stored so that later changes to the incoming data cannot
                ' alter the captured rest source.
                Dim mirror = geo.DuplicateGeometry()
                If mirror IsNot Nothing Then RestSourceGoos.Add(mirror)
            End If
            AppendExpandedGeometry(goo, RestGeometry)
        Next

        RecacheRestHandleRadius()
    End Sub

    Friend Sub RecacheRestHandleRadius()
        Dim maxDiag As Double = 1.0

        For Each geo In RestGeometry
            If geo Is Nothing Then Continue For
            Dim bb = geo.GetBoundingBox(False)
            If bb.IsValid Then
                ' Example: a bounding-box diagonal of 10 gives 2.8, which beats the 1.0 floor. A
                ' diagonal of 2 gives 0.56, so the radius stays 1.0. The largest value across all
                ' geometry wins.
                maxDiag = Math.Max(maxDiag, bb.Diagonal.Length * 0.28)
            End If
        Next

        ' Guards against NaN or infinite diagonals from extreme geometry by falling back to 1.0.
        If Not Double.IsFinite(maxDiag) OrElse maxDiag < 0.000001 Then maxDiag = 1.0
        RestHandleRadius = maxDiag
    End Sub

#End Region

#Region "Pose computation"

    Friend Sub RecomputeLocalPose()
        CurrentGeometry.Clear()

        For Each geo In RestGeometry
            If geo Is Nothing Then Continue For
            ' Each pose starts from a fresh rest duplicate, so transforms never accumulate across
            ' solves.
            Dim posed = geo.Duplicate()
            posed.Transform(CurrentXform)
            CurrentGeometry.Add(posed)
        Next
    End Sub

    ''' <summary>
    ''' Geometry output: duplicates every captured param Goo and applies the solved world body transform
    ''' unless it is identity. Returns an empty list when no source Goos were captured (caller then uses <see cref="CurrentGeometry"/>).
    ''' </summary>
    Private Function BuildTransformedOutputGoos() As List(Of IGH_GeometricGoo)
        Dim outGoos As New List(Of IGH_GeometricGoo)()
        If RestSourceGoos Is Nothing OrElse RestSourceGoos.Count = 0 Then Return outGoos

        Dim xf As Transform = CurrentXform
        ' Invalid transforms are not applied, and identity is skipped because it would only
        ' produce an unchanged copy.
        Dim doXf = (xf.IsValid AndAlso xf <> Transform.Identity)
        For Each src In RestSourceGoos
            If src Is Nothing Then Continue For
            Dim clone = src.DuplicateGeometry()
            If clone Is Nothing Then Continue For
            If doXf Then
                ' The goo's Transform may return a new instance. If it returns Nothing, the
                ' untransformed clone is output instead of dropping the item.
                Dim moved = clone.Transform(xf)
                If moved IsNot Nothing Then clone = moved
            End If
            outGoos.Add(clone)
        Next
        Return outGoos
    End Function

#End Region

#Region "Viewport"

    ''' <summary>
    ''' Recomputes the graph pose unless a live drag is in progress.
    ''' </summary>
    Friend Sub EnsureGraphPose()
        ' Unlike SolveInstance, this always passes True for closure repair and does not consume
        ' the suppress flag.
        If LiveDrag Then Return
        SyncGraphModel.RecomputeFor(Me, True)
    End Sub

    Public Overrides Sub DrawViewportWires(args As IGH_PreviewArgs)
        SyncViewportInteraction()
        ' Live-drag drawing depends only on ViewportPreview.IsEffectivelyPreviewed and ignores
        ' Hidden, whereas the normal path relies on the base preview and Hidden.
        If LiveDrag Then
            If ViewportPreview.IsEffectivelyPreviewed(Me) Then DrawLiveWires(args)
        Else
            If Not Hidden Then MyBase.DrawViewportWires(args)
        End If

        ' The tip marker is drawn in both live and normal modes, placed at TipLocal moved by the
        ' current body transform.
        If ViewportPreview.IsEffectivelyPreviewed(Me) AndAlso HasTipLocal Then
            Dim worldTip = TipLocal
            worldTip.Transform(CurrentXform)
            args.Display.DrawPoint(worldTip, Rhino.Display.PointStyle.RoundSimple, 5, System.Drawing.Color.OrangeRed)
        End If
    End Sub

    Public Overrides Sub DrawViewportMeshes(args As IGH_PreviewArgs)
        SyncViewportInteraction()
        If LiveDrag Then
            If ViewportPreview.IsEffectivelyPreviewed(Me) Then DrawLiveMeshes(args)
        Else
            If Hidden Then Return
            MyBase.DrawViewportMeshes(args)
        End If
    End Sub

    Private Sub DrawLiveWires(args As IGH_PreviewArgs)
        If args Is Nothing OrElse args.Display Is Nothing Then Return
        ' The selected wire colour is used only when attributes exist and the component is
        ' selected on the canvas.
        Dim wireColour = If(Attributes IsNot Nothing AndAlso Attributes.Selected,
                            args.WireColour_Selected, args.WireColour)

        For Each geo In CurrentGeometry
            If geo Is Nothing Then Continue For
            ' Entries that report disposed, or that throw while being checked, are skipped so that
            ' one bad item does not abort the draw.
            Try
                If geo.Disposed Then Continue For
            Catch
                Continue For
            End Try
            Dim curveGeo = TryCast(geo, Curve)
            If curveGeo IsNot Nothing Then
                args.Display.DrawCurve(curveGeo, wireColour, 2)
                Continue For
            End If
            Dim meshGeo = TryCast(geo, Mesh)
            If meshGeo IsNot Nothing Then
                args.Display.DrawMeshWires(meshGeo, wireColour)
                Continue For
            End If
            Dim brepGeo = TryCast(geo, Brep)
            If brepGeo IsNot Nothing Then
                args.Display.DrawBrepWires(brepGeo, wireColour, 1)
                Continue For
            End If
            Dim pt = TryCast(geo, Point)
            ' Only curves, meshes, breps and points are drawn here. Any other geometry type is
            ' silently skipped during live drags.
            If pt IsNot Nothing Then args.Display.DrawPoint(pt.Location, Rhino.Display.PointStyle.RoundSimple, 3, wireColour)
        Next
    End Sub

    Private Sub DrawLiveMeshes(args As IGH_PreviewArgs)
        If args Is Nothing OrElse args.Display Is Nothing Then Return
        Dim mat = If(Attributes IsNot Nothing AndAlso Attributes.Selected,
                     args.ShadeMaterial_Selected, args.ShadeMaterial)

        For Each geo In CurrentGeometry
            If geo Is Nothing Then Continue For
            Try
                If geo.Disposed Then Continue For
            Catch
                Continue For
            End Try
            ' Only meshes and breps get shading. Curves and points appear only in the wire pass.
            Dim meshGeo = TryCast(geo, Mesh)
            If meshGeo IsNot Nothing Then
                args.Display.DrawMeshShaded(meshGeo, mat)
                Continue For
            End If
            Dim brepGeo = TryCast(geo, Brep)
            If brepGeo IsNot Nothing Then args.Display.DrawBrepShaded(brepGeo, mat)
        Next
    End Sub

#End Region

End Class
