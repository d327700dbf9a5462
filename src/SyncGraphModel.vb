Imports Grasshopper.Kernel
Imports Rhino.Geometry

''' <summary>
''' A graph view of one connected fragment of links and their
''' ConstraintNodeComp joints. The structure is purely topological; geometry
''' is layered on afterwards. Links are grouped into rigid CLUSTERS through a
''' union-find on shared edges. Each cluster holds the chain pose that its
''' installing joint gives it. Joints that connect two clusters already placed
''' close a loop and become closure constraints.
''' </summary>
Friend Class SyncGraphModel

    ''' <summary>
    ''' Process-wide cache of built models, keyed by each member's instance
    ''' GUID so that every member of one fragment shares the same model
    ''' instance. The cache is cleared whenever
    ''' <see cref="GraphPartComp.GraphTopologyVersion"/> changes, so a model is
    ''' rebuilt only after a topology change.
    ''' </summary>
    Private Shared ReadOnly _modelCache As New Dictionary(Of Guid, SyncGraphModel)
    Private Shared _modelCacheVersion As Long = -1

    ''' <summary>
    ''' Returns a (possibly cached) <see cref="SyncGraphModel"/> for the
    ''' fragment containing <paramref name="seed"/>. Two parts in the same
    ''' connected fragment share the exact same model instance.
    ''' </summary>
    Private Shared Function CachedOrBuild(seed As GraphPartComp) As SyncGraphModel
        ' The version is read on every call, so any topology change empties the whole cache
        ' before a lookup. A model is never patched in place.
        Dim v = GraphPartComp.GraphTopologyVersion
        If _modelCacheVersion <> v Then
            _modelCache.Clear()
            _modelCacheVersion = v
        End If
        Dim cached As SyncGraphModel = Nothing
        ' A null seed skips the cache. It gets an empty model that is never stored.
        If seed IsNot Nothing AndAlso _modelCache.TryGetValue(seed.InstanceGuid, cached) Then
            Return cached
        End If
        Dim model = Build(seed)
        If seed IsNot Nothing Then
            ' Every member is keyed to the same instance, so a later lookup from any link or
            ' joint of the fragment hits the cache.
            For Each p In model.Members()
                _modelCache(p.InstanceGuid) = model
            Next
        End If
        Return model
    End Function

    ''' <summary>
    ''' The single "give me a freshly recomputed model" entry point. Looks the
    ''' model up in the version-keyed cache (rebuilding on a topology change),
    ''' recomputes it and, when a closure has drifted apart and no kinematic
    ''' solve is running, lets <see cref="KinematicSolve"/> repair the closures.
    ''' Call this instead of <c>Build(seed)</c> + <c>Recompute()</c>.
    ''' </summary>
    Friend Shared Function RecomputeFor(seed As GraphPartComp,
                                        Optional autoRepairClosures As Boolean = True) As SyncGraphModel
        Dim model = CachedOrBuild(seed)
        model.Recompute()
        ' The threshold applies to the summed fit travel of all closures, not to each one. No
        ' repair is started while a kinematic solve is running.
        If autoRepairClosures AndAlso Not KinematicSolve.IsSolving _
           AndAlso model.Closures.Count > 0 AndAlso model.ClosureError > 0.0001 Then
            KinematicSolve.RepairClosures(model, Nothing)
        End If
        Return model
    End Function

    Friend Links As New List(Of ConstraintLinkComp)
    Friend Nodes As New List(Of ConstraintNodeComp)

    Private ReadOnly _clusterOf As New Dictionary(Of Guid, Integer)
    Private _clusterCount As Integer
    ' Chain pose of each cluster; roots stay at identity.
    Private _clusterXf() As Transform

    ' ── The recursion ─────────────────────────────────────────────────
    Private ReadOnly _order As New List(Of OrderEntry)     ' parents before children
    Private _entryOfCluster() As Integer                   ' cluster → its _order entry
    Private ReadOnly _looseNodes As New List(Of ConstraintNodeComp)
    Friend ReadOnly Closures As New List(Of ClosureInfo)
    Private _closureError As Double

    Private Structure OrderEntry
        Public Cluster As Integer
        Public ParentCluster As Integer   ' -1 for a root
        Public Via As ConstraintNodeComp  ' the joint installing Cluster (Nothing for roots)
    End Structure

    ''' <summary>
    ''' Build the model for one connected fragment, seeded at any member.
    ''' </summary>
    Friend Shared Function Build(seed As GraphPartComp) As SyncGraphModel
        Dim m As New SyncGraphModel
        If seed Is Nothing Then Return m
        For Each p In seed.CollectGraphMembers()
            Dim l = TryCast(p, ConstraintLinkComp)
            If l IsNot Nothing Then
                m.Links.Add(l)
            Else
                Dim n = TryCast(p, ConstraintNodeComp)
                If n IsNot Nothing Then m.Nodes.Add(n)
            End If
        Next
        m.BuildClusters()
        m.BuildTree()
        Return m
    End Function

    ' ── Clusters (union-find on shared edges) ─────────────────────────

    Private Sub BuildClusters()
        Dim idToIndex As New Dictionary(Of Guid, Integer)
        Dim i As Integer
        For i = 0 To Links.Count - 1
            idToIndex(Links(i).InstanceGuid) = i
        Next

        ' With no links this declares an empty array, and the loops below do nothing.
        Dim parent(Links.Count - 1) As Integer
        For i = 0 To Links.Count - 1
            parent(i) = i
        Next
        For i = 0 To Links.Count - 1
            For Each er In Links(i).Edges
                Dim j As Integer
                ' Edges to links outside this fragment are ignored, so they never merge
                ' clusters.
                If idToIndex.TryGetValue(er.OtherId, j) Then Union(parent, i, j)
            Next
        Next

        Dim rootToCluster As New Dictionary(Of Integer, Integer)
        _clusterOf.Clear()
        For i = 0 To Links.Count - 1
            Dim r = Find(parent, i)
            Dim c As Integer
            If Not rootToCluster.TryGetValue(r, c) Then
                ' Cluster indices are dense, from 0 to count-1, and numbered in order of each
                ' cluster's first link in Links.
                c = rootToCluster.Count
                rootToCluster(r) = c
            End If
            _clusterOf(Links(i).InstanceGuid) = c
        Next
        _clusterCount = rootToCluster.Count
        ' At least one slot is kept, even when there are no clusters.
        ReDim _clusterXf(Math.Max(0, _clusterCount - 1))
    End Sub

    Private Shared Function Find(parent() As Integer, i As Integer) As Integer
        While parent(i) <> i
            parent(i) = parent(parent(i))   ' path halving
            i = parent(i)
        End While
        Return i
    End Function

    Private Shared Sub Union(parent() As Integer, a As Integer, b As Integer)
        Dim ra = Find(parent, a), rb = Find(parent, b)
        ' There is no rank or size: b's root always hangs under a's root.
        If ra <> rb Then parent(rb) = ra
    End Sub

    Friend Function ClusterOfLink(link As ConstraintLinkComp) As Integer
        Dim c As Integer
        If link IsNot Nothing AndAlso _clusterOf.TryGetValue(link.InstanceGuid, c) Then Return c
        ' Returns -1 for a null link or a link not in this fragment. Callers treat -1 as "no
        ' cluster" and use identity for it.
        Return -1
    End Function

    ' ── Recursion ─────────────────────────────────────────────────────

    ''' <summary>
    ''' The parent→child ordering. A joint adopting a not-yet-placed cluster
    ''' extends the top-down order; a joint joining two already-placed clusters
    ''' closes a cycle and becomes a closure. Clusters reached from single-link
    ''' joints are seeded first; remaining clusters start new roots, preferring
    ''' a sync leader, otherwise the leftmost link on the canvas. Joints that
    ''' nothing adopts are kept as loose nodes.
    ''' </summary>
    Private Sub BuildTree()
        _order.Clear()
        _looseNodes.Clear()
        ReDim _entryOfCluster(Math.Max(0, _clusterCount - 1))
        For i = 0 To _clusterCount - 1 : _entryOfCluster(i) = -1 : Next

        Dim visited(Math.Max(0, _clusterCount - 1)) As Boolean
        Dim adopted As New HashSet(Of Guid)
        Closures.Clear()

        ' Pass 1 - annotate nodes and resolve each joint's two cluster endpoints
        Dim ends As New Dictionary(Of Guid, Integer())
        Dim adj As New Dictionary(Of Guid, List(Of ConstraintLinkComp))
        Dim clusterJoints As New Dictionary(Of Integer, List(Of ConstraintNodeComp))
        For Each n In Nodes
            n.GraphOverConnected = False : n.GraphUnused = False : n.GraphClosure = False
            Dim al = n.AdjacentLinks()
            adj(n.InstanceGuid) = al
            ' Only the first two adjacent links give a joint's endpoints. Any further links
            ' are flagged here and otherwise ignored.
            If al.Count > 2 Then n.GraphOverConnected = True
            Dim a = If(al.Count > 0, ClusterOfLink(al(0)), -1)
            Dim b = If(al.Count > 1, ClusterOfLink(al(1)), -1)
            ends(n.InstanceGuid) = {a, b}
            If a >= 0 Then
                If Not clusterJoints.ContainsKey(a) Then clusterJoints(a) = New List(Of ConstraintNodeComp)
                clusterJoints(a).Add(n)
            End If
            ' A joint whose two links share a cluster is listed once under that cluster.
            If b >= 0 AndAlso b <> a Then
                If Not clusterJoints.ContainsKey(b) Then clusterJoints(b) = New List(Of ConstraintNodeComp)
                clusterJoints(b).Add(n)
            End If
        Next

        ' Pass 2 - leaf roots first, each followed by its child branch
        Dim q As New Queue(Of Integer)
        For Each n In Nodes
            Dim e = ends(n.InstanceGuid)
            ' Single-link joints seed roots. A second one on an already seeded cluster becomes
            ' a closure with ClusterA = -1, so it is fitted against identity. For example, two
            ' such joints on one link: the first roots it, the second closes the loop.
            If e(0) >= 0 AndAlso e(1) < 0 Then
                Dim c = e(0)
                If visited(c) Then
                    AddClosure(n, -1, c, adj(n.InstanceGuid)(0))
                    adopted.Add(n.InstanceGuid)
                Else
                    visited(c) = True : adopted.Add(n.InstanceGuid)
                    _entryOfCluster(c) = _order.Count
                    ' The root has no parent cluster but is installed by this joint. Recompute
                    ' poses the joint from identity, and TreeJoints and ChainToLink include
                    ' it.
                    _order.Add(New OrderEntry With {.Cluster = c, .ParentCluster = -1, .Via = n})
                    q.Enqueue(c)
                End If
            End If
        Next

        Do
            Do While q.Count > 0
                Dim cur = q.Dequeue()
                Dim jl As List(Of ConstraintNodeComp) = Nothing
                ' Continue Do resumes the inner queue loop and skips clusters with no joints.
                If Not clusterJoints.TryGetValue(cur, jl) Then Continue Do
                For Each jn In jl
                    If adopted.Contains(jn.InstanceGuid) OrElse jn.GraphUnused Then Continue For
                    Dim e = ends(jn.InstanceGuid)
                    ' Joints with fewer than two resolved ends are left alone here. Unless
                    ' pass 2 adopted them, they end up loose.
                    If e(0) < 0 OrElse e(1) < 0 Then Continue For
                    ' Both links sit in one rigid cluster, so the joint cannot move anything.
                    ' It is flagged and left unadopted, which makes it loose.
                    If e(0) = e(1) Then jn.GraphUnused = True : Continue For

                    Dim child = If(e(0) = cur, e(1), e(0))
                    If visited(child) Then
                        Dim a = cur, b = child
                        Dim ea = _entryOfCluster(child), ecu = _entryOfCluster(cur)
                        ' The closure is oriented so that A is the cluster placed earlier in
                        ' _order. B is then posed from its own chain, and A is the side the
                        ' fit starts from.
                        If ea >= 0 AndAlso ecu >= 0 AndAlso ea < ecu Then a = child : b = cur
                        Dim linkB As ConstraintLinkComp = Nothing
                        For Each l In adj(jn.InstanceGuid)
                            ' LinkB is the first adjacent link that lies in cluster B.
                            If ClusterOfLink(l) = b Then linkB = l : Exit For
                        Next
                        AddClosure(jn, a, b, linkB)
                        ' Adopting the joint stops it from forming a second closure when the
                        ' other cluster's joint list reaches it.
                        adopted.Add(jn.InstanceGuid)   ' ONE closure per joint
                    Else
                        ' Breadth-first adoption places each cluster via the fewest joints
                        ' from its root.
                        visited(child) = True : adopted.Add(jn.InstanceGuid)
                        _entryOfCluster(child) = _order.Count
                        _order.Add(New OrderEntry With {.Cluster = child, .ParentCluster = cur, .Via = jn})
                        q.Enqueue(child)
                    End If
                Next
            Loop
            ' Next unvisited root
            Dim rootCluster = PickFreeRoot(visited)
            If rootCluster < 0 Then Exit Do
            visited(rootCluster) = True
            _entryOfCluster(rootCluster) = _order.Count
            _order.Add(New OrderEntry With {.Cluster = rootCluster, .ParentCluster = -1, .Via = Nothing})
            q.Enqueue(rootCluster)
        Loop

        For Each n In Nodes
            ' Loose joints include those with no links, self joints and over-filtered joints.
            ' They are posed separately in Recompute.
            If Not adopted.Contains(n.InstanceGuid) Then _looseNodes.Add(n)
        Next
    End Sub

    Private Sub AddClosure(n As ConstraintNodeComp, clusterA As Integer, clusterB As Integer, linkB As ConstraintLinkComp)
        n.GraphClosure = True
        Closures.Add(New ClosureInfo With {.Node = n, .ClusterA = clusterA, .ClusterB = clusterB,
                                           .LinkB = linkB, .RadiusScale = Math.Max(0.001, n.HandleRadius())})
    End Sub

    ''' <summary>
    ''' The joints that install a cluster in the recursion, in parent→child
    ''' order (roots, which install nothing, are skipped).
    ''' </summary>
    Friend Function TreeJoints() As List(Of ConstraintNodeComp)
        Dim r As New List(Of ConstraintNodeComp)
        For Each e In _order
            If e.Via IsNot Nothing Then r.Add(e.Via)
        Next
        Return r
    End Function

    Private Function PickFreeRoot(visited() As Boolean) As Integer
        Dim best = -1, bestX As Single = Single.MaxValue
        Dim leader = -1
        For Each l In Links
            Dim c = ClusterOfLink(l)
            If c < 0 OrElse visited(c) Then Continue For
            ' The first sync leader in Links order wins over any position.
            If l.SyncLeader AndAlso leader < 0 Then leader = c
            Dim px As Single = 0
            ' A link without attributes counts as X = 0. On equal X, the earlier link in Links
            ' wins.
            If l.Attributes IsNot Nothing Then px = l.Attributes.Pivot.X
            If px < bestX Then bestX = px : best = c
        Next
        If leader >= 0 Then Return leader
        Return best
    End Function

    ' ── Geometry: one pass down the recursion ─────────────────────────

    ''' <summary>
    ''' Walk the recursion once, parents first: a root cluster sits at
    ''' identity; a child cluster's joint is posed from its parent's pose and
    ''' the joint's ChildXform becomes the child cluster's pose. Then every
    ''' closure joint fits itself between its two clusters and the fit travel
    ''' is summed into <see cref="ClosureError"/>; loose joints follow the
    ''' cluster of their first link, and every link takes its cluster's pose.
    ''' </summary>
    Friend Sub Recompute()
        ' A child entry is appended only while its parent is processed, so the parent's pose
        ' is always set before the child reads it.
        For Each e In _order
            Dim parentXf = Transform.Identity
            If e.ParentCluster >= 0 Then parentXf = _clusterXf(e.ParentCluster)
            If e.Via Is Nothing Then
                ' A ROOT installs nothing: it stays at identity.
                _clusterXf(e.Cluster) = Transform.Identity
            Else
                ' A CHILD: pose its joint in the freshly updated parent space,
                ' then take the joint's child transform as the cluster pose.
                e.Via.UpdatePoseFrom(parentXf)
                _clusterXf(e.Cluster) = e.Via.ChildXform()
            End If
        Next

        _closureError = 0
        For Each c In Closures
            ' ClusterA = -1 marks a closure against the world: it fits from identity.
            Dim xfA = If(c.ClusterA >= 0, _clusterXf(c.ClusterA), Transform.Identity)
            Dim xfB = If(c.ClusterB >= 0, _clusterXf(c.ClusterB), Transform.Identity)
            Dim restP = c.Node.RestPlane
            ' An invalid rest plane falls back to WorldXY, so the fit always has a target.
            If Not restP.IsValid Then restP = Plane.WorldXY
            ' The seat is the joint's rest plane carried into cluster B's current pose.
            restP.Transform(xfB)
            _closureError += c.Node.FitDofsToClosure(xfA, restP, c.RadiusScale)
        Next

        For Each n In _looseNodes
            Dim al = n.AdjacentLinks()
            Dim xf = Transform.Identity
            If al.Count > 0 Then
                ' A loose joint follows the cluster of its first link, or identity when there
                ' is none.
                Dim c = ClusterOfLink(al(0))
                If c >= 0 Then xf = _clusterXf(c)
            End If
            n.UpdatePoseFrom(xf)
        Next

        For Each l In Links
            Dim c = ClusterOfLink(l)
            l.CurrentXform = If(c >= 0, _clusterXf(c), Transform.Identity)
        Next
    End Sub

    ''' <summary>Residual of the last <see cref="Recompute"/>: the summed
    ''' closure fit travel.</summary>
    Friend ReadOnly Property ClosureError As Double
        Get
            Return _closureError
        End Get
    End Property

    Friend Class ClosureInfo
        Friend ClusterA As Integer = -1
        Friend ClusterB As Integer = -1
        Friend Node As ConstraintNodeComp
        Friend LinkB As ConstraintLinkComp
        Friend RadiusScale As Double = 1
    End Class

    ' ── Solver fitness ────────────────────────────────────────────────

    ''' <summary>
    ''' Each closure's pose gap as six residuals: the translation of the posed
    ''' plane's origin from the closure seat, and the rotation between the two
    ''' frames as axis × angle × radius × weight, with the angle kept within π.
    ''' Invalid planes contribute six zeros.
    ''' </summary>
    Friend Sub AppendClosureResiduals(res As List(Of Double), weight As Double)
        For Each c In Closures
            Dim xfB = If(c.ClusterB >= 0, _clusterXf(c.ClusterB), Transform.Identity)
            Dim restP = c.Node.RestPlane
            If Not restP.IsValid Then restP = Plane.WorldXY
            restP.Transform(xfB)
            Dim child = c.Node.CurrentPosedPlane
            ' Zeros keep exactly six residuals per closure, so the vector length never changes
            ' between evaluations.
            If Not child.IsValid OrElse Not restP.IsValid Then
                For p = 1 To 6 : res.Add(0) : Next
                Continue For
            End If
            res.Add((child.Origin.X - restP.Origin.X) * weight)
            res.Add((child.Origin.Y - restP.Origin.Y) * weight)
            res.Add((child.Origin.Z - restP.Origin.Z) * weight)

            ' Both frames are rebuilt at the origin so the quaternion compares orientation
            ' only.
            Dim cf = New Plane(Point3d.Origin, child.XAxis, child.YAxis)
            Dim rf = New Plane(Point3d.Origin, restP.XAxis, restP.YAxis)
            Dim q = Quaternion.Rotation(cf, rf)
            Dim phi As Double = 0
            Dim axis As New Vector3d(0, 0, 1)
            If q.IsValid AndAlso q.GetRotation(phi, axis) AndAlso axis.Unitize() Then
                ' The angle is folded into (-π, π]. For example, 6.109 rad (350°) becomes
                ' -0.175 rad, so the residual follows the short way round.
                If phi > Math.PI Then phi -= 2 * Math.PI  ' convention guard
                ' The angle is turned into a length. For example, 0.1 rad with RadiusScale 5
                ' and weight 2 gives a residual of magnitude 1.0, comparable to the
                ' translation terms.
                Dim rad = phi * Math.Max(c.RadiusScale, 0.001) * weight
                res.Add(axis.X * rad) : res.Add(axis.Y * rad) : res.Add(axis.Z * rad)
            Else
                res.Add(0) : res.Add(0) : res.Add(0)
            End If
        Next
    End Sub

    ' ── Queries ───────────────────────────────────────────────────────

    ''' <summary>
    ''' The joints from the root down to the cluster holding
    ''' <paramref name="link"/>, found by walking the installing joints of
    ''' the parent clusters upward until a root is reached.
    ''' </summary>
    Friend Function ChainToLink(link As ConstraintLinkComp) As List(Of ConstraintNodeComp)
        Dim r As New List(Of ConstraintNodeComp)
        Dim c = ClusterOfLink(link), guard = 0
        ' The guard caps the upward walk at 1024 steps.
        While c >= 0 AndAlso guard < 1024
            guard += 1
            Dim i = _entryOfCluster(c)
            If i < 0 Then Exit While
            Dim e = _order(i)
            ' A root installed by a single-link joint still has Via set. Its joint is added,
            ' and the walk ends because ParentCluster is -1.
            If e.Via Is Nothing Then Exit While  ' a root ends the chain
            r.Add(e.Via)
            c = e.ParentCluster
        End While
        ' The joints were gathered child-first, so reversing puts the root-side joint first.
        r.Reverse()
        Return r
    End Function

    Friend Function Members() As List(Of GraphPartComp)
        Dim r As New List(Of GraphPartComp)
        ' Links come before nodes in the returned list.
        For Each l In Links : r.Add(l) : Next
        For Each n In Nodes : r.Add(n) : Next
        Return r
    End Function

End Class
