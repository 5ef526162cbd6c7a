' Stand-in for the host's object library (Geometry): points, polylines and polygons as point lists; no projection maths.
Namespace ESRI.ArcGIS.Geometry
    Public Enum esriGeometryType
        esriGeometryPoint = 1
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
    End Enum

    Public Interface IGeometry
        ReadOnly Property GeometryType As esriGeometryType
    End Interface

    Public Interface IZAware
        Property ZAware As Boolean
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal index As Integer) As IPoint
        Sub AddPoint(ByVal point As IPoint)
    End Interface

    Public Interface IPolyline6
        Inherits IGeometry, IPointCollection
    End Interface

    Public Interface IPolygon5
        Inherits IGeometry, IPointCollection
    End Interface

    ''' <summary>Two geometries are equal when they are of one type with the same coordinates.</summary>
    Public MustInherit Class Geometry
        Implements IGeometry, IZAware
        Public Property ZAware As Boolean Implements IZAware.ZAware
        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType

        ''' <summary>
        ''' Equality here compares the type and the coordinates' invariant text, so two separately
        ''' built points at the same place are equal; in .NET the library's COM geometries compare
        ''' by reference.
        ''' </summary>
        Public Overrides Function Equals(ByVal other As Object) As Boolean
            Return other IsNot Nothing AndAlso other.GetType() Is Me.GetType() AndAlso other.ToString() = ToString()
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToString().GetHashCode()
        End Function

        Friend MustOverride Function Copy() As Geometry
    End Class

    Public Class Point
        Inherits Geometry
        Implements IPoint
        Public Property X As Double Implements IPoint.X
        Public Property Y As Double Implements IPoint.Y

        Public Sub New(Optional ByVal x As Double = 0, Optional ByVal y As Double = 0)
            Me.X = x
            Me.Y = y
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return FormattableString.Invariant($"{X} {Y}")
        End Function

        Friend Overrides Function Copy() As Geometry
            Return New Point(X, Y)
        End Function
    End Class

    ''' <summary>The vertices of a polyline or of a polygon's ring, in order (a ring is not closed by repeating its first vertex).</summary>
    Public MustInherit Class PointList
        Inherits Geometry
        Implements IPointCollection
        Friend ReadOnly Points As New List(Of IPoint)

        Protected Sub New(ByVal vertices As IEnumerable(Of IPoint))
            For Each p In vertices
                Points.Add(New Point(p.X, p.Y))
            Next
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Points.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns the stored point itself, so changing its X or Y moves the vertex; the library's
        ''' Point property hands back a copy.
        ''' </summary>
        Public ReadOnly Property Point(ByVal index As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return Points(index)
            End Get
        End Property

        Public Sub AddPoint(ByVal p As IPoint) Implements IPointCollection.AddPoint
            Points.Add(p)
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & String.Join(", ", Points) & ")"
        End Function
    End Class

    Public Class Polyline
        Inherits PointList
        Implements IPolyline6

        Public Sub New(ByVal ParamArray vertices As IPoint())
            MyBase.New(vertices)
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property

        Friend Overrides Function Copy() As Geometry
            Return New Polyline(Points.ToArray())
        End Function
    End Class

    Public Class Polygon
        Inherits PointList
        Implements IPolygon5

        Public Sub New(ByVal ParamArray vertices As IPoint())
            MyBase.New(vertices)
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        Friend Overrides Function Copy() As Geometry
            Return New Polygon(Points.ToArray())
        End Function
    End Class

    Public Interface ISpatialReference
        ReadOnly Property FactoryCode As Integer
    End Interface

    Public Interface ISpatialReferenceResolution
        Sub ConstructFromHorizon()
    End Interface

    Public Interface ISpatialReferenceTolerance
        Sub SetDefaultXYTolerance()
    End Interface

    ''' <summary>A coordinate system known by its code, with the default resolution and tolerance (a tenth of a millimetre, and ten times that).</summary>
    Public Class SpatialReference
        Implements ISpatialReference, ISpatialReferenceResolution, ISpatialReferenceTolerance
        Public Property XYResolution As Double
        Public Property XYTolerance As Double
        Public ReadOnly Property FactoryCode As Integer Implements ISpatialReference.FactoryCode

        Friend Sub New(ByVal code As Integer)
            FactoryCode = code
        End Sub

        Public Sub ConstructFromHorizon() Implements ISpatialReferenceResolution.ConstructFromHorizon
            XYResolution = 0.0001
        End Sub

        Public Sub SetDefaultXYTolerance() Implements ISpatialReferenceTolerance.SetDefaultXYTolerance
            XYTolerance = XYResolution * 10
        End Sub
    End Class

    Public Class SpatialReferenceEnvironment
        Public Function CreateProjectedCoordinateSystem(ByVal code As Integer) As ISpatialReference
            Return New SpatialReference(code)
        End Function
    End Class
End Namespace
