Imports Grasshopper
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Rhino

''' <summary>
''' Whether a part's preview shows in the viewport, which Rhino document it previews in, and the
''' redraws that follow. When the active Rhino document or the document on the canvas changes,
''' every registered part syncs its viewport interaction again.
''' </summary>
Friend Module ViewportPreview

    Private _rhinoHooked As Boolean = False
    Private _hookedCanvas As GH_Canvas = Nothing
    Private _resyncing As Boolean = False

    ''' <summary>The part's preview shows: it sits in a document and is not hidden.</summary>
    Friend Function IsEffectivelyPreviewed(part As GraphPartComp) As Boolean
        Return part IsNot Nothing AndAlso part.OnPingDocument() IsNot Nothing AndAlso Not part.Hidden
    End Function

    ''' <summary>The Rhino document the part previews in is the active one, or none is recorded yet.</summary>
    Friend Function IsLinkedRhinoDocumentActive(part As GraphPartComp) As Boolean
        If part Is Nothing Then Return False
        Return part.PreviewRhinoDoc Is Nothing OrElse ReferenceEquals(part.PreviewRhinoDoc, RhinoDoc.ActiveDoc)
    End Function

    Friend Sub TryRedrawLinkedOrActiveDoc(part As GraphPartComp)
        ' A redraw is best effort: any failure is swallowed.
        Try
            Dim doc As RhinoDoc = If(part IsNot Nothing, part.PreviewRhinoDoc, Nothing)
            If doc Is Nothing Then doc = RhinoDoc.ActiveDoc
            If doc IsNot Nothing Then doc.Views.Redraw()
        Catch
        End Try
    End Sub

    ''' <summary>Hooks the document-switch events once; a new active canvas is hooked when it appears.</summary>
    Friend Sub EnsureDocumentSwitchHandlers()
        If Not _rhinoHooked Then
            _rhinoHooked = True
            AddHandler RhinoDoc.ActiveDocumentChanged, AddressOf OnDocumentSwitched
        End If
        Dim canvas As GH_Canvas = Instances.ActiveCanvas
        If canvas IsNot Nothing AndAlso Not ReferenceEquals(canvas, _hookedCanvas) Then
            If _hookedCanvas IsNot Nothing Then RemoveHandler _hookedCanvas.DocumentChanged, AddressOf OnDocumentSwitched
            _hookedCanvas = canvas
            AddHandler canvas.DocumentChanged, AddressOf OnDocumentSwitched
        End If
    End Sub

    Private Sub OnDocumentSwitched(sender As Object, e As EventArgs)
        ' SyncViewportInteraction calls EnsureDocumentSwitchHandlers again; the flag keeps a switch
        ' raised meanwhile from recursing.
        If _resyncing Then Return
        _resyncing = True
        Try
            For Each part As GraphPartComp In GraphMouse.SnapshotParts()
                part.SyncViewportInteraction()
            Next
        Finally
            _resyncing = False
        End Try
    End Sub

    ''' <summary>The document is the one shown on the active canvas.</summary>
    Friend Function IsActiveGrasshopperCanvasDocument(doc As GH_Document) As Boolean
        If doc Is Nothing Then Return False
        Dim canvas As GH_Canvas = Instances.ActiveCanvas
        Return canvas IsNot Nothing AndAlso ReferenceEquals(canvas.Document, doc)
    End Function

End Module
