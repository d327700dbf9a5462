Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Special
Imports GHConstrains.GraphPartComp

Public Class GraphPartAtt
    Inherits GH_ComponentAttributes

    Private ReadOnly _owner As GraphPartComp
    Private _bodyBounds As RectangleF
    Private _topGrip As RectangleF
    Private _bottomGrip As RectangleF
    Friend Shared ReadOnly JointWireColour As Color = Color.FromArgb(220, 100, 180, 230)
    Friend Shared ReadOnly RigidWireColour As Color = Color.FromArgb(220, 90, 170, 110)
    Friend Shared ReadOnly SyncSelectWireColour As Color = Color.FromArgb(255, 255, 70, 170)
    Friend Shared ReadOnly SyncSelectFrameColour As Color = Color.FromArgb(200, 255, 70, 170)
    Private Shared ReadOnly GripFill As Color = Color.FromArgb(255, 255, 255, 255)
    Private Shared ReadOnly GripEdge As Color = Color.FromArgb(255, 40, 40, 40)
    Private Shared ReadOnly DofSliderLabelFont As New Font("Segoe UI", 7.0!, FontStyle.Bold)

    Private _linking As Boolean
    Private _linkFromPort As Integer
    Private _linkEnd As PointF


    ' Drag-release wire preview. Set during MouseMove while the release point hovers
    ' another part (GraphPartComp) or, for a constraint node, a GH_NumberSlider;
    ' highlighted by DrawHoverFrame and cleared on MouseUp.
    Private _hoverTarget As GraphPartComp = Nothing
    Private _hoverNumberSlider As GH_NumberSlider = Nothing


    Public Sub New(owner As GraphPartComp)
        MyBase.New(owner)
        _owner = owner
    End Sub

    ' Sync viewport interaction with the canvas selection.
    Public Overrides Property Selected As Boolean
        Get
            Return MyBase.Selected
        End Get
        Set(value As Boolean)
            ' Computed before assignment, so the redraw below runs only on a real change.
            ' SyncViewportInteraction still runs on every set.
            Dim changed As Boolean = (MyBase.Selected <> value)
            MyBase.Selected = value
            If _owner IsNot Nothing Then
                _owner.SyncViewportInteraction()
                ' When the selection changes, redraw the viewport and repaint the canvas.
                If changed Then
                    ViewportPreview.TryRedrawLinkedOrActiveDoc(_owner)
                    ' Repaint is best effort: a failure here is swallowed so the selection change
                    ' still completes.
                    Try
                        Dim canvas As GH_Canvas = Instances.ActiveCanvas
                        If canvas IsNot Nothing Then canvas.Invalidate()
                    Catch
                    End Try
                End If
            End If
        End Set
    End Property

    ' Compute the base body bounds, then place grip markers above the top edge and
    ' below the bottom edge, and expand the attribute bounds so they include the grips.
    Protected Overrides Sub Layout()
        MyBase.Layout()

        ' Keep the unexpanded rect before Bounds is inflated. Rendering, hover frames and
        ' drop-port detection all depend on the real body size.
        _bodyBounds = Bounds

        Const gripSize As Single = 10.0!
        Const lineGap As Single = 5.0!

        ' Grips sit just above the top edge / just below the bottom edge, centred
        ' horizontally over the body.
        Dim cx As Single = _bodyBounds.Left + _bodyBounds.Width * 0.5!
        ' The grip centre sits 6.5 units outside the body edge, so the 10-unit grip spans Top-11.5
        ' to Top-1.5 (and Bottom+1.5 to Bottom+11.5). Both stay inside the 14-unit margin added
        ' below.
        Dim gripTopCy As Single = _bodyBounds.Top - lineGap - 1.5!
        Dim gripBotCy As Single = _bodyBounds.Bottom + lineGap + 1.5!
        _topGrip = New RectangleF(cx - gripSize * 0.5!, gripTopCy - gripSize * 0.5!, gripSize, gripSize)
        _bottomGrip = New RectangleF(cx - gripSize * 0.5!, gripBotCy - gripSize * 0.5!, gripSize, gripSize)

        ' Inflate so RespondToMouseDown receives clicks inside the grip area (uses Attributes.Bounds).
        Dim expanded As RectangleF = _bodyBounds
        ' Grows the bounds by 14 on each side: Y moves up 14 and Height grows by 28. If gripSize
        ' or lineGap grows past this margin, the grips stick out of Bounds and stop receiving
        ' clicks.
        expanded.Y -= 14.0!
        expanded.Height += 28.0!
        Bounds = expanded
    End Sub

    ' Claim the grip areas as part of this component's pick region.
    Public Overrides Function IsPickRegion(point As PointF) As Boolean
        If _topGrip.Contains(point) OrElse _bottomGrip.Contains(point) Then Return True
        Return MyBase.IsPickRegion(point)
    End Function

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
        ' Wires first on Wires channel (underneath ports).
        If channel = GH_CanvasChannel.Wires Then
            ' These draw calls run before the base render, so the wires sit underneath anything
            ' the base paints on this channel.
            DrawGraphWires(graphics)
            DrawDofSliderWires(graphics)
            If _linking Then
                DrawRubberBand(graphics)
                DrawHoverFrame(graphics)
            End If
            ' No early return — let base draw the wires channel too.
        End If

        If channel = GH_CanvasChannel.Objects Then
            ' Temporarily set Bounds to the body so base draws the component shape at
            ' body size (not grip-expanded size), then restore it.
            Dim savedB As RectangleF = Bounds
            ' Bounds must be restored right after the base render. Picking, mouse routing and
            ' peers' hover frames read the expanded Bounds.
            Bounds = _bodyBounds
            MyBase.Render(canvas, graphics, channel)
            Bounds = savedB

            DrawGrip(graphics, _topGrip)
            DrawGrip(graphics, _bottomGrip)
            DrawSyncPeerFrame(graphics)
            DrawDofSliderFramesAndLabels(graphics)
        Else
            MyBase.Render(canvas, graphics, channel)
        End If
    End Sub

    ' Pink outline on the body rect when we are NOT selected yet one of our
    ' edge-linked neighbours IS selected. Reruns every Object-channel paint, so
    ' the frame appears and disappears as the selection changes.
    Private Sub DrawSyncPeerFrame(graphics As Graphics)
        If graphics Is Nothing OrElse _owner Is Nothing Then Return
        If _owner.IsSelectedOnCanvas() Then Return
        If Not _owner.IsNeighbourOfSelected() Then Return

        ' _bodyBounds is the painted rect; fall back to Bounds if the layout
        ' hasn't run yet on a freshly-added part.
        Dim b As RectangleF = _bodyBounds
        ' Before Layout has run, _bodyBounds is empty, so the frame uses Bounds instead.
        If b.Width <= 0.0! OrElse b.Height <= 0.0! Then b = Bounds
        b.Inflate(3.0!, 3.0!)
        Using pen As New Pen(SyncSelectFrameColour, 2.0!)
            graphics.DrawRectangle(pen, b.X, b.Y, b.Width, b.Height)
        End Using
    End Sub

    ' Circular grip: white fill with a dark edge.
    Private Sub DrawGrip(graphics As Graphics, grip As RectangleF)
        If graphics Is Nothing OrElse grip.Width <= 0.0! Then Return
        graphics.SmoothingMode = SmoothingMode.AntiAlias
        Using br As New SolidBrush(GripFill)
            graphics.FillEllipse(br, grip)
        End Using
        Using pen As New Pen(GripEdge, 1.2!)
            graphics.DrawEllipse(pen, grip)
        End Using

        ' Edge-bearing grips get a small solid dot — a free grip stays hollow.
        ' The dot is pink when an attached edge touches a selected part, else joint blue.
        If _owner IsNot Nothing AndAlso HasEdgeOnGrip(grip) Then
            Dim inner As RectangleF = grip
            inner.Inflate(-2.5!, -2.5!)
            Using br As New SolidBrush(GripDotColour(grip))
                graphics.FillEllipse(br, inner)
            End Using
        End If

        ' Sync-leader marker (bottom grip only): a green ring around the grip.
        If _owner IsNot Nothing AndAlso _owner.SyncLeader AndAlso grip = _bottomGrip Then
            Using pen As New Pen(Color.FromArgb(220, 40, 140, 80), 1.6!)
                graphics.DrawEllipse(pen, grip)
            End Using
        End If
    End Sub

    ' Dot colour for the grip's edge indicator:
    ' pink when a bearing edge at this grip touches a selected part, else the wire colour.
    Private Function GripDotColour(grip As RectangleF) As Color
        If GripHasHighlightedEdge(grip) Then Return SyncSelectWireColour
        Return WireColourFor(_owner)
    End Function

    ' True if any edge bearing at this grip has a selected endpoint (us or the
    ' neighbour). Mirrors the wire-render highlight rule so the dot colour and
    ' the wire colour flip together.
    Private Function GripHasHighlightedEdge(grip As RectangleF) As Boolean
        If _owner Is Nothing OrElse _owner.NeedsCopyRemap() Then Return False
        ' Grip identity is decided by rect value equality with _topGrip. That grip is PortTop,
        ' anything else is PortBottom.
        Dim filterPort As Integer = If(grip = _topGrip, PortTop, PortBottom)
        Dim doc As GH_Document = _owner.OnPingDocument()
        If doc Is Nothing Then Return False
        For Each edge As GraphEdgeRec In _owner.Edges
            If edge.MyPort <> filterPort Then Continue For
            ' Selection of this part only counts once an edge on this port has been found, so a
            ' free grip never turns pink.
            If _owner.IsSelectedOnCanvas() Then Return True
            Dim other As GraphPartComp = TryCast(doc.FindObject(edge.OtherId, True), GraphPartComp)
            If other IsNot Nothing AndAlso other.IsSelectedOnCanvas() Then Return True
        Next
        Return False
    End Function

    ' True if a constraint node has DoF-slider links, or if any edge bears at this
    ' grip's port. Used by DrawGrip to gate the edge dot.
    Private Function HasEdgeOnGrip(grip As RectangleF) As Boolean
        If _owner Is Nothing OrElse _owner.NeedsCopyRemap() Then Return False
        If TypeOf _owner Is ConstraintNodeComp Then
            Dim cnode As ConstraintNodeComp = CType(_owner, ConstraintNodeComp)
            ' A constraint node with slider links shows the dot on both grips, not only on the
            ' bottom grip that anchors the slider wires.
            If cnode.HasDofSliderLinks() Then Return True
        End If
        Dim port As Integer = If(grip = _topGrip, PortTop, PortBottom)
        For Each e As GraphEdgeRec In _owner.Edges
            If e.MyPort = port Then Return True
        Next
        Return False
    End Function

    ' Per-component wire colour. Always returns the joint blue.
    Private Shared Function WireColourFor(part As GraphPartComp) As Color
        Return JointWireColour
    End Function

    ' Live edge colour: green when both endpoints are constraint links, else joint blue.
    Private Shared Function EdgeColour(a As GraphPartComp, b As GraphPartComp) As Color
        If TypeOf a Is ConstraintLinkComp AndAlso TypeOf b Is ConstraintLinkComp Then Return RigidWireColour
        Return JointWireColour
    End Function

    ' Hover-target preview rectangle during drag-release-wire. Draws a thin dashed
    ' outline around whatever we would land on if MouseUp fired right now:
    '   - a GH_NumberSlider on canvas (toggle a DoF slider link), or
    '   - a GraphPartComp partner (toggle an edge).
    Private Sub DrawHoverFrame(graphics As Graphics)
        If graphics Is Nothing Then Return

        ' Number-slider hover takes precedence when both are set.
        If _hoverNumberSlider IsNot Nothing AndAlso _hoverNumberSlider.Attributes IsNot Nothing Then
            Dim r As RectangleF = _hoverNumberSlider.Attributes.Bounds
            r.Inflate(3.0!, 3.0!)
            Using pen As New Pen(JointWireColour, 1.5!)
                pen.DashStyle = DashStyle.Dash
                graphics.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height)
            End Using
            Return
        End If

        If _hoverTarget Is Nothing OrElse _hoverTarget.Attributes Is Nothing Then Return

        Dim rect As RectangleF = _hoverTarget.Attributes.Bounds
        ' Prefer the target part's painted body over its grip-inflated
        ' Bounds, so the dashed hover frame tracks the visible body rect.
        Dim tgtAtt As GraphPartAtt = TryCast(_hoverTarget.Attributes, GraphPartAtt)
        ' A zero body width means the target has not been laid out, so its full Bounds are used
        ' instead.
        If tgtAtt IsNot Nothing AndAlso tgtAtt._bodyBounds.Width > 0.0! Then
            rect = tgtAtt._bodyBounds
        End If
        rect.Inflate(3.0!, 3.0!)
        ' The frame uses the colour the new wire would get, so linking two constraint links
        ' previews green.
        Using pen As New Pen(EdgeColour(_owner, _hoverTarget), 1.5!)
            pen.DashStyle = DashStyle.Dash
            graphics.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height)
        End Using
    End Sub

    Private Sub DrawGraphWires(graphics As Graphics)
        If _owner Is Nothing Then Return
        ' Edges of a part awaiting remap can still name other parts' Guids. Drawing them now would
        ' connect to the wrong parts.
        If _owner.NeedsCopyRemap() Then
            ' Pasted / duplicated part whose edges still point at the original parts:
            ' request a remap and skip drawing this cycle.
            GraphPartComp.RequestCopyRemap(_owner.OnPingDocument())
            Return
        End If
        If _owner.Edges Is Nothing OrElse _owner.Edges.Count = 0 Then Return
        Dim doc As GH_Document = _owner.OnPingDocument()
        If doc Is Nothing Then Return

        For Each edge As GraphEdgeRec In _owner.Edges
            ' Draw each edge once: only from the lower-Guid side.
            If _owner.InstanceGuid.CompareTo(edge.OtherId) > 0 Then Continue For
            Dim other = TryCast(doc.FindObject(edge.OtherId, True), GraphPartComp)
            If other Is Nothing OrElse other.Attributes Is Nothing Then Continue For
            ' A peer awaiting remap is skipped the same way as this part, so a half-remapped pair
            ' draws no wire.
            If other.NeedsCopyRemap() Then Continue For   ' peer still awaiting remap

            ' Anchor wires at the grip the edge claims on each side: myPort on self,
            ' otherPort on the peer.
            Dim a As PointF = GripCenterForPort(Me, edge.MyPort)
            Dim b As PointF = GripCenterOf(other, edge.OtherPort)
            ' Thick solid pink wire when this edge touches a selected part;
            ' otherwise a thin dashed wire in the edge colour.
            Dim isHot As Boolean = _owner.IsSelectedOnCanvas() OrElse other.IsSelectedOnCanvas()
            Dim wireColour As Color = If(isHot, SyncSelectWireColour, EdgeColour(_owner, other))
            Dim wireWidth As Single = If(isHot, 2.6!, 1.4!)
            Using pen As New Pen(wireColour, wireWidth)
                pen.DashStyle = If(isHot, DashStyle.Solid, DashStyle.Dash)
                graphics.DrawLine(pen, a, b)
            End Using
        Next
    End Sub

    ' Paint the constraint node's DoF-slider links as dashed wires from the
    ' bottom grip to the centre of each linked slider.
    Private Sub DrawDofSliderWires(graphics As Graphics)
        Dim cnode As ConstraintNodeComp = TryCast(_owner, ConstraintNodeComp)
        ' Only constraint nodes carry slider links. Other parts return here without drawing.
        If cnode Is Nothing OrElse Not cnode.HasDofSliderLinks() Then Return
        Dim doc As GH_Document = cnode.OnPingDocument()
        If doc Is Nothing Then Return
        ' Slider wires always start at the bottom grip, whichever grip the link was dragged from.
        Dim anchor As PointF = GripCenter(_bottomGrip)
        Using pen As New Pen(JointWireColour, 1.4!)
            pen.DashStyle = DashStyle.Dash
            For Each gid In cnode.DofSliderLinks
                ' Links to sliders that no longer exist in the document are skipped silently.
                Dim ns As GH_NumberSlider = TryCast(doc.FindObject(gid, True), GH_NumberSlider)
                If ns Is Nothing OrElse ns.Attributes Is Nothing Then Continue For
                graphics.DrawLine(pen, anchor, NumberSliderAnchor(ns))
            Next
        End Using
    End Sub

    ' Outer dashed rect + channel-name label for each linked DoF slider. Labels come
    ' from DofSliderChannelLabel per position, for the active channels only.
    ' Colour matches DrawDofSliderWires (JointWireColour). The label is drawn to the
    ' left of the rect.
    Private Sub DrawDofSliderFramesAndLabels(graphics As Graphics)
        Dim cnode As ConstraintNodeComp = TryCast(_owner, ConstraintNodeComp)
        If cnode Is Nothing OrElse cnode.HasDofSliderLinks() = False Then Return
        Dim doc As GH_Document = cnode.OnPingDocument()
        If doc Is Nothing Then Return

        ' Iterate by position so we have both the slider and the channel label.
        Dim activeCount As Integer = cnode.ActiveDofSliderChannelCount()
        For i As Integer = 0 To cnode.DofSliderLinks.Count - 1
            Dim ns As GH_NumberSlider = TryCast(doc.FindObject(cnode.DofSliderLinks(i), True), GH_NumberSlider)
            If ns Is Nothing OrElse ns.Attributes Is Nothing Then Continue For

            Dim r As RectangleF = ns.Attributes.Bounds
            r.Inflate(3.0!, 3.0!)
            Using pen As New Pen(JointWireColour, 1.5!)
                pen.DashStyle = DashStyle.Dash
                graphics.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height)
            End Using

            If i < activeCount Then
                Dim lbl As String = cnode.DofSliderChannelLabel(i)
                If Not String.IsNullOrEmpty(lbl) Then
                    ' The label starts 12 units left of the frame. The -5 shifts it up to roughly
                    ' centre the 7 pt text on the slider's middle.
                    Dim labelPt As New PointF(r.Left - 12.0!, r.Top + r.Height * 0.5! - 5.0!)
                    Using br As New SolidBrush(JointWireColour)
                        graphics.DrawString(lbl, DofSliderLabelFont, br, labelPt)
                    End Using
                End If
            End If
        Next
    End Sub

    Private Shared Function NumberSliderAnchor(ns As GH_NumberSlider) As PointF
        Dim b As RectangleF = ns.Attributes.Bounds
        Return New PointF(b.Left + b.Width * 0.5!, b.Top + b.Height * 0.5!)
    End Function

    ' Rubber band during drag-release-wire.
    ' Anchor: the grip the user started from. Dashed pen + small solid end dot.
    Private Sub DrawRubberBand(graphics As Graphics)
        ' PortTop anchors at the top grip. Any other value anchors at the bottom grip.
        Dim srcAnchor As PointF = GripCenter(If(_linkFromPort = PortTop, _topGrip, _bottomGrip))
        Using pen As New Pen(JointWireColour, 1.5!)
            pen.DashStyle = DashStyle.Dash
            graphics.DrawLine(pen, srcAnchor, _linkEnd)
        End Using
        Using br As New SolidBrush(JointWireColour)
            graphics.FillEllipse(br, _linkEnd.X - 3.0!, _linkEnd.Y - 3.0!, 6.0!, 6.0!)
        End Using
    End Sub

    Private Shared Function GripCenter(grip As RectangleF) As PointF
        Return New PointF(grip.Left + grip.Width * 0.5!, grip.Top + grip.Height * 0.5!)
    End Function

    ' Wire-anchor centre for a port on a part's attribute grip.
    Private Shared Function GripCenterForPort(att As GraphPartAtt, port As Integer) As PointF
        Return GripCenter(If(port = PortTop, att._topGrip, att._bottomGrip))
    End Function

    ' Wire-anchor centre for port on another part's grip. Falls back to the bottom
    ' centre of its bounds if the peer's attributes haven't been laid out yet.
    Private Shared Function GripCenterOf(part As GraphPartComp, port As Integer) As PointF
        Dim att As GraphPartAtt = TryCast(part.Attributes, GraphPartAtt)
        ' A zero-width bottom grip means the peer has not run Layout yet, so its grip rects are
        ' still empty.
        If att IsNot Nothing AndAlso att._bottomGrip.Width > 0.0! Then
            Return GripCenterForPort(att, port)
        End If
        Dim b As RectangleF = part.Attributes.Bounds
        Return New PointF(b.Left + b.Width * 0.5!, b.Bottom)
    End Function

    ' ===== Input handlers — drag from a grip to link =====
    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
        ' The top grip is PortTop and the bottom grip PortBottom, the same numbering as the edge
        ' records. The bottom check runs second and wins if both grips contain the point.
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            Dim hitPort As Integer = PortNone
            If _topGrip.Contains(e.CanvasLocation) Then hitPort = PortTop
            If _bottomGrip.Contains(e.CanvasLocation) Then hitPort = PortBottom
            If hitPort <> PortNone Then
                ' Click only arms a drag — the toggle decision lives in MouseUp, once we
                ' know whether the user released over another part or a number slider.
                _linking = True
                _linkFromPort = hitPort
                _linkEnd = e.CanvasLocation
                _hoverTarget = Nothing
                _hoverNumberSlider = Nothing
                sender.Invalidate()
                ' Capture routes the following MouseMove and MouseUp events to this object until
                ' MouseUp returns Release, even when the cursor leaves this part.
                Return GH_ObjectResponse.Capture
            End If
        End If
        Return MyBase.RespondToMouseDown(sender, e)
    End Function

    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
        If _linking Then
            _linkEnd = e.CanvasLocation
            ' Hover state is reset on every move, so a target the cursor has left is not framed.
            _hoverTarget = Nothing
            _hoverNumberSlider = Nothing
            ' 1) GraphPart target — the default drag-release-wire preview.
            Dim hovered As GraphPartComp = FindPartAt(sender, e.CanvasLocation)
            ' Hovering over its own body is ignored, so a part never previews an edge to itself.
            If hovered IsNot Nothing AndAlso Not ReferenceEquals(hovered, _owner) Then
                _hoverTarget = hovered
            ElseIf TypeOf _owner Is ConstraintNodeComp Then
                ' 2) GH_NumberSlider on canvas — DoF slider toggle. Only a constraint
                '    node carries DoF slider links.
                Dim ns As GH_NumberSlider = FindNumberSliderAt(sender, e.CanvasLocation)
                If ns IsNot Nothing Then _hoverNumberSlider = ns
            End If
            sender.Invalidate()
            Return GH_ObjectResponse.Handled
        End If
        Return MyBase.RespondToMouseMove(sender, e)
    End Function

    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
        If _linking Then
            ' Cleared before any toggle. A release over empty canvas or over this part ends the
            ' drag with no change.
            _linking = False
            ' The drop target is resolved again from the release point rather than taken from the
            ' hover state. The result matches the last preview only when the mouse did not move
            ' after the last MouseMove.
            Dim hovered As GraphPartComp = FindPartAt(sender, e.CanvasLocation)
            ' Slider lookup only runs when no part was hit, so a part body
            ' wins over a slider at the drop point.
            Dim hoveredSlider As GH_NumberSlider = Nothing
            ' Only a constraint node can toggle slider links. For other parts, a drop on a slider
            ' does nothing.
            If hovered Is Nothing AndAlso TypeOf _owner Is ConstraintNodeComp Then
                hoveredSlider = FindNumberSliderAt(sender, e.CanvasLocation)
            End If
            _hoverTarget = Nothing
            _hoverNumberSlider = Nothing

            If hovered IsNot Nothing AndAlso Not ReferenceEquals(hovered, _owner) Then
                Dim port As Integer = PortAtDropPoint(hovered, e.CanvasLocation)
                _owner.ToggleEdgeWith(hovered, _linkFromPort, port)
            ElseIf hoveredSlider IsNot Nothing Then
                Dim cnode As ConstraintNodeComp = TryCast(_owner, ConstraintNodeComp)
                If cnode IsNot Nothing Then cnode.ToggleDofSliderSync(hoveredSlider)
            End If
            sender.Invalidate()
            ' Release ends the capture taken in MouseDown.
            Return GH_ObjectResponse.Release
        End If
        Return MyBase.RespondToMouseUp(sender, e)
    End Function

    ''' <summary>
    ''' A drop on a grip picks that grip's port. Otherwise the body's vertical half decides. For
    ''' example, body Top 100 and Height 40 give mid 120, so a drop at Y 110 gives PortTop. Without
    ''' target attributes of this type or a laid-out body, the default is PortBottom.
    ''' </summary>
    Private Shared Function PortAtDropPoint(target As GraphPartComp, pt As PointF) As Integer
        Dim att As GraphPartAtt = TryCast(target.Attributes, GraphPartAtt)
        If att IsNot Nothing Then
            If att._topGrip.Contains(pt) Then Return PortTop
            If att._bottomGrip.Contains(pt) Then Return PortBottom
            If att._bodyBounds.Height > 0.0! Then
                Dim mid As Single = att._bodyBounds.Top + att._bodyBounds.Height * 0.5!
                Return If(pt.Y < mid, PortTop, PortBottom)
            End If
        End If
        Return PortBottom
    End Function

    Private Shared Function FindPartAt(canvas As GH_Canvas, pt As PointF) As GraphPartComp
        Return TryCast(FindDocObjectAt(canvas, pt), GraphPartComp)
    End Function

    ' Position-based probe for a GH_NumberSlider on canvas. Used by the
    ' constraint-node drag-release-wire when no neighbour part was hit.
    Private Shared Function FindNumberSliderAt(canvas As GH_Canvas, pt As PointF) As GH_NumberSlider
        Return TryCast(FindDocObjectAt(canvas, pt), GH_NumberSlider)
    End Function

    Private Shared Function FindDocObjectAt(canvas As GH_Canvas, pt As PointF) As IGH_DocumentObject
        'Get the attributes under the cursor
        If canvas Is Nothing OrElse canvas.Document Is Nothing Then Return Nothing
        Dim att As IGH_Attributes = Nothing
        Try
            ' Any exception from the probe is treated as "nothing under the cursor".
            att = canvas.Document.FindAttribute(pt, True)
        Catch
            Return Nothing
        End Try
        If att Is Nothing Then Return Nothing

        'If the attributes are child attributes, get the top level attributes
        Try
            ' Probing can land on child attributes, such as a parameter grip. Climbing to the top
            ' level makes the hit resolve to the owning component.
            Dim topLevel = att.GetTopLevel
            If topLevel IsNot Nothing Then att = topLevel
        Catch
        End Try
        Return att.DocObject
    End Function
End Class
