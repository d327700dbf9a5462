' Stand-in for the host (Grasshopper), which does not exist on Linux: the data wrappers ("goo")
' that flow between parameters, and their conversions.
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
    Public Interface IGH_Goo
        ReadOnly Property IsValid As Boolean
        ReadOnly Property TypeName As String
        Function CastTo(Of Q)(ByRef target As Q) As Boolean
        Function CastFrom(source As Object) As Boolean
        Function Duplicate() As IGH_Goo
    End Interface

    Public Interface IGH_GeometricGoo
        Inherits IGH_Goo
        ReadOnly Property Boundingbox As BoundingBox
        Function DuplicateGeometry() As IGH_GeometricGoo
        Function Transform(xform As Transform) As IGH_GeometricGoo
    End Interface

    Public MustInherit Class GH_Goo(Of T)
        Implements IGH_Goo
        Public Property Value As T

        Public Overridable ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
            Get
                Return Value IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' This stub builds TypeName from the wrapped CLR type, so a GH_Number reports Double. In
        ''' Grasshopper, each goo type declares its own display name instead.
        ''' </summary>
        Public ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
            Get
                Return GetType(T).Name
            End Get
        End Property

        Public Overridable Function CastTo(Of Q)(ByRef target As Q) As Boolean Implements IGH_Goo.CastTo
            Dim v As Object = Value
            If TypeOf v Is Q Then
                target = CType(v, Q)
                Return True
            End If
            Return False
        End Function

        Public Overridable Function CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
            Dim goo = TryCast(source, IGH_Goo)
            Dim v As T = Nothing
            If goo IsNot Nothing Then
                If goo.CastTo(v) Then Value = v : Return True
                Return False
            End If
            If TypeOf source Is T Then Value = CType(source, T) : Return True
            Return False
        End Function

        Public Overridable Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
            Dim g = CType(MemberwiseClone(), GH_Goo(Of T))
            Return g
        End Function

        Public Overrides Function ToString() As String
            Return If(Value Is Nothing, "<null>", Value.ToString())
        End Function
    End Class

    Public Class GH_Number
        Inherits GH_Goo(Of Double)
        Public Sub New()
        End Sub
        Public Sub New(value As Double)
            Me.Value = value
        End Sub
        Public Overrides Function CastFrom(source As Object) As Boolean
            If MyBase.CastFrom(source) Then Return True
            Try
                If TypeOf source Is IConvertible Then Value = Convert.ToDouble(source) : Return True
            Catch
            End Try
            Return False
        End Function
    End Class

    Public Class GH_Boolean
        Inherits GH_Goo(Of Boolean)
        Public Sub New()
        End Sub
        Public Sub New(value As Boolean)
            Me.Value = value
        End Sub
    End Class

    Public Class GH_Interval
        Inherits GH_Goo(Of Interval)
        Public Sub New()
        End Sub
        Public Sub New(value As Interval)
            Me.Value = value
        End Sub
    End Class

    Public Class GH_Transform
        Inherits GH_Goo(Of Transform)
        Public Sub New()
            Value = Transform.Identity
        End Sub
        Public Sub New(value As Transform)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>Geometric goo around a value that a transform can move.</summary>
    Public MustInherit Class GH_GeometricGoo(Of T)
        Inherits GH_Goo(Of T)
        Implements IGH_GeometricGoo

        Public MustOverride ReadOnly Property Boundingbox As BoundingBox Implements IGH_GeometricGoo.Boundingbox
        Protected MustOverride Function Moved(xform As Transform) As T
        Protected MustOverride Function Copied() As T

        Public Function DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
            Dim g = CType(MemberwiseClone(), GH_GeometricGoo(Of T))
            g.Value = Copied()
            Return g
        End Function

        Public Function Transform(xform As Transform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform
            Dim g = CType(MemberwiseClone(), GH_GeometricGoo(Of T))
            g.Value = Moved(xform)
            Return g
        End Function

        Public Overrides Function Duplicate() As IGH_Goo
            Return DuplicateGeometry()
        End Function
    End Class

    ''' <summary>Goo around any GeometryBase (brep, mesh, curve).</summary>
    Public MustInherit Class GH_GeometryBaseGoo(Of T As GeometryBase)
        Inherits GH_GeometricGoo(Of T)
        Public Overrides ReadOnly Property Boundingbox As BoundingBox
            Get
                Return If(Value Is Nothing, BoundingBox.Empty, Value.GetBoundingBox(True))
            End Get
        End Property
        Protected Overrides Function Copied() As T
            Return CType(Value.Duplicate(), T)
        End Function
        Protected Overrides Function Moved(xform As Transform) As T
            Dim c = Copied()
            c.Transform(xform)
            Return c
        End Function
    End Class

    Public Class GH_Brep
        Inherits GH_GeometryBaseGoo(Of Brep)
        Public Sub New()
        End Sub
        Public Sub New(value As Brep)
            Me.Value = value
        End Sub
    End Class

    Public Class GH_Mesh
        Inherits GH_GeometryBaseGoo(Of Mesh)
        Public Sub New()
        End Sub
        Public Sub New(value As Mesh)
            Me.Value = value
        End Sub
    End Class

    Public Class GH_Curve
        Inherits GH_GeometryBaseGoo(Of Curve)
        Public Sub New()
        End Sub
        Public Sub New(value As Curve)
            Me.Value = value
        End Sub
    End Class

    Public Class GH_Point
        Inherits GH_GeometricGoo(Of Point3d)
        Public Sub New()
        End Sub
        Public Sub New(value As Point3d)
            Me.Value = value
        End Sub
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                Return Value.IsValid
            End Get
        End Property
        Public Overrides ReadOnly Property Boundingbox As BoundingBox
            Get
                Return New BoundingBox(Value, Value)
            End Get
        End Property
        Protected Overrides Function Copied() As Point3d
            Return Value
        End Function
        Protected Overrides Function Moved(xform As Transform) As Point3d
            Dim p = Value
            p.Transform(xform)
            Return p
        End Function
        Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
            If GetType(Q).IsAssignableFrom(GetType(Point)) Then
                target = CType(CObj(New Point(Value)), Q)
                Return True
            End If
            Return MyBase.CastTo(target)
        End Function
    End Class

    Public Class GH_Plane
        Inherits GH_GeometricGoo(Of Plane)
        Public Sub New()
        End Sub
        Public Sub New(value As Plane)
            Me.Value = value
        End Sub
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                Return Value.IsValid
            End Get
        End Property
        Public Overrides ReadOnly Property Boundingbox As BoundingBox
            Get
                Return New BoundingBox(Value.Origin, Value.Origin)
            End Get
        End Property
        Protected Overrides Function Copied() As Plane
            Return Value
        End Function
        Protected Overrides Function Moved(xform As Transform) As Plane
            Dim p = Value
            p.Transform(xform)
            Return p
        End Function
    End Class

    ''' <summary>A group of geometric goo that moves as one.</summary>
    Public Class GH_GeometryGroup
        Inherits GH_GeometricGoo(Of List(Of IGH_GeometricGoo))
        Public Sub New()
            Value = New List(Of IGH_GeometricGoo)
        End Sub
        Public ReadOnly Property Objects As List(Of IGH_GeometricGoo)
            Get
                Return Value
            End Get
        End Property
        Public Overrides ReadOnly Property Boundingbox As BoundingBox
            Get
                Dim bb = BoundingBox.Empty
                For Each o In Value
                    If o IsNot Nothing Then bb.Union(o.Boundingbox)
                Next
                Return bb
            End Get
        End Property
        Protected Overrides Function Copied() As List(Of IGH_GeometricGoo)
            Return Value.Select(Function(o) o.DuplicateGeometry()).ToList()
        End Function
        Protected Overrides Function Moved(xform As Transform) As List(Of IGH_GeometricGoo)
            Return Value.Select(Function(o) o.Transform(xform)).ToList()
        End Function
    End Class

    Public NotInheritable Class GH_Convert
        ''' <summary>Wraps geometry (or passes geometric goo through); Nothing for anything else.</summary>
        Public Shared Function ToGeometricGoo(data As Object) As IGH_GeometricGoo
            If TypeOf data Is IGH_GeometricGoo Then Return CType(data, IGH_GeometricGoo)
            If TypeOf data Is Brep Then Return New GH_Brep(CType(data, Brep))
            If TypeOf data Is Mesh Then Return New GH_Mesh(CType(data, Mesh))
            If TypeOf data Is Curve Then Return New GH_Curve(CType(data, Curve))
            If TypeOf data Is Point Then Return New GH_Point(CType(data, Point).Location)
            If TypeOf data Is Point3d Then Return New GH_Point(CType(data, Point3d))
            If TypeOf data Is Plane Then Return New GH_Plane(CType(data, Plane))
            Return Nothing
        End Function

        ''' <summary>The GeometryBase inside goo or data; Nothing when there is none.</summary>
        Public Shared Function ToGeometryBase(data As Object) As GeometryBase
            If TypeOf data Is GeometryBase Then Return CType(data, GeometryBase)
            If TypeOf data Is GH_Point Then Return New Point(CType(data, GH_Point).Value)
            Dim goo = TryCast(data, IGH_Goo)
            Dim g As GeometryBase = Nothing
            If goo IsNot Nothing AndAlso goo.CastTo(g) Then Return g
            Return Nothing
        End Function

        ''' <summary>Wraps a plain value as goo, the way outputs take values.</summary>
        Public Shared Function ToGoo(data As Object) As IGH_Goo
            If data Is Nothing Then Return Nothing
            If TypeOf data Is IGH_Goo Then Return CType(data, IGH_Goo)
            If TypeOf data Is Boolean Then Return New GH_Boolean(CBool(data))
            If TypeOf data Is Interval Then Return New GH_Interval(CType(data, Interval))
            If TypeOf data Is Transform Then Return New GH_Transform(CType(data, Transform))
            ' Integers become GH_Number here, unlike Grasshopper's GH_Convert.ToGoo, which wraps
            ' them as GH_Integer.
            If TypeOf data Is Double OrElse TypeOf data Is Integer OrElse TypeOf data Is Decimal OrElse TypeOf data Is Single Then Return New GH_Number(Convert.ToDouble(data))
            ' Anything not matched above falls through to ToGeometricGoo. So a string gives
            ' Nothing in this stub, while Grasshopper wraps it as GH_String.
            Return ToGeometricGoo(data)
        End Function
    End Class
End Namespace
