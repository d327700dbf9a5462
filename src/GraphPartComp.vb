' Base class for Grasshopper components that form an undirected constraint graph. Each part keeps
' edge records that point at peer parts by instance id, and the peer holds a mirror record with
' the ports swapped. Linking, unlinking and removal edit both sides, bump a shared topology
' counter and expire the connected parts so that one solution follows. A pasted or duplicated part
' still carries the id it was saved under, so graph operations hold off and queue an idle-time
' pass that rewrites edges among the copies. After a document opens, closure repair stays off
' until the first solution ends, and then an idle pass resolves every part once.
Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Geometry

Public MustInherit Class GraphPartComp
  Inherits GH_Component

#Region "Shared"

  Friend Const CategoryName As String = "Params"
  Friend Const SubCategoryName As String = "Util"
  ''' <summary>
  ''' Port codes stored on each edge. PortNone is also the value used when a saved port cannot be
  ''' read.
  ''' </summary>
  Friend Const PortNone As Integer = 0
  Friend Const PortTop As Integer = 1
  Friend Const PortBottom As Integer = 2

#End Region

#Region "Fields"

  ''' <summary>
  ''' One edge seen from this part. MyPort is this side's port and OtherPort is the peer's port, so
  ''' the peer's mirror record has the same two values swapped.
  ''' </summary>
  Friend Structure GraphEdgeRec
    Public OtherId As Guid
    Public MyPort As Integer
    Public OtherPort As Integer
    Public Sub New(ByVal otherId As Guid, ByVal myPort As Integer, ByVal otherPort As Integer)
      Me.OtherId = otherId
      Me.MyPort = myPort
      Me.OtherPort = otherPort
    End Sub
  End Structure

  ''' <summary>
  ''' Can hold ids of parts that are gone or not yet remapped. Readers resolve each id through
  ''' FindPart and skip ids that do not resolve.
  ''' </summary>
  Friend Edges As New List(Of GraphEdgeRec)
  Friend SyncLeader As Boolean = False  'Base (fixed) in the Link menu
  Friend LockUnselected As Boolean = True  'UI Locked/UnLocked
  Friend LiveDrag As Boolean = False
  ''' <summary>
  ''' Set during open-time settling and by ClearGraphDofCache. WantAutoRepairClosures reads it.
  ''' </summary>
  Friend SuppressClosureRepair As Boolean = False

  ''' <summary>
  ''' Assigned only in SyncViewportInteraction, and only when this part's document is the active
  ''' canvas document.
  ''' </summary>
  Friend PreviewRhinoDoc As Rhino.RhinoDoc = Nothing

  ''' <summary>
  ''' The InstanceGuid this part had when it was written. After Read it differs from the current
  ''' InstanceGuid only for a copy, and Edges still point at the originals' ids. Empty means nothing
  ''' was read.
  ''' </summary>
  Private _serializedSelfId As Guid = Guid.Empty

#End Region

#Region "Constructor"

  Protected Sub New(ByVal name As String, ByVal nickname As String, ByVal description As String)
    MyBase.New(name, nickname, description, CategoryName, SubCategoryName)
  End Sub

#End Region

#Region "Icon"

  ''' <summary>
  ''' Returns Nothing when the resource is missing or cannot be decoded. Nearest-neighbour sampling
  ''' with a half-pixel offset scales to 24x24 without blending neighbouring pixels.
  ''' </summary>
  Friend Shared Function LoadEmbeddedIcon(ByVal resourceName As String) As Bitmap
    Try
      Using s As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
        If s Is Nothing Then Return Nothing
        Using img As Image = Image.FromStream(s)
          Dim bmp As New Bitmap(24, 24, Imaging.PixelFormat.Format32bppArgb)
          Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            g.DrawImage(img, New Rectangle(0, 0, 24, 24))
          End Using
          Return bmp
        End Using
      End Using
    Catch
      Return Nothing
    End Try
  End Function

#End Region

#Region "Component registration"

  ''' <summary>
  ''' Shared by every part in every document. It only ever increases, bumped on each edge change,
  ''' add, remove, remap, settle and read.
  ''' </summary>
  Private Shared _graphTopologyVersion As Long = 0

  Friend Shared ReadOnly Property GraphTopologyVersion As Long
    Get
      Return _graphTopologyVersion
    End Get
  End Property

  Friend Shared Sub BumpGraphTopology()
    _graphTopologyVersion += 1
  End Sub

  Public Overrides Sub CreateAttributes()
    m_attributes = New GraphPartAtt(Me)
  End Sub

  ''' <summary>
  ''' A new, unread part takes its own id so it never counts as a copy. A pasted part keeps the id
  ''' it read, and a remap is queued for its document.
  ''' </summary>
  Public Overrides Sub AddedToDocument(ByVal document As GH_Document)
    MyBase.AddedToDocument(document)
    If _serializedSelfId = Guid.Empty Then _serializedSelfId = InstanceGuid
    If NeedsCopyRemap() Then RequestCopyRemap(document)
    GraphMouse.Register(Me)
    SyncViewportInteraction()
    BumpGraphTopology()
  End Sub

  ''' <summary>
  ''' Peers drop their mirror edges first, while Edges still lists them. Clearing Edges earlier
  ''' would leave ResolvedPeers empty and leave dangling edges on the peers.
  ''' </summary>
  Public Overrides Sub RemovedFromDocument(ByVal document As GH_Document)
    For Each peer As GraphPartComp In ResolvedPeers()
      peer.RemoveEdgesTo(InstanceGuid)
    Next
    Edges.Clear()
    GraphMouse.Unregister(Me)
    BumpGraphTopology()
    MyBase.RemovedFromDocument(document)
  End Sub

  ''' <summary>
  ''' Open and Loaded contexts also start the post-solution settle, so the first solution after
  ''' loading runs with closure repair suppressed.
  ''' </summary>
  Public Overrides Sub DocumentContextChanged(ByVal document As GH_Document, ByVal context As GH_DocumentContext)
    MyBase.DocumentContextChanged(document, context)
    If NeedsCopyRemap() Then RequestCopyRemap(document)
    SyncViewportInteraction()
    If context = GH_DocumentContext.Open OrElse context = GH_DocumentContext.Loaded Then
      RequestPostSolutionSettle(document)
    End If
  End Sub

  ''' <summary>
  ''' Example: a part saved as A and pasted as B has _serializedSelfId = A and InstanceGuid = B, so
  ''' this returns True until RemapCopiedGraphEdges sets the saved id to B.
  ''' </summary>
  Friend Function NeedsCopyRemap() As Boolean
    Return _serializedSelfId <> Guid.Empty AndAlso _serializedSelfId <> InstanceGuid
  End Function

  ''' <summary>
  ''' Documents waiting for a remap, plus a flag that keeps at most one Idle handler attached no
  ''' matter how many parts ask.
  ''' </summary>
  Private Shared ReadOnly CopyRemapDocs As New HashSet(Of GH_Document)
  Private Shared CopyRemapIdleHooked As Boolean = False

  Friend Shared Sub RequestCopyRemap(ByVal doc As GH_Document)
    If doc Is Nothing Then Return
    CopyRemapDocs.Add(doc)
    If Not CopyRemapIdleHooked Then
      CopyRemapIdleHooked = True
      AddHandler RhinoApp.Idle, AddressOf OnIdleRemapCopiedGraph
    End If
  End Sub

  ''' <summary>
  ''' The handler detaches itself and works on a snapshot, so requests made during the remap are
  ''' queued for the next idle.
  ''' </summary>
  Private Shared Sub OnIdleRemapCopiedGraph(ByVal sender As Object, ByVal e As EventArgs)
    RemoveHandler RhinoApp.Idle, AddressOf OnIdleRemapCopiedGraph
    CopyRemapIdleHooked = False

    Dim docs As New List(Of GH_Document)(CopyRemapDocs)
    CopyRemapDocs.Clear()
    For Each doc As GH_Document In docs
      RemapCopiedGraphEdges(doc)
    Next
  End Sub

  ''' <summary>
  ''' Rebuilds edges after a paste. An original and its copies share one saved id. In the map, the
  ''' part met later in document order wins, and an edge survives only if its target resolves to a
  ''' copied part.
  ''' </summary>
  Private Shared Sub RemapCopiedGraphEdges(ByVal doc As GH_Document)
    If doc Is Nothing Then Return

    Dim oldToNew As New Dictionary(Of Guid, GraphPartComp)()
    Dim copiedParts As New List(Of GraphPartComp)()
    For Each obj As IGH_DocumentObject In doc.Objects
      Dim gp As GraphPartComp = TryCast(obj, GraphPartComp)
      If gp Is Nothing Then Continue For
      If gp._serializedSelfId = Guid.Empty Then gp._serializedSelfId = gp.InstanceGuid
      oldToNew(gp._serializedSelfId) = gp
      If gp._serializedSelfId <> gp.InstanceGuid Then copiedParts.Add(gp)
    Next
    If copiedParts.Count = 0 Then Return

    Dim copiedGuids As New HashSet(Of Guid)()
    For Each gp In copiedParts
      copiedGuids.Add(gp.InstanceGuid)
    Next

    ' Edges from a copy are kept only when they point at another copy. Self-edges and duplicate
    ' targets are dropped. Example: A–C copied as B and D gives B an edge to D, but copying A
    ' alone leaves B with no edges.
    For Each gp In copiedParts
      Dim remapped As New List(Of GraphEdgeRec)()
      For Each e In gp.Edges
        Dim other As GraphPartComp = Nothing
        If oldToNew.TryGetValue(e.OtherId, other) Then
          If other._serializedSelfId <> other.InstanceGuid Then
            Dim newOtherId As Guid = other.InstanceGuid
            If newOtherId <> gp.InstanceGuid Then
              Dim present As Boolean = False
              For Each existing In remapped
                If existing.OtherId = newOtherId Then
                  present = True
                  Exit For
                End If
              Next
              If Not present Then remapped.Add(New GraphEdgeRec(newOtherId, e.MyPort, e.OtherPort))
            End If
          End If
        End If
      Next
      gp.Edges = remapped
    Next

    ' Makes sure every copy-to-copy edge is mirrored on the peer, with the ports swapped.
    For Each gp In copiedParts
      For Each e In gp.Edges.ToArray()
        If copiedGuids.Contains(e.OtherId) Then
          Dim peer = TryCast(doc.FindObject(e.OtherId, True), GraphPartComp)
          If peer IsNot Nothing AndAlso Not peer.HasEdgeTo(gp.InstanceGuid) Then
            peer.Edges.Add(New GraphEdgeRec(gp.InstanceGuid, e.OtherPort, e.MyPort))
          End If
        End If
      Next
    Next

    ' Afterwards no part outside the pasted set references a copy. Only parts that actually lost
    ' edges get their layout expired.
    For Each obj As IGH_DocumentObject In doc.Objects
      Dim gp As GraphPartComp = TryCast(obj, GraphPartComp)
      If gp IsNot Nothing AndAlso Not copiedGuids.Contains(gp.InstanceGuid) Then
        Dim before As Integer = gp.Edges.Count
        gp.Edges.RemoveAll(Function(e) copiedGuids.Contains(e.OtherId))
        If gp.Edges.Count <> before AndAlso gp.Attributes IsNot Nothing Then gp.Attributes.ExpireLayout()
      End If
    Next

    ' Setting the saved id to the current id marks a copy as settled, so NeedsCopyRemap returns
    ' False from now on. Each copy is expired without a solve, and one solve is triggered below.
    For Each gp In copiedParts
      gp._serializedSelfId = gp.InstanceGuid
      If gp.Attributes IsNot Nothing Then gp.Attributes.ExpireLayout()
      gp.ExpireSolution(False)
    Next
    BumpGraphTopology()
    If copiedParts.Count > 0 Then
      copiedParts(copiedParts.Count - 1).ExpireSolution(True)
      ' A document-open remap has no canvas interaction to trigger the redraw.
      ViewportPreview.TryRedrawLinkedOrActiveDoc(copiedParts(0))
    End If
    ' Any failure while invalidating the canvas is ignored.
    Try
      Dim activeCanvas = Instances.ActiveCanvas
      If activeCanvas IsNot Nothing Then activeCanvas.Invalidate()
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' PendingSettleDocs holds documents waiting for a settle. SettleIdleDocs holds the ones whose
  ''' first solution has ended and that are waiting for idle.
  ''' </summary>
  Private Shared ReadOnly PendingSettleDocs As New HashSet(Of GH_Document)
  Private Shared ReadOnly SettleIdleDocs As New HashSet(Of GH_Document)
  Private Shared SettleIdleHooked As Boolean = False

  ''' <summary>
  ''' Add returns False for a document already pending, so repeated Open and Loaded notifications
  ''' attach only one SolutionEnd handler. If no solution is in progress, one is scheduled 1 ms out
  ''' so that SolutionEnd is raised.
  ''' </summary>
  Friend Shared Sub RequestPostSolutionSettle(ByVal doc As GH_Document)
    If doc Is Nothing Then Return
    If Not PendingSettleDocs.Add(doc) Then Return

    For Each obj As IGH_DocumentObject In doc.Objects
      Dim gp As GraphPartComp = TryCast(obj, GraphPartComp)
      If gp IsNot Nothing Then gp.SuppressClosureRepair = True
    Next

    AddHandler doc.SolutionEnd, AddressOf OnSolutionEndRequestIdleSettle
    If doc.SolutionState <> GH_ProcessStep.Process Then
      Try
        doc.ScheduleSolution(1, Nothing)
      Catch
      End Try
    End If
  End Sub

  ''' <summary>
  ''' One-shot handler. It moves a still-pending document onto the idle queue instead of settling
  ''' inside the solution event.
  ''' </summary>
  Private Shared Sub OnSolutionEndRequestIdleSettle(ByVal sender As Object, ByVal e As GH_SolutionEventArgs)
    Dim doc = TryCast(sender, GH_Document)
    If doc Is Nothing Then Return
    RemoveHandler doc.SolutionEnd, AddressOf OnSolutionEndRequestIdleSettle
    If PendingSettleDocs.Contains(doc) Then
      SettleIdleDocs.Add(doc)
      ArmIdleSettle()
    End If
  End Sub

  Private Shared Sub ArmIdleSettle()
    If Not SettleIdleHooked Then
      SettleIdleHooked = True
      AddHandler RhinoApp.Idle, AddressOf OnIdleSettleGraphs
    End If
  End Sub

  ''' <summary>
  ''' Remove succeeds only for a document still pending, so each document is settled at most once
  ''' per request.
  ''' </summary>
  Private Shared Sub OnIdleSettleGraphs(ByVal sender As Object, ByVal e As EventArgs)
    RemoveHandler RhinoApp.Idle, AddressOf OnIdleSettleGraphs
    SettleIdleHooked = False

    Dim docs As New List(Of GH_Document)(SettleIdleDocs)
    SettleIdleDocs.Clear()
    For Each doc As GH_Document In docs
      If PendingSettleDocs.Remove(doc) Then SettleGraphsInDocument(doc)
    Next
  End Sub

  ''' <summary>
  ''' Clears the suppression and drag flags on every part in the document, skipping repeated ids,
  ''' and then re-solves them all together.
  ''' </summary>
  Private Shared Sub SettleGraphsInDocument(ByVal doc As GH_Document)
    If doc Is Nothing Then Return
    Dim members As New List(Of GraphPartComp)()
    Dim seen As New HashSet(Of Guid)()
    For Each obj As IGH_DocumentObject In doc.Objects
      Dim gp = TryCast(obj, GraphPartComp)
      If gp Is Nothing OrElse Not seen.Add(gp.InstanceGuid) Then Continue For
      gp.SuppressClosureRepair = False
      gp.LiveDrag = False
      members.Add(gp)
    Next
    If members.Count = 0 Then Return
    ' All but the last are expired without a solve; the last one starts a single solution.
    BumpGraphTopology()
    For i As Integer = 0 To members.Count - 2
      members(i).ExpireSolution(False)
    Next
    members(members.Count - 1).ExpireSolution(True)
    ViewportPreview.TryRedrawLinkedOrActiveDoc(members(members.Count - 1))
  End Sub

#End Region

#Region "Graph helpers"

  ''' <summary>
  ''' Returns Nothing for an empty id, for a part outside any document, and for an object that is
  ''' missing or is not a graph part.
  ''' </summary>
  Friend Function FindPart(ByVal id As Guid) As GraphPartComp
    If id = Guid.Empty Then Return Nothing
    Dim doc As GH_Document = OnPingDocument()
    If doc Is Nothing Then Return Nothing
    Return TryCast(doc.FindObject(id, True), GraphPartComp)
  End Function

  ''' <summary>
  ''' Distinct live direct neighbours. The list is empty while this part awaits remap, and
  ''' neighbours that await remap or no longer exist are left out.
  ''' </summary>
  Friend Function ResolvedPeers() As List(Of GraphPartComp)
    Dim result As New List(Of GraphPartComp)()
    If NeedsCopyRemap() Then
      RequestCopyRemap(OnPingDocument())
      Return result
    End If
    Dim seen As New HashSet(Of Guid)()
    For Each e In Edges
      If seen.Add(e.OtherId) Then
        Dim part = FindPart(e.OtherId)
        If part IsNot Nothing AndAlso Not part.NeedsCopyRemap() Then result.Add(part)
      End If
    Next
    Return result
  End Function

  ''' <summary>
  ''' Depth-first walk over edges that returns this part's connected component, this part included.
  ''' Ids are marked when first seen, so each part appears once and each unresolvable id is tried
  ''' only once. A part awaiting remap returns only itself.
  ''' </summary>
  Friend Function CollectGraphMembers() As List(Of GraphPartComp)
    Dim result As New List(Of GraphPartComp)()
    If NeedsCopyRemap() Then
      RequestCopyRemap(OnPingDocument())
      result.Add(Me)
      Return result
    End If
    Dim seen As New HashSet(Of Guid)()
    Dim stack As New Stack(Of GraphPartComp)()
    stack.Push(Me)
    seen.Add(InstanceGuid)
    While stack.Count > 0
      Dim gp = stack.Pop()
      result.Add(gp)
      If Not gp.NeedsCopyRemap() Then
        For Each e In gp.Edges
          If seen.Add(e.OtherId) Then
            Dim peer = gp.FindPart(e.OtherId)
            If peer IsNot Nothing AndAlso Not peer.NeedsCopyRemap() Then stack.Push(peer)
          End If
        Next
      End If
    End While
    Return result
  End Function

  Friend Function HasEdgeTo(ByVal id As Guid) As Boolean
    For Each e In Edges
      If e.OtherId = id Then Return True
    Next
    Return False
  End Function

  ''' <summary>
  ''' Edits only this side, so callers remove the mirror themselves. The walk runs after the
  ''' removal, so it expires only the component still reachable from here.
  ''' </summary>
  Friend Sub RemoveEdgesTo(ByVal id As Guid)
    Edges.RemoveAll(Function(e) e.OtherId = id)
    If Attributes IsNot Nothing Then Attributes.ExpireLayout()
    BumpGraphTopology()
    ' The graph left on this side no longer meets that part, so its members solve again.
    For Each gp As GraphPartComp In CollectGraphMembers()
      gp.ExpireSolution(False)
    Next
  End Sub

  ''' <summary>
  ''' Toggles the link: unlinks both sides if linked, otherwise links them. Nothing happens while
  ''' either part awaits remap. A link is refused between two Nodes, or when either Node already has
  ''' two Links, and the warning goes on the part at fault. The undo event is recorded before Edges
  ''' change.
  ''' </summary>
  Friend Sub ToggleEdgeWith(ByVal other As GraphPartComp, ByVal myPort As Integer, ByVal otherPort As Integer)
    If other Is Nothing OrElse ReferenceEquals(other, Me) Then Return
    If NeedsCopyRemap() Then
      RequestCopyRemap(OnPingDocument())
      Return
    End If
    If other.NeedsCopyRemap() Then
      RequestCopyRemap(other.OnPingDocument())
      Return
    End If
    If HasEdgeTo(other.InstanceGuid) Then
      RecordUndoEvent("Constraint graph unlink")
      RemoveEdgesTo(other.InstanceGuid)
      ' After both removals the two parts may sit in separate components. Each RemoveEdgesTo
      ' expires its own side, and ExpireGraphSolutions starts the solve.
      other.RemoveEdgesTo(InstanceGuid)
      ExpireGraphSolutions()
    Else
      Dim thisCN = TryCast(Me, ConstraintNodeComp)
      Dim otherCN = TryCast(other, ConstraintNodeComp)
      If thisCN IsNot Nothing AndAlso otherCN IsNot Nothing Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Nodes connect to Links, not to other Nodes. Put a Link between two Nodes.")
        Return
      End If
      If thisCN IsNot Nothing AndAlso thisCN.LinkEdgeCount() >= 2 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "A Node connects at most two Links.")
        Return
      End If
      If otherCN IsNot Nothing AndAlso otherCN.LinkEdgeCount() >= 2 Then
        other.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "A Node connects at most two Links.")
        Return
      End If
      RecordUndoEvent("Constraint graph link")
      Edges.Add(New GraphEdgeRec(other.InstanceGuid, myPort, otherPort))
      other.Edges.Add(New GraphEdgeRec(InstanceGuid, otherPort, myPort))
      BumpGraphTopology()
      If Attributes IsNot Nothing Then Attributes.ExpireLayout()
      If other.Attributes IsNot Nothing Then other.Attributes.ExpireLayout()
      ExpireGraphSolutions()
    End If
  End Sub

  ''' <summary>
  ''' Peers are resolved before Edges is cleared, because ResolvedPeers reads Edges.
  ''' </summary>
  Friend Sub ClearAllEdges()
    For Each peer As GraphPartComp In ResolvedPeers()
      peer.RemoveEdgesTo(InstanceGuid)
      peer.ExpireSolution(False)
    Next
    Edges.Clear()
    If Attributes IsNot Nothing Then Attributes.ExpireLayout()
  End Sub

  ''' <summary>
  ''' The other members are expired without solving and this part is expired with a solve, so the
  ''' whole component runs in a single solution.
  ''' </summary>
  Friend Sub ExpireGraphSolutions()
    BumpGraphTopology()
    For Each gp As GraphPartComp In CollectGraphMembers()
      If Not ReferenceEquals(gp, Me) Then gp.ExpireSolution(False)
    Next
    ExpireSolution(True)
    ViewportPreview.TryRedrawLinkedOrActiveDoc(Me)
  End Sub

  ''' <summary>
  ''' Applies to the whole connected component. Node caches and link tip points are reset, and
  ''' closure repair is suppressed until ConsumeClosureRepairSuppress or a settle clears it.
  ''' </summary>
  Friend Sub ClearGraphDofCache()
    For Each gp As GraphPartComp In CollectGraphMembers()
      Dim cn = TryCast(gp, ConstraintNodeComp)
      If cn IsNot Nothing Then cn.ClearDofCache()
      Dim cl = TryCast(gp, ConstraintLinkComp)
      If cl IsNot Nothing Then
        cl.HasTipLocal = False
        cl.TipLocal = Point3d.Origin
      End If
      gp.SuppressClosureRepair = True
    Next
  End Sub

  ''' <summary>
  ''' Auto-repair runs only when no live drag is underway and no suppression is pending.
  ''' </summary>
  Friend Function WantAutoRepairClosures() As Boolean
    Return Not LiveDrag AndAlso Not SuppressClosureRepair
  End Function

  Friend Sub ConsumeClosureRepairSuppress()
    SuppressClosureRepair = False
  End Sub

  ''' <summary>
  ''' Interactive only if every check passes: not locked, the selection rule allows it, the linked
  ''' Rhino document is active, and the part is effectively previewed.
  ''' </summary>
  Friend Function IsInteractive() As Boolean
    If Me.Locked Then Return False
    If Not IsViewportInteractionAllowed() Then Return False
    If Not ViewportPreview.IsLinkedRhinoDocumentActive(Me) Then Return False
    Return ViewportPreview.IsEffectivelyPreviewed(Me)
  End Function

  ''' <summary>
  ''' With LockUnselected at its default of True, only a selected part can be edited in the
  ''' viewport. Subclasses may change this rule.
  ''' </summary>
  Friend Overridable Function IsViewportInteractionAllowed() As Boolean
    Return Not LockUnselected OrElse (Attributes IsNot Nothing AndAlso Attributes.Selected)
  End Function

  ''' <summary>
  ''' Captures the active Rhino document only when this part's Grasshopper document is on the active
  ''' canvas. Otherwise the previous PreviewRhinoDoc is kept.
  ''' </summary>
  Friend Sub SyncViewportInteraction()
    ViewportPreview.EnsureDocumentSwitchHandlers()
    If ViewportPreview.IsActiveGrasshopperCanvasDocument(OnPingDocument()) Then
      Dim activeDoc As Rhino.RhinoDoc = Rhino.RhinoDoc.ActiveDoc
      If activeDoc IsNot Nothing Then PreviewRhinoDoc = activeDoc
    End If
    HandleDisplayConduit.Sync()
  End Sub

  Friend Function IsSelectedOnCanvas() As Boolean
    Return Attributes IsNot Nothing AndAlso Attributes.Selected
  End Function

  ''' <summary>
  ''' Looks only at direct neighbours, not the whole component.
  ''' </summary>
  Friend Function IsNeighbourOfSelected() As Boolean
    For Each peer As GraphPartComp In ResolvedPeers()
      If peer IsNot Nothing AndAlso peer.IsSelectedOnCanvas() Then Return True
    Next
    Return False
  End Function

#End Region

#Region "Persistence (base fields)"

  ''' <summary>
  ''' Edges are written under keys indexed from 0 to count-1. GP_Self stores the id at save time,
  ''' which Read later compares with the pasted part's new id.
  ''' </summary>
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    Write = MyBase.Write(writer)
    writer.SetGuid("GP_Self", InstanceGuid)
    writer.SetBoolean("GP_Leader", SyncLeader)
    writer.SetBoolean("GP_LockUnselected", LockUnselected)
    writer.SetInt32("GP_EdgeCount", Edges.Count)
    For i As Integer = 0 To Edges.Count - 1
      writer.SetGuid("GP_EdgeId_" & i.ToString(), Edges(i).OtherId)
      writer.SetInt32("GP_EdgeMyPort_" & i.ToString(), Edges(i).MyPort)
      writer.SetInt32("GP_EdgeOtherPort_" & i.ToString(), Edges(i).OtherPort)
    Next
  End Function

  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    Read = MyBase.Read(reader)

    ' Reset first so that a file without GP_Self leaves the id Empty, and AddedToDocument then
    ' treats the part as not copied.
    _serializedSelfId = Guid.Empty
    reader.TryGetGuid("GP_Self", _serializedSelfId)

    Dim leader As Boolean = False
    ' A missing key leaves the field's current value in place. The local defaults are never
    ' assigned.
    If reader.TryGetBoolean("GP_Leader", leader) Then SyncLeader = leader

    Dim locked As Boolean = True
    If reader.TryGetBoolean("GP_LockUnselected", locked) Then LockUnselected = locked

    ' Entries are read by index up to the stored count. A negative or missing count reads no
    ' edges.
    Edges.Clear()
    Dim n As Integer = 0
    If reader.TryGetInt32("GP_EdgeCount", n) Then
      For i As Integer = 0 To n - 1
        Dim id As Guid = Guid.Empty
        ' An entry with a missing or empty id is skipped. Missing ports read as PortNone.
        If reader.TryGetGuid("GP_EdgeId_" & i.ToString(), id) AndAlso id <> Guid.Empty Then
          Dim myPort As Integer = PortNone
          Dim otherPort As Integer = PortNone
          reader.TryGetInt32("GP_EdgeMyPort_" & i.ToString(), myPort)
          reader.TryGetInt32("GP_EdgeOtherPort_" & i.ToString(), otherPort)
          Edges.Add(New GraphEdgeRec(id, myPort, otherPort))
        End If
      Next
    End If

    ' Loaded edges change the topology even before any remap runs.
    BumpGraphTopology()
  End Function

#End Region

End Class
