' Stand-in for the host (Rhino's display), which does not exist on Linux: a view as a Windows Forms
' control with a parallel camera, a GDI+ display pipeline and display conduits.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Rhino.Geometry
Imports Rhino.UI

Namespace Rhino.Display
    Public Enum DepthMode
        Neutral
        AlwaysInFront
        AlwaysInBack
    End Enum

    Public Enum PointStyle
        Simple
        ControlPoint
        RoundSimple
        RoundControlPoint
        ActivePoint
        RoundActivePoint
    End Enum

    Public Class DisplayMaterial
        Public Property Diffuse As Color
        Public Property Transparency As Double
        Public Sub New(diffuse As Color, transparency As Double)
            Me.Diffuse = diffuse : Me.Transparency = transparency
        End Sub
    End Class

    ''' <summary>A parallel camera: it looks along CameraDirection at ViewCenter, PixelsPerUnit apart.</summary>
    Public Class RhinoViewport
        Private ReadOnly _view As RhinoView
        Private _dir As Vector3d = New Vector3d(0, 0, -1)
        ''' <summary>Host side: the world point at the middle of the view.</summary>
        Public Property ViewCenter As Point3d = Point3d.Origin
        ''' <summary>Host side: the zoom, in pixels per model unit.</summary>
        Public Property PixelsPerUnit As Double = 20.0

        Friend Sub New(view As RhinoView)
            _view = view
        End Sub

        Public ReadOnly Property Size As Size
            Get
                Return _view.ClientSize
            End Get
        End Property

        Public ReadOnly Property CameraDirection As Vector3d
            Get
                Return _dir
            End Get
        End Property

        ''' <summary>
        ''' This stub ignores updateTargetLocation and only turns the camera around ViewCenter,
        ''' whereas RhinoCommon uses it to choose whether the target or the camera location moves.
        ''' </summary>
        Public Function SetCameraDirection(cameraDirection As Vector3d, updateTargetLocation As Boolean) As Boolean
            If Not cameraDirection.Unitize() Then Return False
            _dir = cameraDirection
            Return True
        End Function

        ' Screen right and up as world vectors.
        Private Sub Frame(ByRef right As Vector3d, ByRef up As Vector3d)
            Dim back = -_dir
            Dim worldUp = If(Math.Abs(back.Z) > 0.999, Vector3d.YAxis, Vector3d.ZAxis)
            right = Vector3d.CrossProduct(worldUp, back) : right.Unitize()
            up = Vector3d.CrossProduct(back, right) : up.Unitize()
        End Sub

        Public Function WorldToClient(worldPoint As Point3d) As Point2d
            Dim r As Vector3d, u As Vector3d
            Frame(r, u)
            Dim v = worldPoint - ViewCenter
            Return New Point2d(Size.Width / 2.0 + (v * r) * PixelsPerUnit, Size.Height / 2.0 - (v * u) * PixelsPerUnit)
        End Function

        ''' <summary>The pick line through a client point, from in front of the scene to behind it.</summary>
        Public Function ClientToWorld(clientPoint As System.Drawing.Point) As Line
            Dim r As Vector3d, u As Vector3d
            Frame(r, u)
            Dim c = ViewCenter + r * ((clientPoint.X - Size.Width / 2.0) / PixelsPerUnit) + u * ((Size.Height / 2.0 - clientPoint.Y) / PixelsPerUnit)
            ' The pick line spans a fixed 10000 units on each side of ViewCenter, whereas
            ' RhinoCommon's runs between the near and far planes of the view frustum.
            Const depth As Double = 10000.0
            Return New Line(c - _dir * depth, c + _dir * depth)
        End Function

        Public Function GetWorldToScreenScale(pointInFrustum As Point3d, ByRef pixelsPerUnit As Double) As Boolean
            pixelsPerUnit = Me.PixelsPerUnit
            Return True
        End Function
    End Class

    Public Class DrawEventArgs
        Inherits EventArgs
        Public ReadOnly Property Display As DisplayPipeline
        Public ReadOnly Property Viewport As RhinoViewport
        Public Sub New(display As DisplayPipeline, viewport As RhinoViewport)
            Me.Display = display : Me.Viewport = viewport
        End Sub
    End Class

    ''' <summary>Draws on top of a view while Enabled.</summary>
    Public MustInherit Class DisplayConduit
        Friend Shared ReadOnly Active As New List(Of DisplayConduit)
        Private _enabled As Boolean

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
                Active.Remove(Me)
                If value Then Active.Add(Me)
            End Set
        End Property

        Protected Overridable Sub DrawForeground(e As DrawEventArgs)
        End Sub

        Friend Shared Sub DrawAllForeground(e As DrawEventArgs)
            For Each c In Active.ToArray()
                c.DrawForeground(e)
            Next
        End Sub
    End Class

    ''' <summary>Draws world geometry into GDI+ through a viewport's mapping.</summary>
    Public Class DisplayPipeline
        Private ReadOnly _g As Graphics
        Private ReadOnly _vp As RhinoViewport
        Public Property DepthMode As DepthMode = DepthMode.Neutral
        Public ReadOnly Property DepthTesting As Boolean = True
        Public ReadOnly Property DepthWriting As Boolean = True

        Public Sub New(graphics As Graphics, viewport As RhinoViewport)
            _g = graphics : _vp = viewport
            _g.SmoothingMode = SmoothingMode.AntiAlias
        End Sub

        ''' <summary>
        ''' Only the flag is stored, and no drawing here reads DepthTesting or DepthWriting, so
        ''' shapes cover each other in the order they are drawn, unlike RhinoCommon, where these
        ''' flags control the depth buffer.
        ''' </summary>
        Public Sub EnableDepthTesting(enable As Boolean)
            _DepthTesting = enable
        End Sub

        Public Sub EnableDepthWriting(enable As Boolean)
            _DepthWriting = enable
        End Sub

        Private Function P(w As Point3d) As PointF
            Dim s = _vp.WorldToClient(w)
            Return New PointF(CSng(s.X), CSng(s.Y))
        End Function

        Private Sub Polyline(pts As IEnumerable(Of Point3d), col As Color, thickness As Single, Optional closed As Boolean = False)
            Dim ps = pts.Where(Function(q) q.IsValid).Select(Function(q) P(q)).ToArray()
            If ps.Length < 2 Then Return
            Using pen As New Pen(col, Math.Max(1.0F, thickness))
                If closed Then _g.DrawPolygon(pen, ps) Else _g.DrawLines(pen, ps)
            End Using
        End Sub

        Public Sub DrawPoint(point As Point3d, style As PointStyle, radius As Integer, color As Color)
            If Not point.IsValid Then Return
            Dim c = P(point)
            Dim r = CSng(radius)
            Using br As New SolidBrush(color)
                If style = PointStyle.RoundSimple OrElse style = PointStyle.RoundActivePoint OrElse style = PointStyle.RoundControlPoint Then
                    _g.FillEllipse(br, c.X - r, c.Y - r, 2 * r, 2 * r)
                Else
                    _g.FillRectangle(br, c.X - r, c.Y - r, 2 * r, 2 * r)
                End If
            End Using
        End Sub

        Public Sub DrawLine(from As Point3d, [to] As Point3d, color As Color, thickness As Integer)
            Polyline({from, [to]}, color, thickness)
        End Sub

        Public Sub DrawCurve(curve As Curve, color As Color, thickness As Integer)
            If curve Is Nothing Then Return
            Dim d = curve.Domain
            Polyline(Enumerable.Range(0, 65).Select(Function(i) curve.PointAt(d.ParameterAt(i / 64.0))), color, thickness)
        End Sub

        Public Sub DrawCircle(circle As Circle, color As Color, thickness As Integer)
            Polyline(Enumerable.Range(0, 64).Select(Function(i) circle.PointAt(2 * Math.PI * i / 64.0)), color, thickness, True)
        End Sub

        ''' <summary>The sphere's outline as seen by the parallel camera.</summary>
        Public Sub DrawSphere(sphere As Sphere, color As Color)
            Dim c = P(sphere.Center)
            Dim r = CSng(sphere.Radius * _vp.PixelsPerUnit)
            Using pen As New Pen(color, 1.0F)
                _g.DrawEllipse(pen, c.X - r, c.Y - r, 2 * r, 2 * r)
            End Using
        End Sub

        Public Sub Draw2dText(text As String, color As Color, worldPosition As Point3d, middleJustified As Boolean, height As Integer)
            Dim c = P(worldPosition)
            Using f As New Font(FontFamily.GenericSansSerif, height, GraphicsUnit.Pixel), br As New SolidBrush(color)
                If middleJustified Then
                    Dim sz = _g.MeasureString(text, f)
                    c = New PointF(c.X - sz.Width / 2, c.Y - sz.Height / 2)
                End If
                _g.DrawString(text, f, br, c)
            End Using
        End Sub

        Public Sub DrawMeshWires(mesh As Mesh, color As Color)
            For Each f In mesh.Faces
                Polyline(f.Select(Function(i) mesh.Vertices(i)), color, 1, True)
            Next
        End Sub

        Public Sub DrawBrepWires(brep As Brep, color As Color, wireDensity As Integer)
            ' This stub ignores wireDensity and draws each box face as its four edges, whereas
            ' RhinoCommon uses the density for interior isocurves.
            For Each f In Brep.FaceIndices
                Polyline(f.Select(Function(i) brep.Corners(i)), color, 1, True)
            Next
        End Sub

        Public Sub DrawMeshShaded(mesh As Mesh, material As DisplayMaterial)
            Using br As New SolidBrush(Color.FromArgb(CInt(255 * (1 - material.Transparency)), material.Diffuse))
                For Each f In mesh.Faces
                    _g.FillPolygon(br, f.Select(Function(i) P(mesh.Vertices(i))).ToArray())
                Next
            End Using
        End Sub

        Public Sub DrawBrepShaded(brep As Brep, material As DisplayMaterial)
            Dim m = Mesh.CreateFromBrep(brep, MeshingParameters.FastRenderMesh)
            If m IsNot Nothing Then DrawMeshShaded(m(0), material)
        End Sub
    End Class

    ''' <summary>A view of one document: paints the Grasshopper preview and the conduits, and hands
    ''' its mouse events to the enabled mouse callbacks.</summary>
    Public Class RhinoView
        Inherits Control
        Public ReadOnly Property Document As RhinoDoc
        Public ReadOnly Property ActiveViewport As RhinoViewport

        Public Sub New(doc As RhinoDoc)
            Document = doc
            ActiveViewport = New RhinoViewport(Me)
            DoubleBuffered = True
            BackColor = Color.FromArgb(190, 190, 190)
            doc.ViewList.Add(Me)
        End Sub

        Public ReadOnly Property ScreenRectangle As Rectangle
            Get
                Return RectangleToScreen(ClientRectangle)
            End Get
        End Property

        Public Function ClientToScreen(clientPoint As System.Drawing.Point) As System.Drawing.Point
            Return PointToScreen(clientPoint)
        End Function

        Public Function ScreenToClient(screenPoint As System.Drawing.Point) As System.Drawing.Point
            Return PointToClient(screenPoint)
        End Function

        Public Sub Redraw()
            Invalidate()
        End Sub

        ''' <summary>Paints the preview of the Grasshopper document on the active canvas, then the conduits.</summary>
        Friend Sub PaintScene(g As Graphics)
            Dim dp As New DisplayPipeline(g, ActiveViewport)
            Dim canvas = Grasshopper.Instances.ActiveCanvas
            Dim ghDoc = If(canvas Is Nothing, Nothing, canvas.Document)
            If ghDoc IsNot Nothing Then
                Dim args As New Grasshopper.Kernel.GH_PreviewArgs(dp, ActiveViewport)
                Dim comps = ghDoc.Objects.OfType(Of Grasshopper.Kernel.GH_Component)().Where(Function(c) Not c.Hidden).ToList()
                For Each c In comps : c.DrawViewportMeshes(args) : Next
                For Each c In comps : c.DrawViewportWires(args) : Next
            End If
            DisplayConduit.DrawAllForeground(New DrawEventArgs(dp, ActiveViewport))
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            PaintScene(e.Graphics)
        End Sub

        Private Function Route(kind As Integer, e As MouseEventArgs) As Boolean
            Return MouseCallback.Dispatch(kind, New MouseCallbackEventArgs(Me, e.Button, e.Location))
        End Function

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            Focus()
            Route(0, e)
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            Route(1, e)
            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            Route(2, e)
            MyBase.OnMouseUp(e)
        End Sub
    End Class
End Namespace
