' Stand-in for the host (RhinoCommon), which does not exist on Linux: planes, 4x4 transforms,
' quaternions, circles, spheres and arcs, with real math.
Namespace Rhino.Geometry
    Public Structure Transform
        Private _m(,) As Double

        Default Public Property Item(row As Integer, column As Integer) As Double
            Get
                If _m Is Nothing Then Return 0
                Return _m(row, column)
            End Get
            Set(value As Double)
                If _m Is Nothing Then ReDim _m(3, 3)
                ' A structure copy shares the array, so every write works on a fresh copy.
                Dim n = CType(_m.Clone(), Double(,))
                n(row, column) = value
                _m = n
            End Set
        End Property

        Private Shared Function FromArray(m(,) As Double) As Transform
            Dim t As New Transform
            t._m = m
            Return t
        End Function

        Public Shared ReadOnly Property Identity As Transform
            Get
                Dim m(3, 3) As Double
                For i = 0 To 3 : m(i, i) = 1 : Next
                Return FromArray(m)
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                For r = 0 To 3
                    For c = 0 To 3
                        If Not RhinoMath.IsValidDouble(Me(r, c)) Then Return False
                    Next
                Next
                Return True
            End Get
        End Property

        Public Shared Operator *(a As Transform, b As Transform) As Transform
            Dim m(3, 3) As Double
            For r = 0 To 3
                For c = 0 To 3
                    Dim s = 0.0
                    For k = 0 To 3 : s += a(r, k) * b(k, c) : Next
                    m(r, c) = s
                Next
            Next
            Return FromArray(m)
        End Operator

        Public Shared Operator =(a As Transform, b As Transform) As Boolean
            For r = 0 To 3
                For c = 0 To 3
                    If a(r, c) <> b(r, c) Then Return False
                Next
            Next
            Return True
        End Operator

        Public Shared Operator <>(a As Transform, b As Transform) As Boolean
            Return Not a = b
        End Operator

        ''' <summary>Maps plane a's frame onto plane b's frame.</summary>
        Public Shared Function PlaneToPlane(a As Plane, b As Plane) As Transform
            Return FrameMatrix(b) * FrameInverse(a)
        End Function

        Private Shared Function FrameMatrix(p As Plane) As Transform
            Dim m(3, 3) As Double
            Dim ax = {p.XAxis, p.YAxis, p.ZAxis}
            For c = 0 To 2
                m(0, c) = ax(c).X : m(1, c) = ax(c).Y : m(2, c) = ax(c).Z
            Next
            m(0, 3) = p.Origin.X : m(1, 3) = p.Origin.Y : m(2, 3) = p.Origin.Z : m(3, 3) = 1
            Return FromArray(m)
        End Function

        Private Shared Function FrameInverse(p As Plane) As Transform
            Dim inv As Transform = Identity
            FrameMatrix(p).TryGetInverse(inv)
            Return inv
        End Function

        ''' <summary>Right-handed rotation by angle (radians) about axis through center.</summary>
        Public Shared Function Rotation(angleRadians As Double, rotationAxis As Vector3d, rotationCenter As Point3d) As Transform
            Dim u = rotationAxis
            If Not u.Unitize() Then Return Identity
            Dim c = Math.Cos(angleRadians), s = Math.Sin(angleRadians), t = 1 - c
            Dim m(3, 3) As Double
            m(0, 0) = t * u.X * u.X + c : m(0, 1) = t * u.X * u.Y - s * u.Z : m(0, 2) = t * u.X * u.Z + s * u.Y
            m(1, 0) = t * u.X * u.Y + s * u.Z : m(1, 1) = t * u.Y * u.Y + c : m(1, 2) = t * u.Y * u.Z - s * u.X
            m(2, 0) = t * u.X * u.Z - s * u.Y : m(2, 1) = t * u.Y * u.Z + s * u.X : m(2, 2) = t * u.Z * u.Z + c
            m(3, 3) = 1
            ' Translation keeps the center fixed: T = C - R·C.
            Dim p = rotationCenter
            m(0, 3) = p.X - (m(0, 0) * p.X + m(0, 1) * p.Y + m(0, 2) * p.Z)
            m(1, 3) = p.Y - (m(1, 0) * p.X + m(1, 1) * p.Y + m(1, 2) * p.Z)
            m(2, 3) = p.Z - (m(2, 0) * p.X + m(2, 1) * p.Y + m(2, 2) * p.Z)
            Return FromArray(m)
        End Function

        ''' <summary>Gauss-Jordan inverse; False when the matrix is singular.</summary>
        Public Function TryGetInverse(ByRef inverseTransform As Transform) As Boolean
            Dim a(3, 7) As Double
            For r = 0 To 3
                For c = 0 To 3 : a(r, c) = Me(r, c) : Next
                a(r, 4 + r) = 1
            Next
            For c = 0 To 3
                Dim piv = c
                For r = c + 1 To 3
                    If Math.Abs(a(r, c)) > Math.Abs(a(piv, c)) Then piv = r
                Next
                If Math.Abs(a(piv, c)) < 1.0E-300 Then Return False
                For k = 0 To 7
                    Dim tmp = a(c, k) : a(c, k) = a(piv, k) : a(piv, k) = tmp
                Next
                Dim d = a(c, c)
                For k = 0 To 7 : a(c, k) /= d : Next
                For r = 0 To 3
                    If r <> c AndAlso a(r, c) <> 0 Then
                        Dim f = a(r, c)
                        For k = 0 To 7 : a(r, k) -= f * a(c, k) : Next
                    End If
                Next
            Next
            Dim m(3, 3) As Double
            For r = 0 To 3
                For c = 0 To 3 : m(r, c) = a(r, 4 + c) : Next
            Next
            inverseTransform = FromArray(m)
            Return True
        End Function
    End Structure

    Public Structure Plane
        Public Property Origin As Point3d
        Public Property XAxis As Vector3d
        Public Property YAxis As Vector3d
        Public Property ZAxis As Vector3d

        ''' <summary>Orthonormal frame: X along xDirection, Y in the xDirection/yDirection plane.</summary>
        Public Sub New(origin As Point3d, xDirection As Vector3d, yDirection As Vector3d)
            Me.Origin = origin
            Dim x = xDirection
            Dim z = Vector3d.CrossProduct(xDirection, yDirection)
            If Not x.Unitize() OrElse Not z.Unitize() Then
                XAxis = Vector3d.Unset : YAxis = Vector3d.Unset : ZAxis = Vector3d.Unset
                Return
            End If
            XAxis = x : ZAxis = z : YAxis = Vector3d.CrossProduct(z, x)
        End Sub

        Public Sub New(origin As Point3d, normal As Vector3d)
            Me.Origin = origin
            Dim z = normal
            If Not z.Unitize() Then
                XAxis = Vector3d.Unset : YAxis = Vector3d.Unset : ZAxis = Vector3d.Unset
                Return
            End If
            Dim x = Vector3d.CrossProduct(If(Math.Abs(z.Z) < 0.9, Vector3d.ZAxis, Vector3d.XAxis), z)
            x.Unitize()
            XAxis = x : ZAxis = z : YAxis = Vector3d.CrossProduct(z, x)
        End Sub

        Public Shared ReadOnly Property WorldXY As Plane
            Get
                Return New Plane(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis)
            End Get
        End Property

        Public Shared ReadOnly Property Unset As Plane
            Get
                Return New Plane With {.Origin = Point3d.Unset, .XAxis = Vector3d.Unset, .YAxis = Vector3d.Unset, .ZAxis = Vector3d.Unset}
            End Get
        End Property

        Public ReadOnly Property Normal As Vector3d
            Get
                Return ZAxis
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                If Not Origin.IsValid OrElse Not XAxis.IsValid OrElse Not YAxis.IsValid OrElse Not ZAxis.IsValid Then Return False
                Const tol As Double = 0.000001
                Return Math.Abs(XAxis.Length - 1) < tol AndAlso Math.Abs(YAxis.Length - 1) < tol AndAlso Math.Abs(ZAxis.Length - 1) < tol AndAlso
                       Math.Abs(XAxis * YAxis) < tol AndAlso Math.Abs(YAxis * ZAxis) < tol AndAlso Math.Abs(ZAxis * XAxis) < tol
            End Get
        End Property

        ''' <summary>Moves the frame by xform; the axes are re-orthonormalised afterwards.</summary>
        Public Function Transform(xform As Transform) As Boolean
            Dim o = Origin
            o.Transform(xform)
            Dim x = XAxis, y = YAxis
            x.Transform(xform) : y.Transform(xform)
            Dim p As New Plane(o, x, y)
            If Not p.IsValid Then Return False
            Origin = p.Origin : XAxis = p.XAxis : YAxis = p.YAxis : ZAxis = p.ZAxis
            Return True
        End Function
    End Structure

    Public Structure Quaternion
        Public Property A As Double
        Public Property B As Double
        Public Property C As Double
        Public Property D As Double

        Public Sub New(a As Double, b As Double, c As Double, d As Double)
            Me.A = a : Me.B = b : Me.C = c : Me.D = d
        End Sub

        Public Shared ReadOnly Property Identity As Quaternion
            Get
                Return New Quaternion(1, 0, 0, 0)
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return RhinoMath.IsValidDouble(A) AndAlso RhinoMath.IsValidDouble(B) AndAlso RhinoMath.IsValidDouble(C) AndAlso RhinoMath.IsValidDouble(D)
            End Get
        End Property

        Public Shared Function Rotation(angle As Double, axisOfRotation As Vector3d) As Quaternion
            Dim u = axisOfRotation
            If Not u.Unitize() Then Return Identity
            Dim s = Math.Sin(angle / 2)
            Return New Quaternion(Math.Cos(angle / 2), u.X * s, u.Y * s, u.Z * s)
        End Function

        ''' <summary>The rotation taking plane0's axes onto plane1's axes.</summary>
        Public Shared Function Rotation(plane0 As Plane, plane1 As Plane) As Quaternion
            ' R = F1 · F0ᵀ, with the frames' axes as columns.
            Dim f0 = {plane0.XAxis, plane0.YAxis, plane0.ZAxis}
            Dim f1 = {plane1.XAxis, plane1.YAxis, plane1.ZAxis}
            Dim r(2, 2) As Double
            For i = 0 To 2
                For j = 0 To 2
                    Dim s = 0.0
                    For k = 0 To 2 : s += Comp(f1(k), i) * Comp(f0(k), j) : Next
                    r(i, j) = s
                Next
            Next
            Return FromMatrix(r)
        End Function

        Private Shared Function Comp(v As Vector3d, i As Integer) As Double
            Return If(i = 0, v.X, If(i = 1, v.Y, v.Z))
        End Function

        Private Shared Function FromMatrix(r(,) As Double) As Quaternion
            Dim tr = r(0, 0) + r(1, 1) + r(2, 2)
            Dim q As Quaternion
            If tr > 0 Then
                Dim s = Math.Sqrt(tr + 1) * 2
                q = New Quaternion(0.25 * s, (r(2, 1) - r(1, 2)) / s, (r(0, 2) - r(2, 0)) / s, (r(1, 0) - r(0, 1)) / s)
            ElseIf r(0, 0) > r(1, 1) AndAlso r(0, 0) > r(2, 2) Then
                Dim s = Math.Sqrt(1 + r(0, 0) - r(1, 1) - r(2, 2)) * 2
                q = New Quaternion((r(2, 1) - r(1, 2)) / s, 0.25 * s, (r(0, 1) + r(1, 0)) / s, (r(0, 2) + r(2, 0)) / s)
            ElseIf r(1, 1) > r(2, 2) Then
                Dim s = Math.Sqrt(1 + r(1, 1) - r(0, 0) - r(2, 2)) * 2
                q = New Quaternion((r(0, 2) - r(2, 0)) / s, (r(0, 1) + r(1, 0)) / s, 0.25 * s, (r(1, 2) + r(2, 1)) / s)
            Else
                Dim s = Math.Sqrt(1 + r(2, 2) - r(0, 0) - r(1, 1)) * 2
                q = New Quaternion((r(1, 0) - r(0, 1)) / s, (r(0, 2) + r(2, 0)) / s, (r(1, 2) + r(2, 1)) / s, 0.25 * s)
            End If
            q.Unitize()
            Return q
        End Function

        ''' <summary>Angle in [0, 2π] and unit axis of a rotation quaternion.</summary>
        Public Function GetRotation(ByRef angle As Double, ByRef axis As Vector3d) As Boolean
            Dim q = Me
            If Not q.Unitize() Then
                angle = 0 : axis = Vector3d.ZAxis : Return False
            End If
            Dim v As New Vector3d(q.B, q.C, q.D)
            Dim s = v.Length
            angle = 2 * Math.Atan2(s, q.A)
            If s < 1.0E-300 Then
                axis = Vector3d.ZAxis : angle = 0
            Else
                axis = v / s
            End If
            Return True
        End Function

        Public Function Rotate(v As Vector3d) As Vector3d
            Dim q = Me
            q.Unitize()
            Dim u As New Vector3d(q.B, q.C, q.D)
            ' v' = v + 2w(u×v) + 2u×(u×v)
            Dim t = Vector3d.CrossProduct(u, v) * 2
            Return v + t * q.A + Vector3d.CrossProduct(u, t)
        End Function

        Public Function Unitize() As Boolean
            Dim l = Math.Sqrt(A * A + B * B + C * C + D * D)
            If Not (l > 0) OrElse Double.IsInfinity(l) Then Return False
            A /= l : B /= l : C /= l : D /= l
            Return True
        End Function

        Public Function Invert() As Boolean
            Dim n = A * A + B * B + C * C + D * D
            If Not (n > 0) Then Return False
            A /= n : B = -B / n : C = -C / n : D = -D / n
            Return True
        End Function

        Public Shared Operator *(p As Quaternion, q As Quaternion) As Quaternion
            Return New Quaternion(p.A * q.A - p.B * q.B - p.C * q.C - p.D * q.D,
                                  p.A * q.B + p.B * q.A + p.C * q.D - p.D * q.C,
                                  p.A * q.C - p.B * q.D + p.C * q.A + p.D * q.B,
                                  p.A * q.D + p.B * q.C - p.C * q.B + p.D * q.A)
        End Operator
    End Structure

    Public Structure Circle
        Public Property Plane As Plane
        Public Property Radius As Double
        Public Sub New(plane As Plane, radius As Double)
            Me.Plane = plane : Me.Radius = radius
        End Sub
        Public ReadOnly Property Center As Point3d
            Get
                Return Plane.Origin
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Plane.IsValid AndAlso RhinoMath.IsValidDouble(Radius) AndAlso Radius > 0
            End Get
        End Property
        Public Function PointAt(t As Double) As Point3d
            Return Plane.Origin + Plane.XAxis * (Radius * Math.Cos(t)) + Plane.YAxis * (Radius * Math.Sin(t))
        End Function
    End Structure

    Public Structure Sphere
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Sub New(center As Point3d, radius As Double)
            Me.Center = center : Me.Radius = radius
        End Sub
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Center.IsValid AndAlso RhinoMath.IsValidDouble(Radius) AndAlso Radius > 0
            End Get
        End Property
    End Structure

    ''' <summary>A circular arc: from the plane's X axis, turning by Angle about its Z axis.</summary>
    Public Structure Arc
        Public Property Plane As Plane
        Public Property Radius As Double
        Public Property Angle As Double

        Public Sub New(plane As Plane, radius As Double, angleRadians As Double)
            Me.Plane = plane : Me.Radius = radius : Me.Angle = angleRadians
        End Sub

        ''' <summary>The arc from startPoint through pointOnInterior to endPoint.</summary>
        Public Sub New(startPoint As Point3d, pointOnInterior As Point3d, endPoint As Point3d)
            Me.Plane = Plane.Unset
            Dim a = pointOnInterior - startPoint, b = endPoint - startPoint
            Dim n = Vector3d.CrossProduct(a, b)
            Dim n2 = n.SquareLength
            If n2 < 1.0E-24 Then Return
            ' Circumcentre of the three points.
            Dim ctr = startPoint + (Vector3d.CrossProduct(n, a) * b.SquareLength + Vector3d.CrossProduct(b, n) * a.SquareLength) / (2 * n2)
            Dim x = startPoint - ctr
            Dim pl As New Plane(ctr, x, Vector3d.CrossProduct(n, x))
            If Not pl.IsValid Then Return
            Plane = pl
            Radius = x.Length
            Dim e = endPoint - ctr
            Dim ang = Math.Atan2(e * pl.YAxis, e * pl.XAxis)
            If ang <= 0 Then ang += 2 * Math.PI
            Angle = ang
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Plane.IsValid AndAlso Radius > 0 AndAlso Angle > 0 AndAlso Angle <= 2 * Math.PI
            End Get
        End Property

        Public Function PointAt(t As Double) As Point3d
            Return Plane.Origin + Plane.XAxis * (Radius * Math.Cos(t)) + Plane.YAxis * (Radius * Math.Sin(t))
        End Function

        ''' <summary>
        ''' This stub moves only the plane and leaves Radius unchanged, so a scaling transform does
        ''' not resize the arc, unlike RhinoCommon, where a uniform scale also scales the radius.
        ''' </summary>
        Public Function Transform(xform As Transform) As Boolean
            Dim p = Plane
            If Not p.Transform(xform) Then Return False
            Plane = p
            Return True
        End Function
    End Structure
End Namespace
