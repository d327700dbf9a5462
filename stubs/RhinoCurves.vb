' Stand-in for the host (RhinoCommon), which does not exist on Linux: geometry objects (curves,
' points, box breps, meshes) and the intersections the plug-in calls, with exact math.
Namespace Rhino.Geometry
    Public MustInherit Class GeometryBase
        Implements IDisposable

        Public ReadOnly Property Disposed As Boolean

        ''' <summary>
        ''' IsValid here only reports whether Dispose has been called, whereas RhinoCommon's IsValid
        ''' also checks the geometry itself.
        ''' </summary>
        Public Overridable ReadOnly Property IsValid As Boolean
            Get
                Return Not Disposed
            End Get
        End Property

        Public MustOverride Function Duplicate() As GeometryBase
        Public MustOverride Function Transform(xform As Transform) As Boolean
        Public MustOverride Function GetBoundingBox(accurate As Boolean) As BoundingBox

        ''' <summary>Moves every point of a point-based geometry in place.</summary>
        Friend Shared Function TransformPoints(points As IList(Of Point3d), xform As Transform) As Boolean
            For k = 0 To points.Count - 1
                Dim p = points(k)
                p.Transform(xform)
                points(k) = p
            Next
            Return True
        End Function

        ''' <summary>
        ''' This stub always returns True and leaves the object unchanged, whereas RhinoCommon may
        ''' convert the geometry into a deformable form.
        ''' </summary>
        Public Function MakeDeformable() As Boolean
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _Disposed = True
        End Sub
    End Class

    Public Class Point
        Inherits GeometryBase
        Public Property Location As Point3d
        Public Sub New(location As Point3d)
            Me.Location = location
        End Sub
        Public Overrides Function Duplicate() As GeometryBase
            Return New Point(Location)
        End Function
        Public Overrides Function Transform(xform As Transform) As Boolean
            Dim p = Location
            p.Transform(xform)
            Location = p
            Return True
        End Function
        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return New BoundingBox(Location, Location)
        End Function
    End Class

    Public MustInherit Class Curve
        Inherits GeometryBase

        Public MustOverride ReadOnly Property Domain As Interval
        Public MustOverride Function PointAt(t As Double) As Point3d
        ''' <summary>Unit tangent at t.</summary>
        Public MustOverride Function TangentAt(t As Double) As Vector3d
        Friend MustOverride Function LengthBetween(t0 As Double, t1 As Double) As Double
        Friend MustOverride Function ParameterAtLengthFromStart(length As Double) As Double
        Friend MustOverride Function ClosestParameter(testPoint As Point3d) As Double
        ''' <summary>Direction of curvature at t, or zero where the curve is straight.</summary>
        Friend Overridable Function CurvatureDirection(t As Double) As Vector3d
            Return Vector3d.Zero
        End Function

        Public ReadOnly Property PointAtStart As Point3d
            Get
                Return PointAt(Domain.T0)
            End Get
        End Property
        Public ReadOnly Property PointAtEnd As Point3d
            Get
                Return PointAt(Domain.T1)
            End Get
        End Property
        Public ReadOnly Property TangentAtStart As Vector3d
            Get
                Return TangentAt(Domain.T0)
            End Get
        End Property

        Public Function GetLength() As Double
            Return LengthBetween(Domain.T0, Domain.T1)
        End Function

        Public Function GetLength(subdomain As Interval) As Double
            Return LengthBetween(subdomain.Min, subdomain.Max)
        End Function

        ''' <summary>The parameter at the given arc length from the start; False outside [0, length].</summary>
        Public Function LengthParameter(segmentLength As Double, ByRef t As Double) As Boolean
            Dim full = GetLength()
            If segmentLength < -1.0E-12 OrElse segmentLength > full + 1.0E-12 Then Return False
            t = ParameterAtLengthFromStart(Math.Max(0, Math.Min(full, segmentLength)))
            Return True
        End Function

        Public Function PointAtLength(length As Double) As Point3d
            Dim t As Double
            If Not LengthParameter(length, t) Then Return Point3d.Unset
            Return PointAt(t)
        End Function

        Public Function ClosestPoint(testPoint As Point3d, ByRef t As Double) As Boolean
            If Not testPoint.IsValid Then Return False
            t = ClosestParameter(testPoint)
            Return True
        End Function

        ''' <summary>The closest pair of points between this curve and another.</summary>
        Public Function ClosestPoints(otherCurve As Curve, ByRef pointOnThisCurve As Point3d, ByRef pointOnOtherCurve As Point3d) As Boolean
            If otherCurve Is Nothing Then Return False
            Dim gap = Function(t As Double) PointAt(t).DistanceTo(otherCurve.PointAt(otherCurve.ClosestParameter(PointAt(t))))
            Dim d = Domain
            Const n As Integer = 512
            Dim best = 0, bestD = Double.MaxValue
            For i = 0 To n
                Dim g = gap(d.ParameterAt(i / n))
                If g < bestD Then bestD = g : best = i
            Next
            ' Golden-section search in the sample's neighbourhood.
            Dim lo = d.ParameterAt(Math.Max(0, best - 1) / n), hi = d.ParameterAt(Math.Min(n, best + 1) / n)
            Dim r = (Math.Sqrt(5) - 1) / 2
            For k = 1 To 100
                Dim m1 = hi - r * (hi - lo), m2 = lo + r * (hi - lo)
                If gap(m1) < gap(m2) Then hi = m2 Else lo = m1
            Next
            Dim tt = (lo + hi) / 2
            pointOnThisCurve = PointAt(tt)
            pointOnOtherCurve = otherCurve.PointAt(otherCurve.ClosestParameter(pointOnThisCurve))
            Return True
        End Function

        ''' <summary>Frame at t: X along the tangent, Y toward the curvature (or any normal).</summary>
        Public Function FrameAt(t As Double, ByRef plane As Plane) As Boolean
            Dim tan = TangentAt(t)
            If Not tan.IsValid OrElse tan.IsTiny() Then Return False
            Dim n = CurvatureDirection(t)
            If n.IsTiny() Then n = Vector3d.CrossProduct(If(Math.Abs(tan.Z) < 0.9, Vector3d.ZAxis, Vector3d.XAxis), tan)
            plane = New Plane(PointAt(t), tan, n)
            Return plane.IsValid
        End Function

        ''' <summary>Frame at t whose Z axis is the tangent.</summary>
        Public Function PerpendicularFrameAt(t As Double, ByRef plane As Plane) As Boolean
            Dim tan = TangentAt(t)
            If Not tan.IsValid OrElse tan.IsTiny() Then Return False
            plane = New Plane(PointAt(t), tan)
            Return plane.IsValid
        End Function

        Public Function DuplicateCurve() As Curve
            Return CType(Duplicate(), Curve)
        End Function
    End Class

    ''' <summary>Piecewise linear curve through points, the domain spread evenly over the segments.</summary>
    Public MustInherit Class SegmentCurve
        Inherits Curve
        Friend Pts As New List(Of Point3d)
        Friend Dom As Interval

        Public Overrides ReadOnly Property Domain As Interval
            Get
                Return Dom
            End Get
        End Property

        Private ReadOnly Property Segments As Integer
            Get
                Return Math.Max(1, Pts.Count - 1)
            End Get
        End Property

        ' Segment index and the local parameter in [0, 1] of a domain parameter.
        Private Sub Locate(t As Double, ByRef i As Integer, ByRef s As Double)
            Dim u = Dom.NormalizedParameterAt(t) * Segments
            u = Math.Max(0, Math.Min(Segments, u))
            i = Math.Min(Segments - 1, CInt(Math.Floor(u)))
            s = u - i
        End Sub

        Private Function ParamOf(i As Integer, s As Double) As Double
            Return Dom.ParameterAt((i + s) / Segments)
        End Function

        Public Overrides Function PointAt(t As Double) As Point3d
            Dim i As Integer, s As Double
            Locate(t, i, s)
            If Pts.Count < 2 Then Return Pts(0)
            Return Pts(i) + (Pts(i + 1) - Pts(i)) * s
        End Function

        Public Overrides Function TangentAt(t As Double) As Vector3d
            Dim i As Integer, s As Double
            Locate(t, i, s)
            If Pts.Count < 2 Then Return Vector3d.Zero
            Dim v = Pts(i + 1) - Pts(i)
            v.Unitize()
            Return v
        End Function

        Private Function LengthTo(t As Double) As Double
            Dim i As Integer, s As Double
            Locate(t, i, s)
            Dim l = 0.0
            For k = 0 To i - 1 : l += Pts(k).DistanceTo(Pts(k + 1)) : Next
            If Pts.Count >= 2 Then l += Pts(i).DistanceTo(Pts(i + 1)) * s
            Return l
        End Function

        Friend Overrides Function LengthBetween(t0 As Double, t1 As Double) As Double
            Return Math.Abs(LengthTo(t1) - LengthTo(t0))
        End Function

        Friend Overrides Function ParameterAtLengthFromStart(length As Double) As Double
            Dim acc = 0.0
            For k = 0 To Pts.Count - 2
                Dim sl = Pts(k).DistanceTo(Pts(k + 1))
                If acc + sl >= length AndAlso sl > 0 Then Return ParamOf(k, (length - acc) / sl)
                acc += sl
            Next
            Return Dom.T1
        End Function

        Friend Overrides Function ClosestParameter(testPoint As Point3d) As Double
            Dim bestT = Dom.T0, bestD = Double.MaxValue
            For k = 0 To Pts.Count - 2
                Dim ln As New Line(Pts(k), Pts(k + 1))
                Dim s = Math.Max(0, Math.Min(1, ln.ClosestParameter(testPoint)))
                Dim d = ln.PointAt(s).DistanceTo(testPoint)
                If d < bestD Then bestD = d : bestT = ParamOf(k, s)
            Next
            Return bestT
        End Function

        Public Overrides Function Transform(xform As Transform) As Boolean
            Return TransformPoints(Pts, xform)
        End Function

        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return New BoundingBox(Pts)
        End Function

        Protected Function CopyTo(Of T As SegmentCurve)(c As T) As T
            c.Pts = New List(Of Point3d)(Pts)
            c.Dom = Dom
            Return c
        End Function
    End Class

    Public Class LineCurve
        Inherits SegmentCurve
        Public Sub New(line As Line)
            Pts.Add(line.From) : Pts.Add(line.To)
            Dom = New Interval(0, line.Length)
        End Sub
        Public Overrides Function Duplicate() As GeometryBase
            Return CopyTo(New LineCurve(New Line(Pts(0), Pts(1))))
        End Function
    End Class

    Public Class PolylineCurve
        Inherits SegmentCurve
        Public Sub New(points As IEnumerable(Of Point3d))
            Pts.AddRange(points)
            Dom = New Interval(0, Math.Max(1, Pts.Count - 1))
        End Sub
        Public Overrides Function Duplicate() As GeometryBase
            Return CopyTo(New PolylineCurve(Pts))
        End Function
    End Class

    ''' <summary>An arc; the domain is the arc's angle interval [0, Angle].</summary>
    Public Class ArcCurve
        Inherits Curve
        Private _arc As Arc

        Public Sub New(arc As Arc)
            _arc = arc
        End Sub

        Public ReadOnly Property Arc As Arc
            Get
                Return _arc
            End Get
        End Property

        Public Overrides ReadOnly Property Domain As Interval
            Get
                Return New Interval(0, _arc.Angle)
            End Get
        End Property

        Public Overrides Function PointAt(t As Double) As Point3d
            Return _arc.PointAt(t)
        End Function

        Public Overrides Function TangentAt(t As Double) As Vector3d
            Return _arc.Plane.XAxis * -Math.Sin(t) + _arc.Plane.YAxis * Math.Cos(t)
        End Function

        Friend Overrides Function CurvatureDirection(t As Double) As Vector3d
            Return _arc.Plane.Origin - PointAt(t)
        End Function

        Friend Overrides Function LengthBetween(t0 As Double, t1 As Double) As Double
            Return Math.Abs(t1 - t0) * _arc.Radius
        End Function

        Friend Overrides Function ParameterAtLengthFromStart(length As Double) As Double
            Return length / _arc.Radius
        End Function

        Friend Overrides Function ClosestParameter(testPoint As Point3d) As Double
            Dim v = testPoint - _arc.Plane.Origin
            Dim a = Math.Atan2(v * _arc.Plane.YAxis, v * _arc.Plane.XAxis)
            If a < 0 Then a += 2 * Math.PI
            If a <= _arc.Angle Then Return a
            ' Outside the sweep: the nearer end wins.
            Return If(PointAt(0).DistanceTo(testPoint) <= PointAt(_arc.Angle).DistanceTo(testPoint), 0.0, _arc.Angle)
        End Function

        Public Overrides Function Transform(xform As Transform) As Boolean
            Return _arc.Transform(xform)
        End Function

        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Dim pts As New List(Of Point3d) From {PointAt(0), PointAt(_arc.Angle)}
            Dim x = _arc.Plane.XAxis, y = _arc.Plane.YAxis
            ' Each world coordinate peaks where d/dt (cos t·x + sin t·y) vanishes.
            For Each comps In {({x.X, y.X}), ({x.Y, y.Y}), ({x.Z, y.Z})}
                Dim t0 = Math.Atan2(comps(1), comps(0))
                For Each t In {t0, t0 + Math.PI, t0 + 2 * Math.PI, t0 - Math.PI}
                    If t >= 0 AndAlso t <= _arc.Angle Then pts.Add(PointAt(t))
                Next
            Next
            Return New BoundingBox(pts)
        End Function

        Public Overrides Function Duplicate() As GeometryBase
            Return New ArcCurve(_arc)
        End Function
    End Class

    ''' <summary>A box-shaped boundary representation, the only kind the plug-in creates.</summary>
    Public Class Brep
        Inherits GeometryBase
        Friend Corners As Point3d()
        Friend Shared ReadOnly FaceIndices As Integer()() = {
            New Integer() {0, 3, 2, 1}, New Integer() {4, 5, 6, 7}, New Integer() {0, 1, 5, 4},
            New Integer() {1, 2, 6, 5}, New Integer() {2, 3, 7, 6}, New Integer() {3, 0, 4, 7}}

        Public Shared Function CreateFromBox(box As BoundingBox) As Brep
            If Not box.IsValid Then Return Nothing
            Return New Brep With {.Corners = box.GetCorners()}
        End Function

        Public Overrides Function Duplicate() As GeometryBase
            Return New Brep With {.Corners = CType(Corners.Clone(), Point3d())}
        End Function

        Public Overrides Function Transform(xform As Transform) As Boolean
            Return TransformPoints(Corners, xform)
        End Function

        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return New BoundingBox(Corners)
        End Function
    End Class

    Public Class MeshingParameters
        Public Shared ReadOnly Property FastRenderMesh As New MeshingParameters
    End Class

    Public Class Mesh
        Inherits GeometryBase
        Friend Vertices As New List(Of Point3d)
        ''' <summary>Triangles or quads, as vertex indices.</summary>
        Friend Faces As New List(Of Integer())

        ''' <summary>
        ''' This stub returns a single mesh that holds all six quad faces of the box, whereas
        ''' RhinoCommon returns one mesh for each brep face.
        ''' </summary>
        Public Shared Function CreateFromBrep(brep As Brep, meshingParameters As MeshingParameters) As Mesh()
            If brep Is Nothing Then Return Nothing
            Dim m As New Mesh
            m.Vertices.AddRange(brep.Corners)
            m.Faces.AddRange(Brep.FaceIndices)
            Return {m}
        End Function

        Public Sub Append(other As Mesh)
            If other Is Nothing Then Return
            Dim off = Vertices.Count
            Vertices.AddRange(other.Vertices)
            For Each f In other.Faces
                Faces.Add(f.Select(Function(i) i + off).ToArray())
            Next
        End Sub

        Public Overrides Function Duplicate() As GeometryBase
            Dim m As New Mesh
            m.Append(Me)
            Return m
        End Function

        Public Overrides Function Transform(xform As Transform) As Boolean
            Return TransformPoints(Vertices, xform)
        End Function

        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return New BoundingBox(Vertices)
        End Function
    End Class
End Namespace

Namespace Rhino.Geometry.Intersect
    Public Enum LineSphereIntersection
        None
        [Single]
        Multiple
    End Enum

    Public NotInheritable Class Intersection
        ''' <summary>Ray parameter of the first face hit, or a negative value on a miss.</summary>
        Public Shared Function MeshRay(mesh As Mesh, ray As Ray3d) As Double
            Dim best = Double.MaxValue
            For Each f In mesh.Faces
                ' Quads are split into two triangles.
                For k = 1 To f.Length - 2
                    Dim t = RayTriangle(ray, mesh.Vertices(f(0)), mesh.Vertices(f(k)), mesh.Vertices(f(k + 1)))
                    If t >= 0 AndAlso t < best Then best = t
                Next
            Next
            Return If(best = Double.MaxValue, -1.0, best)
        End Function

        Private Shared Function RayTriangle(ray As Ray3d, a As Point3d, b As Point3d, c As Point3d) As Double
            Dim e1 = b - a, e2 = c - a
            Dim p = Vector3d.CrossProduct(ray.Direction, e2)
            Dim det = e1 * p
            If Math.Abs(det) < 1.0E-15 Then Return -1
            Dim s = ray.Position - a
            Dim u = (s * p) / det
            If u < 0 OrElse u > 1 Then Return -1
            Dim q = Vector3d.CrossProduct(s, e1)
            Dim v = (ray.Direction * q) / det
            If v < 0 OrElse u + v > 1 Then Return -1
            Return (e2 * q) / det
        End Function

        ''' <summary>The line-parameter interval inside the box (slab method).</summary>
        Public Shared Function LineBox(line As Line, box As BoundingBox, tolerance As Double, ByRef lineParameters As Interval) As Boolean
            If Not box.IsValid Then Return False
            Dim t0 = Double.NegativeInfinity, t1 = Double.PositiveInfinity
            Dim o = {line.From.X, line.From.Y, line.From.Z}
            Dim d = {line.Direction.X, line.Direction.Y, line.Direction.Z}
            Dim mn = {box.Min.X - tolerance, box.Min.Y - tolerance, box.Min.Z - tolerance}
            Dim mx = {box.Max.X + tolerance, box.Max.Y + tolerance, box.Max.Z + tolerance}
            For k = 0 To 2
                If Math.Abs(d(k)) < 1.0E-300 Then
                    If o(k) < mn(k) OrElse o(k) > mx(k) Then Return False
                Else
                    Dim a = (mn(k) - o(k)) / d(k), b = (mx(k) - o(k)) / d(k)
                    t0 = Math.Max(t0, Math.Min(a, b))
                    t1 = Math.Min(t1, Math.Max(a, b))
                End If
            Next
            If t0 > t1 Then Return False
            lineParameters = New Interval(t0, t1)
            Return True
        End Function

        Public Shared Function LinePlane(line As Line, plane As Plane, ByRef lineParameter As Double) As Boolean
            Dim den = line.Direction * plane.ZAxis
            If Math.Abs(den) < 1.0E-300 Then Return False
            lineParameter = ((plane.Origin - line.From) * plane.ZAxis) / den
            Return True
        End Function

        ''' <summary>Parameters of the closest points of two lines; False when parallel.</summary>
        Public Shared Function LineLine(lineA As Line, lineB As Line, ByRef a As Double, ByRef b As Double, tolerance As Double, finiteSegments As Boolean) As Boolean
            Dim u = lineA.Direction, v = lineB.Direction, w = lineA.From - lineB.From
            Dim aa = u * u, bb = u * v, cc = v * v, dd = u * w, ee = v * w
            Dim den = aa * cc - bb * bb
            If den <= 1.0E-14 * aa * cc Then Return False
            a = (bb * ee - cc * dd) / den
            b = (aa * ee - bb * dd) / den
            If finiteSegments Then
                a = Math.Max(0, Math.Min(1, a))
                b = Math.Max(0, Math.Min(1, lineB.ClosestParameter(lineA.PointAt(a))))
                a = Math.Max(0, Math.Min(1, lineA.ClosestParameter(lineB.PointAt(b))))
            End If
            If tolerance > 0 AndAlso lineA.PointAt(a).DistanceTo(lineB.PointAt(b)) > tolerance Then Return False
            Return True
        End Function

        ''' <summary>Points where the infinite line meets the sphere, nearest the line start first.</summary>
        Public Shared Function LineSphere(line As Line, sphere As Sphere, ByRef intersectionPoint1 As Point3d, ByRef intersectionPoint2 As Point3d) As LineSphereIntersection
            intersectionPoint1 = Point3d.Unset : intersectionPoint2 = Point3d.Unset
            Dim d = line.Direction, f = line.From - sphere.Center
            Dim a = d * d, b = 2 * (f * d), c = f * f - sphere.Radius * sphere.Radius
            If a <= 0 Then Return LineSphereIntersection.None
            Dim disc = b * b - 4 * a * c
            If disc < 0 Then Return LineSphereIntersection.None
            If disc = 0 Then
                intersectionPoint1 = line.PointAt(-b / (2 * a))
                intersectionPoint2 = intersectionPoint1
                Return LineSphereIntersection.Single
            End If
            Dim r = Math.Sqrt(disc)
            intersectionPoint1 = line.PointAt((-b - r) / (2 * a))
            intersectionPoint2 = line.PointAt((-b + r) / (2 * a))
            Return LineSphereIntersection.Multiple
        End Function
    End Class
End Namespace
