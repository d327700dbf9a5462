' Stand-in for the host (Grasshopper's canvas), which does not exist on Linux: object attributes
' that lay themselves out, paint and answer the mouse, and the canvas control that shows a document.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.GUI
    Public Class GH_CanvasMouseEvent
        Public ReadOnly Property Button As MouseButtons
        Public ReadOnly Property CanvasLocation As PointF
        Public Sub New(button As MouseButtons, canvasLocation As PointF)
            Me.Button = button : Me.CanvasLocation = canvasLocation
        End Sub
    End Class
End Namespace

Namespace Grasshopper.GUI.Canvas
    Public Enum GH_CanvasChannel
        Groups
        Wires
        Objects
        Overlay
    End Enum

    Public Enum GH_ObjectResponse
        Ignore
        Handled
        Capture
        Release
    End Enum

    ''' <summary>A control that shows one document: it paints wires then objects, routes the mouse to
    ''' the attributes under it, selects, wires outputs into inputs, deletes, shows a component's
    ''' messages in a tooltip, and opens context menus.</summary>
    Public Class GH_Canvas
        Inherits Control
        Private _doc As Kernel.GH_Document
        Private _captured As Kernel.IGH_Attributes
        Private _dragged As Kernel.IGH_Attributes
        Private _dragFrom As PointF
        Private _wireFrom As Kernel.IGH_Param
        Private _wireEnd As PointF
        Private ReadOnly _tip As New ToolTip()
        Private ReadOnly _rest As New Timer With {.Interval = 500}
        Private _tipText As String = ""
        Private _tipAt As System.Drawing.Point

        Public Event DocumentChanged As EventHandler

        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.FromArgb(212, 208, 200)
            AddHandler _rest.Tick, Sub()
                                       _rest.Stop()
                                       _tip.Show(_tipText, Me, _tipAt.X + 12, _tipAt.Y + 18)
                                   End Sub
        End Sub

        Private Sub HideTip()
            _rest.Stop()
            _tip.Hide(Me)
            _tipText = ""
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            HideTip()
        End Sub

        Public Property Document As Kernel.GH_Document
            Get
                Return _doc
            End Get
            Set(value As Kernel.GH_Document)
                If ReferenceEquals(_doc, value) Then Return
                _doc = value
                RaiseEvent DocumentChanged(Me, EventArgs.Empty)
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If _doc Is Nothing Then Return
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            Dim atts = _doc.Objects.Select(Function(o) o.Attributes).Where(Function(a) a IsNot Nothing).ToList()
            For Each a In atts : a.PerformLayout() : Next
            ' Only the Wires and Objects channels reach the attributes; Groups and Overlay are
            ' never passed, while Grasshopper's canvas renders those channels as well.
            For Each ch In {GH_CanvasChannel.Wires, GH_CanvasChannel.Objects}
                For Each a In atts : a.RenderToCanvas(Me, e.Graphics, ch) : Next
            Next
            ' A parameter on its own has its output grip on its right edge.
            For Each p In _doc.Objects.OfType(Of Kernel.IGH_Param)()
                Dim b = p.Attributes.Bounds
                e.Graphics.FillEllipse(Brushes.Black, b.Right - 4, b.Top + b.Height / 2 - 4, 8, 8)
            Next
            If _wireFrom IsNot Nothing Then
                Dim sb = _wireFrom.Attributes.Bounds
                Using pen As New Pen(Color.Black, 2.0F)
                    e.Graphics.DrawBezier(pen, sb.Right, sb.Top + sb.Height / 2, sb.Right + 40, sb.Top + sb.Height / 2, _wireEnd.X - 40, _wireEnd.Y, _wireEnd.X, _wireEnd.Y)
                End Using
            End If
        End Sub

        ''' <summary>The output under the point: a component's output strip, or the right edge of a
        ''' parameter on its own (a number slider among them).</summary>
        Private Function OutputAt(p As PointF) As Kernel.IGH_Param
            For Each o In _doc.Objects.Reverse()
                o.Attributes.PerformLayout()
                Dim b = o.Attributes.Bounds
                Dim c = TryCast(o, Kernel.GH_Component)
                If c IsNot Nothing Then
                    Dim hit = c.Params.Output.FirstOrDefault(Function(q) q.Attributes.Bounds.Contains(p))
                    If hit IsNot Nothing Then Return hit
                ElseIf TypeOf o Is Kernel.IGH_Param AndAlso New RectangleF(b.Right - 10, b.Top, 10, b.Height).Contains(p) Then
                    Return CType(o, Kernel.IGH_Param)
                End If
            Next
            Return Nothing
        End Function

        Private Function InputAt(p As PointF) As Kernel.IGH_Param
            Return _doc.Objects.OfType(Of Kernel.GH_Component)().SelectMany(Function(c) c.Params.Input).FirstOrDefault(Function(q) q.Attributes.Bounds.Contains(p))
        End Function

        Private Function Hit(p As PointF) As Kernel.IGH_Attributes
            If _doc Is Nothing Then Return Nothing
            Dim a = _doc.FindAttribute(p, True)
            Return If(a Is Nothing, Nothing, a.GetTopLevel)
        End Function

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            Focus()
            MyBase.OnMouseDown(e)
            ' Canvas locations here are the control's own pixels, with no zoom or pan, unlike
            ' Grasshopper's canvas, whose viewport maps control points to canvas points.
            Dim p As New PointF(e.X, e.Y)
            Dim a = Hit(p)
            If e.Button = MouseButtons.Right Then
                ShowObjectMenu(a, e.Location)
                Return
            End If
            If e.Button <> MouseButtons.Left OrElse _doc Is Nothing Then Return
            HideTip()
            _wireFrom = OutputAt(p)
            If _wireFrom IsNot Nothing Then
                _wireEnd = p
                Return
            End If
            If a IsNot Nothing AndAlso a.RespondToMouseDown(Me, New GH_CanvasMouseEvent(e.Button, p)) = GH_ObjectResponse.Capture Then
                _captured = a
                Return
            End If
            ' A press that nothing captured selects the object under the cursor, or clears the selection;
            ' with Shift it adds the object to the selection.
            For Each o In _doc.Objects
                ' Without Shift, every other object is deselected; Ctrl does not remove an object
                ' from the selection and there is no window selection, both of which Grasshopper's
                ' canvas offers.
                If (ModifierKeys And Keys.Shift) = 0 AndAlso o.Attributes IsNot Nothing AndAlso Not ReferenceEquals(o.Attributes, a) AndAlso o.Attributes.Selected Then o.Attributes.Selected = False
            Next
            If a IsNot Nothing Then
                If Not a.Selected Then a.Selected = True
                ' Only the pressed object is dragged, whereas Grasshopper moves every selected
                ' object together.
                _dragged = a : _dragFrom = p
            End If
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim p As New PointF(e.X, e.Y)
            If _wireFrom IsNot Nothing Then
                _wireEnd = p
                Invalidate()
            ElseIf _captured IsNot Nothing Then
                _captured.RespondToMouseMove(Me, New GH_CanvasMouseEvent(e.Button, p))
            ElseIf _dragged IsNot Nothing Then
                ' Dragging an object's body moves it.
                _dragged.Pivot = New PointF(_dragged.Pivot.X + p.X - _dragFrom.X, _dragged.Pivot.Y + p.Y - _dragFrom.Y)
                _dragFrom = p
                _dragged.ExpireLayout()
                Invalidate()
            ElseIf _doc IsNot Nothing Then
                ' While the cursor rests on a component, the tooltip shows its runtime messages.
                Dim a = Hit(p)
                Dim o = TryCast(If(a Is Nothing, Nothing, a.DocObject), Kernel.GH_ActiveObject)
                Dim text = If(o Is Nothing, "", String.Join(Environment.NewLine, {Kernel.GH_RuntimeMessageLevel.Error, Kernel.GH_RuntimeMessageLevel.Warning, Kernel.GH_RuntimeMessageLevel.Remark}.
                    SelectMany(Function(l) o.RuntimeMessages(l).Select(Function(m) l.ToString() & ": " & m))))
                If text <> _tipText Then
                    HideTip()
                    _tipText = text
                    _tipAt = e.Location
                    If text <> "" Then _rest.Start()
                End If
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            _dragged = Nothing
            If _wireFrom IsNot Nothing Then
                ' Released over another component's input, the output replaces that input's sources.
                Dim target = InputAt(New PointF(e.X, e.Y))
                If target IsNot Nothing AndAlso Kernel.TopLevel(target) IsNot Kernel.TopLevel(_wireFrom) Then
                    ' No modifier key changes this, while in Grasshopper Shift adds a wire beside
                    ' the existing ones and Ctrl removes one.
                    For Each s In target.Sources.ToArray() : target.RemoveSource(s) : Next
                    target.AddSource(_wireFrom)
                    Kernel.TopLevel(target).ExpireSolution(True)
                End If
                _wireFrom = Nothing
                Invalidate()
                Return
            End If
            If _captured Is Nothing Then Return
            If _captured.RespondToMouseUp(Me, New GH_CanvasMouseEvent(e.Button, New PointF(e.X, e.Y))) = GH_ObjectResponse.Release Then _captured = Nothing
        End Sub

        ''' <summary>The Delete key removes the selected objects from the document.</summary>
        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode <> Keys.Delete OrElse _doc Is Nothing Then Return
            For Each o In _doc.Objects.Where(Function(x) x.Attributes IsNot Nothing AndAlso x.Attributes.Selected).ToList()
                ' Objects are removed straight from the document and no undo record is made here,
                ' whereas a delete in Grasshopper can be undone.
                _doc.RemoveObject(o, False)
            Next
            _doc.NewSolution(False)
        End Sub

        ''' <summary>The object's own menu items, then the host's items that insert or remove variable parameters.</summary>
        Public Function BuildObjectMenu(att As Kernel.IGH_Attributes) As ContextMenuStrip
            If att Is Nothing OrElse att.DocObject Is Nothing Then Return Nothing
            Dim menu As New ContextMenuStrip()
            att.DocObject.AppendMenuItems(menu)
            Dim comp = TryCast(att.DocObject, Kernel.GH_Component)
            Dim vpc = TryCast(att.DocObject, Kernel.IGH_VariableParameterComponent)
            If comp Is Nothing OrElse vpc Is Nothing Then Return menu
            ' Grasshopper shows these insert and remove actions as buttons on a zoomed-in
            ' component; this canvas has no zoom, so they appear as context menu items.
            Kernel.GH_DocumentObject.Menu_AppendSeparator(menu)
            For Each side In {Kernel.GH_ParameterSide.Input, Kernel.GH_ParameterSide.Output}
                Dim list = If(side = Kernel.GH_ParameterSide.Input, comp.Params.Input, comp.Params.Output)
                Dim word = If(side = Kernel.GH_ParameterSide.Input, "input", "output")
                For i = 0 To list.Count
                    Dim index = i, sd = side
                    If vpc.CanInsertParameter(sd, index) Then
                        Kernel.GH_DocumentObject.Menu_AppendItem(menu, "Insert " & word & " at " & index, Sub(s, e) ZuiInsert(comp, sd, index))
                    End If
                Next
                For i = 0 To list.Count - 1
                    Dim index = i, sd = side
                    If vpc.CanRemoveParameter(sd, index) Then
                        Kernel.GH_DocumentObject.Menu_AppendItem(menu, "Remove " & word & " " & list(index).NickName, Sub(s, e) ZuiRemove(comp, sd, index))
                    End If
                Next
            Next
            Return menu
        End Function

        Private Sub ShowObjectMenu(att As Kernel.IGH_Attributes, location As System.Drawing.Point)
            Dim menu = BuildObjectMenu(att)
            If menu IsNot Nothing Then menu.Show(Me, location)
        End Sub

        ''' <summary>Inserts the parameter the component creates for that slot, as the zoomable UI does.</summary>
        Public Shared Sub ZuiInsert(comp As Kernel.GH_Component, side As Kernel.GH_ParameterSide, index As Integer)
            Dim vpc = CType(comp, Kernel.IGH_VariableParameterComponent)
            If Not vpc.CanInsertParameter(side, index) Then Return
            Dim p = vpc.CreateParameter(side, index)
            If p Is Nothing Then Return
            If side = Kernel.GH_ParameterSide.Input Then comp.Params.RegisterInputParam(p, index) Else comp.Params.RegisterOutputParam(p, index)
            ZuiDone(comp, vpc)
        End Sub

        Public Shared Sub ZuiRemove(comp As Kernel.GH_Component, side As Kernel.GH_ParameterSide, index As Integer)
            Dim vpc = CType(comp, Kernel.IGH_VariableParameterComponent)
            If Not vpc.CanRemoveParameter(side, index) OrElse Not vpc.DestroyParameter(side, index) Then Return
            If side = Kernel.GH_ParameterSide.Input Then
                comp.Params.UnregisterInputParameter(comp.Params.Input(index), True)
            Else
                comp.Params.UnregisterOutputParameter(comp.Params.Output(index), True)
            End If
            ZuiDone(comp, vpc)
        End Sub

        Private Shared Sub ZuiDone(comp As Kernel.GH_Component, vpc As Kernel.IGH_VariableParameterComponent)
            vpc.VariableParameterMaintenance()
            comp.Params.OnParametersChanged()
            comp.ExpireSolution(True)
        End Sub
    End Class
End Namespace

Namespace Grasshopper.Kernel
    Public Interface IGH_Attributes
        Property Bounds As RectangleF
        Property Pivot As PointF
        Property Selected As Boolean
        ReadOnly Property DocObject As IGH_DocumentObject
        ReadOnly Property GetTopLevel As IGH_Attributes
        Function IsPickRegion(point As PointF) As Boolean
        Sub ExpireLayout()
        Sub PerformLayout()
        Sub RenderToCanvas(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
        Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
        Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
        Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
    End Interface
End Namespace

Namespace Grasshopper.Kernel.Attributes
    Public MustInherit Class GH_Attributes(Of T As IGH_DocumentObject)
        Implements IGH_Attributes
        Private _layoutValid As Boolean
        Private _selected As Boolean

        Public ReadOnly Property Owner As T
        Public Property Bounds As RectangleF Implements IGH_Attributes.Bounds
        Public Property Pivot As PointF Implements IGH_Attributes.Pivot

        Protected Sub New(owner As T)
            Me.Owner = owner
        End Sub

        Public ReadOnly Property DocObject As IGH_DocumentObject Implements IGH_Attributes.DocObject
            Get
                Return Owner
            End Get
        End Property

        Public Overridable Property Selected As Boolean Implements IGH_Attributes.Selected
            Get
                Return _selected
            End Get
            Set(value As Boolean)
                _selected = value
            End Set
        End Property

        Public Overridable ReadOnly Property GetTopLevel As IGH_Attributes Implements IGH_Attributes.GetTopLevel
            Get
                Return Me
            End Get
        End Property

        Public Overridable Function IsPickRegion(point As PointF) As Boolean Implements IGH_Attributes.IsPickRegion
            Return Bounds.Contains(point)
        End Function

        Public Sub ExpireLayout() Implements IGH_Attributes.ExpireLayout
            _layoutValid = False
        End Sub

        Public Sub PerformLayout() Implements IGH_Attributes.PerformLayout
            If _layoutValid Then Return
            _layoutValid = True
            Layout()
        End Sub

        Protected Overridable Sub Layout()
            Bounds = New RectangleF(Pivot, New SizeF(80, 24))
        End Sub

        Public Sub RenderToCanvas(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel) Implements IGH_Attributes.RenderToCanvas
            Render(canvas, graphics, channel)
        End Sub

        Protected Overridable Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
            If channel <> GH_CanvasChannel.Objects Then Return
            DrawBox(graphics, Bounds, Owner.NickName, Selected, Color.FromArgb(200, 200, 200))
        End Sub

        Friend Shared Sub DrawBox(g As Graphics, r As RectangleF, text As String, selected As Boolean, fill As Color)
            Using br As New SolidBrush(If(selected, Color.FromArgb(140, 220, 140), fill)), pen As New Pen(Color.FromArgb(60, 60, 60), 1.5F)
                g.FillRectangle(br, r)
                g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height)
            End Using
            Using f As New Font(FontFamily.GenericSansSerif, 8.0F), sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                g.DrawString(text, f, Brushes.Black, r, sf)
            End Using
        End Sub

        Public Overridable Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_Attributes.RespondToMouseDown
            Return GH_ObjectResponse.Ignore
        End Function

        Public Overridable Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_Attributes.RespondToMouseMove
            Return GH_ObjectResponse.Ignore
        End Function

        Public Overridable Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_Attributes.RespondToMouseUp
            Return GH_ObjectResponse.Ignore
        End Function
    End Class

    ''' <summary>Attributes of a parameter on its own on the canvas.</summary>
    Public Class GH_FloatingParamAttributes
        Inherits GH_Attributes(Of IGH_Param)
        Public Sub New(owner As IGH_Param)
            MyBase.New(owner)
        End Sub
    End Class

    ''' <summary>Attributes of a component's parameter: a strip on its left or right edge.</summary>
    Public Class GH_LinkedParamAttributes
        Inherits GH_Attributes(Of IGH_Param)
        Private ReadOnly _parent As GH_Component
        Public Sub New(owner As IGH_Param, parent As GH_Component)
            MyBase.New(owner)
            _parent = parent
        End Sub
        Public Overrides ReadOnly Property GetTopLevel As IGH_Attributes
            Get
                Return _parent.Attributes
            End Get
        End Property
    End Class

    ''' <summary>A component: a box with its inputs down the left and its outputs down the right.</summary>
    Public Class GH_ComponentAttributes
        Inherits GH_Attributes(Of GH_Component)
        Private Const RowHeight As Single = 20.0F

        Public Sub New(owner As GH_Component)
            MyBase.New(owner)
        End Sub

        Protected Overrides Sub Layout()
            Dim rows = Math.Max(1, Math.Max(Owner.Params.Input.Count, Owner.Params.Output.Count))
            Dim b As New RectangleF(Pivot.X, Pivot.Y, 110.0F, rows * RowHeight)
            Bounds = b
            For Each side In {Owner.Params.Input, Owner.Params.Output}
                Dim h = b.Height / Math.Max(1, side.Count)
                For i = 0 To side.Count - 1
                    Dim x = If(side Is Owner.Params.Input, b.Left, b.Right - 30.0F)
                    side(i).Attributes.Bounds = New RectangleF(x, b.Top + i * h, 30.0F, h)
                Next
            Next
        End Sub

        ''' <summary>Wires from each input's sources, then the box with its nickname and parameter names.</summary>
        Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
            If channel = GH_CanvasChannel.Wires Then
                Using pen As New Pen(Color.FromArgb(90, 90, 90), 2.0F)
                    For Each p In Owner.Params.Input
                        For Each s In p.Sources
                            Dim sb = s.Attributes.Bounds, pb = p.Attributes.Bounds
                            graphics.DrawBezier(pen, sb.Right, sb.Top + sb.Height / 2, sb.Right + 40, sb.Top + sb.Height / 2,
                                                pb.Left - 40, pb.Top + pb.Height / 2, pb.Left, pb.Top + pb.Height / 2)
                        Next
                    Next
                End Using
                Return
            End If
            If channel <> GH_CanvasChannel.Objects Then Return
            Dim fill = Color.FromArgb(200, 200, 200)
            If Owner.RuntimeMessages(GH_RuntimeMessageLevel.Warning).Count > 0 Then fill = Color.FromArgb(255, 200, 90)
            If Owner.RuntimeMessages(GH_RuntimeMessageLevel.Error).Count > 0 Then fill = Color.FromArgb(240, 110, 90)
            DrawBox(graphics, Bounds, Owner.NickName, Selected, fill)
            Using f As New Font(FontFamily.GenericSansSerif, 7.0F)
                For Each p In Owner.Params.Input.Concat(Owner.Params.Output)
                    Dim pb = p.Attributes.Bounds
                    Using sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                        graphics.DrawString(p.NickName, f, Brushes.Black, pb, sf)
                    End Using
                Next
            End Using
        End Sub
    End Class

    ''' <summary>A number slider: a rail with a grip at the value; dragging the grip sets the value.</summary>
    Public Class GH_NumberSliderAttributes
        Inherits GH_Attributes(Of GH_NumberSlider)
        Private _dragging As Boolean

        Public Sub New(owner As GH_NumberSlider)
            MyBase.New(owner)
        End Sub

        Protected Overrides Sub Layout()
            Bounds = New RectangleF(Pivot, New SizeF(200, 20))
        End Sub

        Private ReadOnly Property Rail As RectangleF
            Get
                Return New RectangleF(Bounds.Left + 60, Bounds.Top, Bounds.Width - 66, Bounds.Height)
            End Get
        End Property

        Private Function ValueAt(x As Single) As Decimal
            Dim s = Owner.Slider
            Dim f = CDec(Math.Max(0, Math.Min(1, (x - Rail.Left) / Rail.Width)))
            Return s.Minimum + (s.Maximum - s.Minimum) * f
        End Function

        Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
            If channel <> GH_CanvasChannel.Objects Then Return
            Dim s = Owner.Slider
            DrawBox(graphics, Bounds, "", Selected, Color.FromArgb(230, 230, 230))
            Dim r = Rail
            Dim f = If(s.Maximum = s.Minimum, 0.0F, CSng((s.Value - s.Minimum) / (s.Maximum - s.Minimum)))
            Using pen As New Pen(Color.Black, 1.0F), font As New Font(FontFamily.GenericSansSerif, 7.0F)
                graphics.DrawLine(pen, r.Left, r.Top + r.Height / 2, r.Right, r.Top + r.Height / 2)
                graphics.FillEllipse(Brushes.Black, r.Left + r.Width * f - 5, r.Top + r.Height / 2 - 5, 10, 10)
                graphics.DrawString(Owner.NickName, font, Brushes.Black, Bounds.Left + 3, Bounds.Top + 4)
                graphics.DrawString(s.Value.ToString(Globalization.CultureInfo.InvariantCulture), font, Brushes.DimGray, r.Left + r.Width * f + 6, r.Top + 1)
            End Using
        End Sub

        Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If e.Button <> MouseButtons.Left OrElse Not Rail.Contains(e.CanvasLocation) Then Return GH_ObjectResponse.Ignore
            _dragging = True
            Owner.SetSliderValue(ValueAt(e.CanvasLocation.X))
            sender.Invalidate()
            Return GH_ObjectResponse.Capture
        End Function

        Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If Not _dragging Then Return GH_ObjectResponse.Ignore
            Owner.SetSliderValue(ValueAt(e.CanvasLocation.X))
            sender.Invalidate()
            Return GH_ObjectResponse.Handled
        End Function

        Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If Not _dragging Then Return GH_ObjectResponse.Ignore
            _dragging = False
            Return GH_ObjectResponse.Release
        End Function
    End Class
End Namespace
