' Maps the current mouse position to client coordinates of a view in a Rhino document, and
' separately tells whether the cursor is over the Grasshopper canvas or document editor. Several
' screen-position sources and three mapping methods are tried, because they can disagree under
' high DPI. When Rhino reports a known client pick, every candidate and method pair is compared
' with that true point; the closest offset and the winning pair are stored in module-level fields.
' Later mapping calls try the stored pair first, fall back to a full scan, and add the stored
' offset, so results depend on whether a pick notification came first.
Imports System.Drawing
Imports Grasshopper
Imports Rhino
Imports Rhino.Display
Imports Rhino.UI

Module ViewportCursor
    Private Const RecentCallbackMs As Integer = 400

    ''' <summary>最近一次 Rhino 客户区拾取回调的时间戳（Environment.TickCount）。</summary>
    Private _lastCallbackTick As Integer = 0

    ''' <summary>校准得到的客户区偏移；当误差平方小于 2.5 时视为无偏移并清零。</summary>
    Private _fixX As Integer = 0
    Private _fixY As Integer = 0
    Private _hasFix As Boolean = False

    ''' <summary>上一次成功口径所在屏幕候选下标与映射方法；下一次优先使用，避免每帧在重叠子视口之间摇摆。</summary>
    Private _preferredCandidateIndex As Integer = -1
    Private _preferredMethod As Integer = -1

    ''' <summary>
    ''' Rhino 报告一次已知客户区拾取点时调用；据此校正客户区偏移。
    ''' </summary>
    Friend Sub NotifyRhinoClientPick(view As RhinoView, clientPt As Point)
        If view Is Nothing Then
            Return
        End If
        ' The timestamp is recorded before calibrating, so even a calibration that fails or throws
        ' still counts as a recent callback; exceptions are swallowed so the notification never
        ' throws to its caller.
        _lastCallbackTick = Environment.TickCount
        Try
            CalibrateFromKnownPick(view, clientPt)
        Catch
        End Try
    End Sub

    Friend Function HasRecentRhinoCallback() As Boolean
        If _lastCallbackTick = 0 Then
            Return False
        End If
        ' Widening to Long before subtracting avoids Integer overflow when TickCount wraps; a
        ' negative difference then reports False. Example: last 1000, now 1300 gives 300, under
        ' 400, so True.
        Dim elapsed As Long = CLng(Environment.TickCount) - _lastCallbackTick
        Return elapsed >= 0 AndAlso elapsed < RecentCallbackMs
    End Function

    Friend Function IsCursorOverGrasshopperUi() As Boolean
        Dim screenPt As Point
        Try
            screenPt = System.Windows.Forms.Control.MousePosition
        Catch
            Return False
        End Try

        ' Each window is tested in its own Try, so a failure looking up the canvas still lets the
        ' document editor be checked.
        Try
            If ControlContainsScreenPoint(Instances.ActiveCanvas, screenPt) Then
                Return True
            End If
        Catch
        End Try

        Try
            If ControlContainsScreenPoint(Instances.DocumentEditor, screenPt) Then
                Return True
            End If
        Catch
        End Try

        Return False
    End Function

    Private Function ControlContainsScreenPoint(ctrl As System.Windows.Forms.Control, screenPt As Point) As Boolean
        ' Hidden controls, or controls with no handle yet, are rejected before PointToClient,
        ' which needs a handle.
        If ctrl Is Nothing OrElse Not ctrl.IsHandleCreated OrElse Not ctrl.Visible Then
            Return False
        End If
        Try
            Dim clientPt As Point = ctrl.PointToClient(screenPt)
            Return ctrl.ClientRectangle.Contains(clientPt)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 高 DPI 下 Control.MousePosition 可能与 Rhino 报告的坐标不一致；优先使用 Rhino 报告值，否则退回 Control.MousePosition。
    ''' </summary>
    Friend Function GetScreenMouse() As Point
        Try
            Dim p As Rhino.Geometry.Point2d = MouseCursor.Location
            Return New Point(CInt(p.X), CInt(p.Y))
        Catch
            Return System.Windows.Forms.Control.MousePosition
        End Try
    End Function

    ''' <summary>Rhino 主窗口逻辑像素比例（相对于物理像素）；高 DPI 下用于校正输入屏幕坐标与客户区坐标。</summary>
    Friend Function TryGetLogicalPixelSize() As Single
        Try
            Dim lp As Single = RhinoEtoApp.MainWindow.LogicalPixelSize
            ' Values at or below 0.1 are treated as unusable and replaced by 1, which means no
            ' scaling.
            If lp > 0.1F Then
                Return lp
            End If
        Catch
        End Try
        Return 1.0F
    End Function

    ''' <summary>
    ''' 将当前鼠标屏幕坐标映射到 <paramref name="targetDoc" /> 中某视口的客户区坐标（跨子视口）；失败时返回 False。
    ''' 成功时把 <paramref name="clientPt" /> 加上校准偏移。
    ''' </summary>
    Friend Function TryMapToView(targetDoc As RhinoDoc, ByRef view As RhinoView, ByRef clientPt As Point,
                                 ByRef vp As RhinoViewport) As Boolean
        ' The method and candidate indices from the raw mapping are not used here.
        Dim usedMethod As Integer = -1
        Dim usedCand As Integer = -1
        If Not TryMapToViewRaw(targetDoc, view, clientPt, vp, usedMethod, usedCand) Then
            Return False
        End If
        ' After a near-exact calibration, _hasFix is True but the offsets are zero, so this adds
        ' nothing.
        If _hasFix Then
            clientPt = New Point(clientPt.X + _fixX, clientPt.Y + _fixY)
        End If
        Return True
    End Function

    Private Sub CalibrateFromKnownPick(view As RhinoView, trueClient As Point)
        Dim d As RhinoDoc = view.Document
        If d Is Nothing Then
            d = RhinoDoc.ActiveDoc
        End If
        If d Is Nothing Then
            Return
        End If

        ' Each candidate screen point is mapped by each of the three methods into this view's
        ' active viewport; strict less-than keeps the earliest pair on ties.
        Dim list As List(Of Point) = ScreenPointCandidates()
        Dim bestD As Double = Double.PositiveInfinity
        Dim bestFx As Integer = 0
        Dim bestFy As Integer = 0
        Dim bestM As Integer = -1
        Dim bestC As Integer = -1

        Dim vp As RhinoViewport = view.ActiveViewport
        If vp Is Nothing Then
            Return
        End If
        For i As Integer = 0 To list.Count - 1

            Dim sp As Point = list(i)
            For m As Integer = 0 To 2

                Dim mapped As Point
                If Not TryMapMethod(view, vp, sp, m, mapped) Then
                    Continue For
                End If
                Dim dx As Double = CDbl(trueClient.X) - mapped.X
                Dim dy As Double = CDbl(trueClient.Y) - mapped.Y
                Dim distSq As Double = dx * dx + dy * dy
                If distSq < bestD Then
                    bestD = distSq
                    ' Example: true (105,40) and mapped (100,38) give offset (5,2) with distSq = 29.
                    bestFx = CInt(dx)
                    bestFy = CInt(dy)
                    bestM = m
                    bestC = i
                End If
            Next

        Next

        ' Nothing mapped, or a best error above 14400 squared pixels (120 pixels), leaves the
        ' previous calibration and preferences untouched.
        If bestM < 0 OrElse bestD > 14400.0 Then
            Return
        End If

        ' The winning pair is remembered even when the offset is zeroed below.
        _preferredMethod = bestM
        _preferredCandidateIndex = bestC
        _fixX = bestFx
        _fixY = bestFy
        ' Example: an offset of (1,1) gives distSq 2 and is zeroed, while (1,2) gives 5 and is
        ' kept.
        If bestD < 2.5 Then
            _fixX = 0
            _fixY = 0
        End If
        _hasFix = True
    End Sub

    Private Function TryMapToViewRaw(targetDoc As RhinoDoc, ByRef view As RhinoView, ByRef clientPt As Point,
                                 ByRef vp As RhinoViewport, ByRef usedMethod As Integer, ByRef usedCand As Integer) As Boolean
        ' Outputs are reset first so every False path hands back empty values.
        view = Nothing
        clientPt = Point.Empty
        vp = Nothing
        usedMethod = -1
        usedCand = -1
        If targetDoc Is Nothing Then
            Return False
        End If
        Dim screenList As List(Of Point) = ScreenPointCandidates()

        ' The stored candidate index is bounds-checked because the candidate list can change
        ' length between calls, depending on deduplication and DPI scale. The first view in
        ' enumeration order that accepts the point wins.
        If _preferredCandidateIndex >= 0 AndAlso _preferredCandidateIndex < screenList.Count AndAlso _preferredMethod >= 0 Then
            Dim sp0 As Point = screenList(_preferredCandidateIndex)
            Dim cb0 As Point
            For Each v0 As RhinoView In targetDoc.Views
                If v0 Is Nothing OrElse v0.Document IsNot targetDoc Then
                    Continue For
                End If
                Dim vp0 As RhinoViewport = v0.ActiveViewport
                If vp0 Is Nothing Then
                    Continue For
                End If
                If TryMapMethod(v0, vp0, sp0, _preferredMethod, cb0) Then
                    view = v0
                    clientPt = cb0
                    vp = vp0
                    usedMethod = _preferredMethod
                    usedCand = _preferredCandidateIndex
                    Return True
                End If
            Next
        End If

        ' Fallback order is candidate, then view, then method 0 to 2; only views whose Document is
        ' targetDoc are considered, and the first success returns.
        For i As Integer = 0 To screenList.Count - 1
            Dim sp As Point = screenList(i)
            Dim cb As Point

            For Each rv As RhinoView In targetDoc.Views
                If rv Is Nothing OrElse rv.Document IsNot targetDoc Then
                    Continue For
                End If
                Dim vp2 As RhinoViewport = rv.ActiveViewport
                If vp2 Is Nothing Then
                    Continue For
                End If
                For m As Integer = 0 To 2
                    If TryMapMethod(rv, vp2, sp, m, cb) Then
                        view = rv
                        clientPt = cb
                        vp = vp2
                        usedMethod = m
                        usedCand = i
                        Return True
                    End If
                Next
            Next
        Next
        Return False
    End Function

    Private Function TryMapMethod(view As RhinoView, vp As RhinoViewport, screenPt As Point, method As Integer,
                                  ByRef clientPt As Point) As Boolean
        clientPt = Point.Empty
        ' A view with an empty screen rectangle or an empty viewport cannot be mapped by any
        ' method.
        Dim scr As Rectangle = view.ScreenRectangle

        If scr.Width <= 0 OrElse scr.Height <= 0 Then
            Return False
        End If
        Dim vsz As Size = vp.Size
        If vsz.Width <= 0 OrElse vsz.Height <= 0 Then
            Return False
        End If
        Select Case method

            ' Method 0 subtracts the screen position of the client origin; method 1 uses
            ' ScreenToClient; the other value scales the offset inside ScreenRectangle to the
            ' viewport size.
            Case 0
                Dim origin As Point
                Try
                    origin = view.ClientToScreen(New Point(0, 0))
                Catch
                    Return False
                End Try
                clientPt = New Point(screenPt.X - origin.X, screenPt.Y - origin.Y)
            Case 1
                Try
                    clientPt = view.ScreenToClient(screenPt)
                Catch
                    Return False
                End Try

            Case Else
                If Not scr.Contains(screenPt) Then
                    Return False
                End If
                ' Example: scr.Left 100, width 800, viewport width 1600, screen X 300 gives
                ' (300-100)*1600/800 = 400.
                clientPt = New Point(CInt((CDbl(screenPt.X) - scr.Left) * vsz.Width / scr.Width),
                                     CInt((CDbl(screenPt.Y) - scr.Top) * vsz.Height / scr.Height))
        End Select

        Dim inRect As Boolean = scr.Contains(screenPt)
        Dim coordsOk As Boolean = IsReasonableClientPoint(clientPt, vsz)

        ' Methods 0 and 1 need the result within the viewport margin, even when the screen point
        ' lies outside the view's rectangle. Method 2 has already required the point to be inside
        ' the rectangle, so it passes even when the scaled result falls outside that margin.
        If Not inRect AndAlso Not coordsOk Then
            Return False
        End If

        If Not coordsOk AndAlso method <> 2 Then
            Return False
        End If

        Return True
    End Function

    Private Function IsReasonableClientPoint(pt As Point, sz As Size) As Boolean
        ' Allows an 8-pixel margin on every side; for an 800x600 viewport, X may run from -8 to
        ' 808.
        Return pt.X >= -8 AndAlso pt.Y >= -8 AndAlso pt.X <= sz.Width + 8 AndAlso pt.Y <= sz.Height + 8
    End Function

    Private Function ScreenPointCandidates() As List(Of Point)
        Dim raw As New List(Of Point)(8)
        Dim seen As New HashSet(Of Long)()
        Dim add = Sub(ByVal p As Point)
                      ' X fills the high 32 bits and Y the low 32; masking Y stops a negative Y
                      ' from sign-extending over X, so equal points share one key and insertion
                      ' order is kept.
                      Dim key As Long = (CLng(p.X) << 32) Xor (CLng(p.Y) And &HFFFFFFFFL)
                      If seen.Add(key) Then
                          raw.Add(p)
                      End If
                  End Sub
        ' Source order fixes candidate indices: Rhino's cursor first, then Eto, then WinForms, and
        ' duplicates keep their first slot.
        add(GetScreenMouse())
        Try
            Dim etoPos As Eto.Drawing.Point = Eto.Forms.Mouse.Position
            add(New Point(etoPos.X, etoPos.Y))
        Catch
        End Try
        Try
            add(System.Windows.Forms.Control.MousePosition)
        Catch
        End Try

        Dim logicalScale As Single = TryGetLogicalPixelSize()
        ' ToArray snapshots the raw points so the scaled points added here are not themselves
        ' rescaled. Example: scale 1.5 and (300,150) add (200,100) and (450,225).
        If Math.Abs(logicalScale - 1.0F) >= 0.05F Then
            For Each base As Point In raw.ToArray()
                add(New Point(CInt(CDbl(base.X) / logicalScale), CInt(CDbl(base.Y) / logicalScale)))
                add(New Point(CInt(CDbl(base.X) * logicalScale), CInt(CDbl(base.Y) * logicalScale)))
            Next
        End If

        Return raw
    End Function
End Module
