' Stand-in for the host (RhinoCommon), which does not exist on Linux: vectors, points, planes,
' transforms, quaternions and the small value types the plug-in calls, with real math.
Namespace Rhino
    Public NotInheritable Class RhinoMath
        Public Const UnsetValue As Double = -1.23432101234321E+308

        Public Shared Function ToRadians(degrees As Double) As Double
            Return degrees * Math.PI / 180.0
        End Function

        Public Shared Function ToDegrees(radians As Double) As Double
            Return radians * 180.0 / Math.PI
        End Function

        Public Shared Function IsValidDouble(x As Double) As Boolean
            Return x <> UnsetValue AndAlso Not Double.IsNaN(x) AndAlso Not Double.IsInfinity(x)
        End Function
    End Class
End Namespace

Namespace Rhino.Geometry
    Public Structure Point2d
        Public Property X As Double
        Public Property Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Function DistanceTo(other As Point2d) As Double
            Return Math.Sqrt((X - other.X) ^ 2 + (Y - other.Y) ^ 2)
        End Function
    End Structure

    Public Structure Point3d
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Sub New(p As Point3d)
            Me.New(p.X, p.Y, p.Z)
        End Sub
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property Unset As Point3d
            Get
                Return New Point3d(RhinoMath.UnsetValue, RhinoMath.UnsetValue, RhinoMath.UnsetValue)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return RhinoMath.IsValidDouble(X) AndAlso RhinoMath.IsValidDouble(Y) AndAlso RhinoMath.IsValidDouble(Z)
            End Get
        End Property
        Public Function DistanceTo(other As Point3d) As Double
            Return (Me - other).Length
        End Function
        Public Sub Transform(xf As Transform)
            Dim w = xf(3, 0) * X + xf(3, 1) * Y + xf(3, 2) * Z + xf(3, 3)
            ' A point whose weight w comes out 0 is divided by 1 here, so it keeps the plain
            ' affine result. RhinoCommon instead skips the reciprocal and scales by that zero
            ' weight, which sends the point to the origin.
            If w = 0 Then w = 1
            Dim nx = (xf(0, 0) * X + xf(0, 1) * Y + xf(0, 2) * Z + xf(0, 3)) / w
            Dim ny = (xf(1, 0) * X + xf(1, 1) * Y + xf(1, 2) * Z + xf(1, 3)) / w
            Dim nz = (xf(2, 0) * X + xf(2, 1) * Y + xf(2, 2) * Z + xf(2, 3)) / w
            X = nx : Y = ny : Z = nz
        End Sub
        Public Shared Operator +(a As Point3d, b As Vector3d) As Point3d
            Return New Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator +(a As Point3d, b As Point3d) As Point3d
            Return New Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Vector3d) As Point3d
            Return New Point3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(a As Point3d, s As Double) As Point3d
            Return New Point3d(a.X * s, a.Y * s, a.Z * s)
        End Operator
        Public Shared Operator *(s As Double, a As Point3d) As Point3d
            Return a * s
        End Operator
        Public Shared Operator /(a As Point3d, s As Double) As Point3d
            Return New Point3d(a.X / s, a.Y / s, a.Z / s)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property Zero As Vector3d
            Get
                Return New Vector3d(0, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property
        Public Shared ReadOnly Property Unset As Vector3d
            Get
                Return New Vector3d(RhinoMath.UnsetValue, RhinoMath.UnsetValue, RhinoMath.UnsetValue)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return RhinoMath.IsValidDouble(X) AndAlso RhinoMath.IsValidDouble(Y) AndAlso RhinoMath.IsValidDouble(Z)
            End Get
        End Property
        Public ReadOnly Property SquareLength As Double
            Get
                Return X * X + Y * Y + Z * Z
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(SquareLength)
            End Get
        End Property
        Public Function IsTiny() As Boolean
            Return IsTiny(1.0E-12)
        End Function
        Public Function IsTiny(tolerance As Double) As Boolean
            Return Math.Abs(X) <= tolerance AndAlso Math.Abs(Y) <= tolerance AndAlso Math.Abs(Z) <= tolerance
        End Function
        ''' <summary>Scales to unit length; False (and unchanged) for a zero or invalid vector.</summary>
        Public Function Unitize() As Boolean
            If Not IsValid Then Return False
            Dim l = Length
            If l <= 0 OrElse Double.IsInfinity(l) Then Return False
            X /= l : Y /= l : Z /= l
            Return True
        End Function
        Public Function Transform(xf As Transform) As Boolean
            Dim nx = xf(0, 0) * X + xf(0, 1) * Y + xf(0, 2) * Z
            Dim ny = xf(1, 0) * X + xf(1, 1) * Y + xf(1, 2) * Z
            Dim nz = xf(2, 0) * X + xf(2, 1) * Y + xf(2, 2) * Z
            X = nx : Y = ny : Z = nz
            Return True
        End Function
        Public Shared Function CrossProduct(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function
        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d) As Vector3d
            Return New Vector3d(-a.X, -a.Y, -a.Z)
        End Operator
        Public Shared Operator *(a As Vector3d, s As Double) As Vector3d
            Return New Vector3d(a.X * s, a.Y * s, a.Z * s)
        End Operator
        Public Shared Operator *(s As Double, a As Vector3d) As Vector3d
            Return a * s
        End Operator
        Public Shared Operator *(a As Vector3d, b As Vector3d) As Double
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Operator
        Public Shared Operator /(a As Vector3d, s As Double) As Vector3d
            Return New Vector3d(a.X / s, a.Y / s, a.Z / s)
        End Operator
        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Structure Interval
        Public Property T0 As Double
        Public Property T1 As Double
        Public Sub New(t0 As Double, t1 As Double)
            Me.T0 = t0 : Me.T1 = t1
        End Sub
        Public Shared ReadOnly Property Unset As Interval
            Get
                Return New Interval(RhinoMath.UnsetValue, RhinoMath.UnsetValue)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return RhinoMath.IsValidDouble(T0) AndAlso RhinoMath.IsValidDouble(T1)
            End Get
        End Property
        Public ReadOnly Property Min As Double
            Get
                Return Math.Min(T0, T1)
            End Get
        End Property
        Public ReadOnly Property Max As Double
            Get
                Return Math.Max(T0, T1)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return T1 - T0
            End Get
        End Property
        Public Function ParameterAt(normalizedParameter As Double) As Double
            Return T0 + (T1 - T0) * normalizedParameter
        End Function
        Public Function NormalizedParameterAt(intervalParameter As Double) As Double
            If T1 = T0 Then Return 0
            Return (intervalParameter - T0) / (T1 - T0)
        End Function
    End Structure

    Public Structure Line
        Public Property From As Point3d
        Public Property [To] As Point3d
        Public Sub New(from As Point3d, [to] As Point3d)
            Me.From = from : Me.To = [to]
        End Sub
        Public ReadOnly Property Direction As Vector3d
            Get
                Return [To] - From
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Direction.Length
            End Get
        End Property
        Public Function PointAt(t As Double) As Point3d
            Return From + Direction * t
        End Function
        Public Function ClosestParameter(testPoint As Point3d) As Double
            Dim d = Direction
            Dim l2 = d.SquareLength
            If l2 <= 0 Then Return 0
            Return ((testPoint - From) * d) / l2
        End Function
        Public Function ClosestPoint(testPoint As Point3d, limitToFiniteSegment As Boolean) As Point3d
            Dim t = ClosestParameter(testPoint)
            If limitToFiniteSegment Then t = Math.Max(0, Math.Min(1, t))
            Return PointAt(t)
        End Function
    End Structure

    Public Structure Ray3d
        Public Property Position As Point3d
        Public Property Direction As Vector3d
        Public Sub New(position As Point3d, direction As Vector3d)
            Me.Position = position : Me.Direction = direction
        End Sub
        Public Function PointAt(t As Double) As Point3d
            Return Position + Direction * t
        End Function
    End Structure

    Public Structure BoundingBox
        Public Property Min As Point3d
        Public Property Max As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            Me.Min = min : Me.Max = max
        End Sub
        Public Sub New(points As IEnumerable(Of Point3d))
            Me.New(New Point3d(1, 1, 1), New Point3d(-1, -1, -1))
            For Each p In points
                Union(New BoundingBox(p, p))
            Next
        End Sub
        Public Shared ReadOnly Property Empty As BoundingBox
            Get
                Return New BoundingBox(New Point3d(1, 1, 1), New Point3d(-1, -1, -1))
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Min.IsValid AndAlso Max.IsValid AndAlso Min.X <= Max.X AndAlso Min.Y <= Max.Y AndAlso Min.Z <= Max.Z
            End Get
        End Property
        Public ReadOnly Property Center As Point3d
            Get
                Return (Min + Max) * 0.5
            End Get
        End Property
        Public ReadOnly Property Diagonal As Vector3d
            Get
                Return Max - Min
            End Get
        End Property
        Public Sub Inflate(amount As Double)
            If Not IsValid Then Return
            Min = New Point3d(Min.X - amount, Min.Y - amount, Min.Z - amount)
            Max = New Point3d(Max.X + amount, Max.Y + amount, Max.Z + amount)
        End Sub
        Public Sub Union(other As BoundingBox)
            If Not other.IsValid Then Return
            If Not IsValid Then
                Min = other.Min : Max = other.Max : Return
            End If
            Min = New Point3d(Math.Min(Min.X, other.Min.X), Math.Min(Min.Y, other.Min.Y), Math.Min(Min.Z, other.Min.Z))
            Max = New Point3d(Math.Max(Max.X, other.Max.X), Math.Max(Max.Y, other.Max.Y), Math.Max(Max.Z, other.Max.Z))
        End Sub
        Public Function Contains(p As Point3d) As Boolean
            Return IsValid AndAlso p.X >= Min.X AndAlso p.X <= Max.X AndAlso p.Y >= Min.Y AndAlso p.Y <= Max.Y AndAlso p.Z >= Min.Z AndAlso p.Z <= Max.Z
        End Function
        ''' <summary>The eight corners, bottom face first (counter-clockwise), then the top face.</summary>
        Public Function GetCorners() As Point3d()
            Return {New Point3d(Min.X, Min.Y, Min.Z), New Point3d(Max.X, Min.Y, Min.Z), New Point3d(Max.X, Max.Y, Min.Z), New Point3d(Min.X, Max.Y, Min.Z),
                    New Point3d(Min.X, Min.Y, Max.Z), New Point3d(Max.X, Min.Y, Max.Z), New Point3d(Max.X, Max.Y, Max.Z), New Point3d(Min.X, Max.Y, Max.Z)}
        End Function
    End Structure
End Namespace
