' Defines a plain snapshot of a joint's degrees of freedom, a small borderless popup for typing a
' numeric value for a constraint handle, and the plugin's assembly metadata for Grasshopper. The
' popup's constructor closes any editor already open, places itself next to a screen point, shows
' itself, and listens for mouse clicks on the active canvas. Enter parses the text and passes the
' number to the owner's CommitHandleNumeric. Escape or a canvas click ends the edit through
' EndHandleEdit. A shared reference keeps at most one editor open, and a flag makes sure the owner
' is called no more than once per edit.
Imports System.Reflection
Imports Grasshopper
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Rhino.Geometry
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Globalization

''' <summary>
''' Holds rotation about Z, slide distance, a ball quaternion and optional ball tilt angles by
''' value; when the tilt arguments are omitted they are zero and HasBallTiltCache is False.
''' </summary>
Friend Structure ConstraintDofSnapshot
    Public RotateZ As Double
    Public Slide As Double
    Public BallQ As Quaternion
    Public BallTiltX As Double
    Public BallTiltY As Double
    Public BallTiltZ As Double
    Public HasBallTiltCache As Boolean
    Public Sub New(rotateZ As Double, slide As Double, ball As Quaternion, Optional ballTiltX As Double = 0.0R, Optional ballTiltY As Double = 0.0R, Optional ballTiltZ As Double = 0.0R, Optional hasBallTiltCache As Boolean = False)
        Me.RotateZ = rotateZ
        Me.Slide = slide
        Me.BallQ = ball
        Me.BallTiltX = ballTiltX
        Me.BallTiltY = ballTiltY
        Me.BallTiltZ = ballTiltZ
        Me.HasBallTiltCache = hasBallTiltCache
    End Sub
End Structure

Friend Class FormConstraintValueBox
    Inherits Form

    ''' <summary>
    ''' The one open editor across all instances; it is cleared on commit, dismiss and form close.
    ''' </summary>
    Private Shared _active As FormConstraintValueBox
    Private _owner As ConstraintNodeComp
    Private _kind As ConstraintHandles.HandleKind
    Private WithEvents _box As TextBox
    Private _hookedCanvas As GH_Canvas
    ''' <summary>
    ''' Set once the edit has ended, so later canvas clicks, Enter or Escape presses, or a close do
    ''' not reach the owner a second time.
    ''' </summary>
    Private _committing As Boolean

    ''' <summary>Dismiss the single open inline editor (no commit) before another opens.</summary>
    Friend Shared Sub CloseActive()
        If _active IsNot Nothing AndAlso Not _active.IsDisposed Then
            ' _active is cleared before Close, and the flag is set so the closing editor ignores
            ' canvas clicks; no owner method is called, so the replaced edit neither commits nor
            ' ends.
            Dim dlg As FormConstraintValueBox = _active
            _active = Nothing
            Try
                dlg._committing = True
                dlg.Close()
            Catch
            End Try
        End If
    End Sub

    Public Sub New(screenLocation As System.Drawing.Point, owner As ConstraintNodeComp, kind As ConstraintHandles.HandleKind, initialText As String)
        ' Must run before this instance becomes _active, otherwise it would close the editor being
        ' built.
        CloseActive()
        _owner = owner
        _kind = kind

        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        AutoSize = False
        Size = New Size(88, 24)
        BackColor = Color.FromArgb(250, 250, 250)

        _box = New TextBox With {
            .BorderStyle = BorderStyle.FixedSingle,
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 9.0!),
            .Text = If(initialText, String.Empty)
        }
        Controls.Add(_box)
        ' The box sits 10 px right of the point and 24 px (its own height) above it, then is
        ' clamped into the working area; for example, a right edge of 1920 and X = 1900 gives X =
        ' 1920 - 88 = 1832.
        Dim pt = New System.Drawing.Point(screenLocation.X + 10, screenLocation.Y - 24)
        Dim wa = Screen.GetWorkingArea(pt)
        If pt.X < wa.Left Then pt.X = wa.Left
        If pt.Y < wa.Top Then pt.Y = wa.Top
        If pt.X + Width > wa.Right Then pt.X = Math.Max(wa.Left, wa.Right - Width)
        If pt.Y + Height > wa.Bottom Then pt.Y = Math.Max(wa.Top, wa.Bottom - Height)
        Location = pt

        _active = Me
        Show()
        _box.Focus()
        _box.SelectAll()
        ' Hooked after Show so that any later click on the canvas outside the box dismisses the
        ' edit.
        AttachCanvasHook()
    End Sub

    Private Sub AttachCanvasHook()
        Dim c = Instances.ActiveCanvas
        If c Is Nothing Then Return
        _hookedCanvas = c
        AddHandler _hookedCanvas.MouseDown, AddressOf OnCanvasMouseDown
    End Sub

    Private Sub DetachCanvasHook()
        If _hookedCanvas Is Nothing Then Return
        RemoveHandler _hookedCanvas.MouseDown, AddressOf OnCanvasMouseDown
        _hookedCanvas = Nothing
    End Sub

    Private Sub OnCanvasMouseDown(sender As Object, e As MouseEventArgs)
        If _committing Then Return
        Dismiss()
    End Sub

    Private Sub Box_KeyDown(sender As Object, e As KeyEventArgs) Handles _box.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            e.SuppressKeyPress = True
            Commit()
        ElseIf e.KeyCode = Keys.Escape Then
            e.Handled = True
            e.SuppressKeyPress = True
            Dismiss()
        End If
    End Sub

    Private Sub Commit()
        If _committing Then Return
        _committing = True
        Dim txt = If(_box IsNot Nothing, _box.Text, "").Trim()
        ' Removing the degree sign lets input such as "45°" parse as 45.
        txt = txt.Replace("°", "").Trim()
        Dim v As Double
        ' Invariant culture is tried first so "1.5" always works; current culture then accepts
        ' forms like "1,5". Empty or unparseable text closes without applying a value and ends
        ' the edit as Escape does.
        If Double.TryParse(txt, NumberStyles.Float, CultureInfo.InvariantCulture, v) OrElse
           Double.TryParse(txt, NumberStyles.Float, CultureInfo.CurrentCulture, v) Then
            If _owner IsNot Nothing Then _owner.CommitHandleNumeric(_kind, v)
        ElseIf _owner IsNot Nothing Then
            _owner.EndHandleEdit()
        End If
        ' The hook is removed here and again in OnFormClosed; the second call returns early
        ' because _hookedCanvas is already Nothing.
        DetachCanvasHook()
        _active = Nothing
        Try : Close() : Catch : End Try
    End Sub

    Private Sub Dismiss()
        If _committing Then Return
        _committing = True
        If _owner IsNot Nothing Then _owner.EndHandleEdit()
        DetachCanvasHook()
        _active = Nothing
        Try : Close() : Catch : End Try
    End Sub

    ''' <summary>
    ''' Covers closes that do not pass through Commit or Dismiss. ReferenceEquals keeps a newer
    ''' editor registered in _active from being cleared by an older one closing.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        DetachCanvasHook()
        If ReferenceEquals(_active, Me) Then _active = Nothing
        MyBase.OnFormClosed(e)
    End Sub

End Class

''' <summary>
''' Custom GrasshopperInfo class to provide metadata about the GHConstrains assembly
''' </summary>

Public Class GHConstrainsInfo
    Inherits GH_AssemblyInfo

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Skeleton"
        End Get
    End Property

    Public Overrides ReadOnly Property Icon As Drawing.Bitmap
        Get
            Return GraphPartComp.LoadEmbeddedIcon("GHConstrains.PackageIcon.png")
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Kinematic Link / Node skeleton with tip drag IK and canvas grip wiring."
        End Get
    End Property

    Public Overrides ReadOnly Property Id As Guid
        Get
            ' Fixed identifier that Grasshopper uses for this assembly, so it must stay the same
            ' between builds.
            Return New Guid("7c4e9a21-3f8b-4d2e-9a1c-55b8e0f3d700")
        End Get
    End Property

    Public Overrides ReadOnly Property AuthorName As String
        Get
            Return "BRADENO"
        End Get
    End Property

    Public Overrides ReadOnly Property AuthorContact As String
        Get
            Return String.Empty
        End Get
    End Property
End Class
