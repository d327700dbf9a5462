' Draws constraint-node handles over the scene through one shared foreground conduit, which is
' created on first need and enabled only while some node in the part snapshot passes ShouldDraw.
' Sync re-runs that test and switches the conduit on or off. DrawForeground repeats the test for
' each node, so a node that stops qualifying between syncs is skipped.
Imports Grasshopper.Kernel
Imports Rhino.Display
Imports Rhino.Geometry

''' <summary>The conduit's only callback draws the handle HUD on top. Enabled iff
''' a part shows handles.</summary>
Friend NotInheritable Class HandleDisplayConduit
    Inherits DisplayConduit

    Private Shared _instance As HandleDisplayConduit

    ''' <summary>
    ''' Scans the snapshot only up to the first qualifying node. When no node qualifies and no
    ''' instance exists yet, nothing is created.
    ''' </summary>
    Friend Shared Sub Sync()
        ViewportPreview.EnsureDocumentSwitchHandlers()
        Dim any As Boolean = False
        For Each c As GraphPartComp In GraphMouse.SnapshotParts()
            Dim n As ConstraintNodeComp = TryCast(c, ConstraintNodeComp)
            If n IsNot Nothing AndAlso ShouldDraw(n) Then any = True : Exit For
        Next

        If any Then
            If _instance Is Nothing Then _instance = New HandleDisplayConduit()
            If Not _instance.Enabled Then _instance.Enabled = True
        ElseIf Not _instance Is Nothing AndAlso _instance.Enabled Then
            _instance.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' A node qualifies only if it is non-null, its linked Rhino document is active, it is
    ''' effectively previewed and at least one of its handles is enabled.
    ''' </summary>
    Private Shared Function ShouldDraw(ByVal n As ConstraintNodeComp) As Boolean
        If n Is Nothing Then Return False
        If Not ViewportPreview.IsLinkedRhinoDocumentActive(n) Then Return False
        If Not ViewportPreview.IsEffectivelyPreviewed(n) Then Return False
        ' Handles serve only direct manipulation: hide once no handle is enabled.
        If Not ConstraintHandles.AnyHandleEnabled(n) Then Return False
        Return True
    End Function

    Private Sub New()
        MyBase.New()
        ' Starts disabled, so creating the conduit never draws on its own; Sync enables it.
        Enabled = False
    End Sub

    Protected Overrides Sub DrawForeground(ByVal e As DrawEventArgs)
        If Not Enabled OrElse e Is Nothing OrElse e.Display Is Nothing Then Return
        Dim vp As RhinoViewport = e.Viewport
        If vp Is Nothing Then Return

        Dim dp As DisplayPipeline = e.Display
        ' AlwaysInFront with depth testing and writing off, so scene content
        ' can't occlude the HUD; the previous state is restored afterwards.
        Dim prevDepth As DepthMode = dp.DepthMode
        dp.DepthMode = DepthMode.AlwaysInFront
        dp.EnableDepthTesting(False)
        ' If changing depth writing fails, the error is ignored and drawing still goes ahead.
        Try
            dp.EnableDepthWriting(False)
        Catch
        End Try
        Try
            For Each c As GraphPartComp In GraphMouse.SnapshotParts()
                Dim n As ConstraintNodeComp = TryCast(c, ConstraintNodeComp)
                If n Is Nothing OrElse Not ShouldDraw(n) Then Continue For
                ConstraintHandles.Draw(n, dp, vp)
            Next
        Finally
            Try
                dp.EnableDepthWriting(True)
            Catch
            End Try
            dp.EnableDepthTesting(True)
            dp.DepthMode = prevDepth
        End Try
    End Sub
End Class
