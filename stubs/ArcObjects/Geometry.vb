' Stand-in for the GIS host's object model (namespace Geometry): only what TestLayer and the
' host stand-in call.
Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
    End Enum

    Public Enum esriGeometryDimension
        esriGeometry0Dimension = 1
    End Enum

    Public Enum esriSRGeoCSType
        esriSRGeoCS_WGS1984 = 4326
    End Enum

    Public Interface ISpatialReference
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface ISpatialReferenceFactory
        Function CreateGeographicCoordinateSystem(gcsType As Integer) As IGeographicCoordinateSystem
    End Interface

    Public Interface IGeometry
        ReadOnly Property IsEmpty As Boolean
        ReadOnly Property Envelope As IEnvelope
        ReadOnly Property GeometryType As esriGeometryType
        Property SpatialReference As ISpatialReference
        Sub Project(newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Sub PutCoords(X As Double, Y As Double)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin As Double
        Property YMin As Double
        Property XMax As Double
        Property YMax As Double
        Sub PutCoords(XMin As Double, YMin As Double, XMax As Double, YMax As Double)
        Sub CenterAt(p As IPoint)
    End Interface

    Public Interface ITopologicalOperator
        Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry
    End Interface

    Public Interface IRelationalOperator
        Function Contains(other As IGeometry) As Boolean
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Geometry

    Public Class GeographicCoordinateSystem
        Implements IGeographicCoordinateSystem
    End Class

    Public Class SpatialReferenceEnvironment
        Implements ISpatialReferenceFactory
        Public Function CreateGeographicCoordinateSystem(gcsType As Integer) As IGeographicCoordinateSystem Implements ISpatialReferenceFactory.CreateGeographicCoordinateSystem
            ' Only WGS84 is created here and any other code throws NotSupportedException, whereas
            ' the host's SpatialReferenceEnvironment builds any of its predefined geographic
            ' systems.
            If gcsType <> esriSRGeoCSType.esriSRGeoCS_WGS1984 Then Throw New NotSupportedException("Only WGS84 is known here.")
            Return New GeographicCoordinateSystem
        End Function
    End Class

    ''' <summary>What every stand-in geometry shares: spatial reference, projection and relations.</summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry, IRelationalOperator
        Public MustOverride ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference

        ''' <summary>The vertices; for an area the ring, closed.</summary>
        Friend MustOverride Function Vertices() As List(Of Point)

        ''' <summary>The segments; a point or a multipoint gives segments of no length.</summary>
        Friend Overridable Function Segments() As List(Of Point())
            Return Vertices().Select(Function(p) {p, p}).ToList()
        End Function

        ''' <summary>Whether (x, y) lies inside the area; lines and points have none.</summary>
        Friend Overridable Function Encloses(p As Point) As Boolean
            Return False
        End Function

        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim v = Vertices()
                Dim e As New Envelope
                If v.Count > 0 Then e.PutCoords(v.Min(Function(p) p.X), v.Min(Function(p) p.Y), v.Max(Function(p) p.X), v.Max(Function(p) p.Y))
                e.SpatialReference = SpatialReference
                Return e
            End Get
        End Property

        ''' <summary>WGS84 is the only spatial reference here, so a geometry stays put.</summary>
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub

        Public Function Contains(other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            ' Only the other geometry's vertices are tested, and a vertex on the boundary counts
            ' as contained; the host's Contains needs the whole other geometry inside and does not
            ' count a point lying only on the boundary, so a segment that leaves a concave polygon
            ' between two inside vertices passes here but not there.
            Return CType(other, GeometryBase).Vertices().All(Function(p) Encloses(p) OrElse Segments().Any(Function(s) Relate.Cross(s(0), s(1), p, p) IsNot Nothing))
        End Function

        Friend Function Disjoint(other As IGeometry) As Boolean
            Return Relate.Crossings(Me, CType(other, GeometryBase)).Count = 0 AndAlso
                Not CType(other, GeometryBase).Vertices().Any(Function(p) Encloses(p)) AndAlso
                Not Vertices().Any(Function(p) CType(other, GeometryBase).Encloses(p))
        End Function
    End Class

    Public Class Point
        Inherits GeometryBase
        Implements IPoint
        Private m_bSet As Boolean

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double)
            PutCoords(x, y)
        End Sub

        Public Property X As Double Implements IPoint.X
        Public Property Y As Double Implements IPoint.Y

        Public Sub PutCoords(x As Double, y As Double) Implements IPoint.PutCoords
            Me.X = x
            Me.Y = y
            m_bSet = True
        End Sub

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Not m_bSet AndAlso X = 0 AndAlso Y = 0
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Friend Overrides Function Vertices() As List(Of Point)
            Return If(IsEmpty, New List(Of Point), New List(Of Point) From {Me})
        End Function
    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope
        Public Property XMin As Double Implements IEnvelope.XMin
        Public Property YMin As Double Implements IEnvelope.YMin
        Public Property XMax As Double Implements IEnvelope.XMax
        Public Property YMax As Double Implements IEnvelope.YMax
        Private m_bSet As Boolean

        Public Sub PutCoords(xMin As Double, yMin As Double, xMax As Double, yMax As Double) Implements IEnvelope.PutCoords
            Me.XMin = xMin
            Me.YMin = yMin
            Me.XMax = xMax
            Me.YMax = yMax
            m_bSet = True
        End Sub

        Public Sub CenterAt(p As IPoint) Implements IEnvelope.CenterAt
            Dim dx As Double = p.X - (XMin + XMax) / 2, dy As Double = p.Y - (YMin + YMax) / 2
            PutCoords(XMin + dx, YMin + dy, XMax + dx, YMax + dy)
        End Sub

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Not m_bSet
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property

        Friend Overrides Function Vertices() As List(Of Point)
            If IsEmpty Then Return New List(Of Point)
            Return New List(Of Point) From {New Point(XMin, YMin), New Point(XMax, YMin), New Point(XMax, YMax), New Point(XMin, YMax), New Point(XMin, YMin)}
        End Function

        Friend Overrides Function Segments() As List(Of Point())
            Return Relate.Chain(Vertices())
        End Function

        Friend Overrides Function Encloses(p As Point) As Boolean
            Return Not IsEmpty AndAlso p.X >= XMin AndAlso p.X <= XMax AndAlso p.Y >= YMin AndAlso p.Y <= YMax
        End Function
    End Class

    Public Class EnvelopeClass
        Inherits Envelope
    End Class

    ''' <summary>A geometry made of a list of vertices.</summary>
    Public MustInherit Class PointList
        Inherits GeometryBase
        Implements ITopologicalOperator
        Friend ReadOnly Pts As New List(Of Point)

        Friend Sub AddPoint(p As IPoint)
            Pts.Add(New Point(p.X, p.Y))
        End Sub

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Pts.Count = 0
            End Get
        End Property

        Friend Overrides Function Vertices() As List(Of Point)
            Return Pts.ToList()
        End Function

        ''' <summary>In dimension 0: the points where the two meet (touching ends count), one Point or a Multipoint.</summary>
        Public Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            ' Only dimension 0 is supported here, while the host's Intersect also returns lines
            ' and areas for dimensions 1 and 2.
            If resultDimension <> esriGeometryDimension.esriGeometry0Dimension Then Throw New NotSupportedException("Only points of intersection are known here.")
            Dim hits = Relate.Crossings(Me, CType(other, GeometryBase))
            Dim result As GeometryBase
            ' A single crossing comes back as a Point and no crossing as an empty Multipoint,
            ' whereas the host returns a Multipoint for every dimension 0 result.
            If hits.Count = 1 Then
                result = hits(0)
            Else
                Dim m As New Multipoint
                m.Pts.AddRange(hits)
                result = m
            End If
            result.SpatialReference = SpatialReference
            Return result
        End Function
    End Class

    Public Class Multipoint
        Inherits PointList
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property
    End Class

    Public Class Polyline
        Inherits PointList
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property

        Friend Overrides Function Segments() As List(Of Point())
            Return Relate.Chain(Vertices())
        End Function
    End Class

    Public Class Polygon
        Inherits Polyline
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        Friend Overrides Function Vertices() As List(Of Point)
            Dim v = Pts.ToList()
            If v.Count > 0 AndAlso (v(0).X <> v(v.Count - 1).X OrElse v(0).Y <> v(v.Count - 1).Y) Then v.Add(v(0))
            Return v
        End Function

        ''' <summary>Even-odd rule over the ring.</summary>
        Friend Overrides Function Encloses(p As Point) As Boolean
            Dim inside As Boolean = False
            For Each s In Segments()
                If (s(0).Y > p.Y) <> (s(1).Y > p.Y) AndAlso p.X < (s(1).X - s(0).X) * (p.Y - s(0).Y) / (s(1).Y - s(0).Y) + s(0).X Then inside = Not inside
            Next
            Return inside
        End Function
    End Class

    Friend Module Relate
        ''' <summary>
        ''' Crossings and relations here use this fixed tolerance, whereas the host takes its
        ''' tolerance from the geometries' spatial reference.
        ''' </summary>
        Private Const Tolerance As Double = 0.000000001

        Friend Function Chain(v As List(Of Point)) As List(Of Point())
            Dim result As New List(Of Point())
            For i As Integer = 1 To v.Count - 1
                result.Add({v(i - 1), v(i)})
            Next
            If v.Count = 1 Then result.Add({v(0), v(0)})
            Return result
        End Function

        ''' <summary>The distinct points where the segments of a and b meet.</summary>
        Friend Function Crossings(a As GeometryBase, b As GeometryBase) As List(Of Point)
            Dim hits As New List(Of Point)
            For Each s In a.Segments()
                For Each t In b.Segments()
                    Dim p = Cross(s(0), s(1), t(0), t(1))
                    If p IsNot Nothing AndAlso Not hits.Any(Function(h) Math.Abs(h.X - p.X) < Tolerance AndAlso Math.Abs(h.Y - p.Y) < Tolerance) Then hits.Add(p)
                Next
            Next
            Return hits
        End Function

        ''' <summary>Where segment ab meets segment cd (an end of the shared part when they overlap), or Nothing.</summary>
        Friend Function Cross(a As Point, b As Point, c As Point, d As Point) As Point
            Dim rx = b.X - a.X, ry = b.Y - a.Y, sx = d.X - c.X, sy = d.Y - c.Y
            Dim den = rx * sy - ry * sx
            If Math.Abs(den) > Tolerance * Tolerance Then
                Dim t = ((c.X - a.X) * sy - (c.Y - a.Y) * sx) / den
                Dim u = ((c.X - a.X) * ry - (c.Y - a.Y) * rx) / den
                If t < -Tolerance OrElse t > 1 + Tolerance OrElse u < -Tolerance OrElse u > 1 + Tolerance Then Return Nothing
                Return New Point(a.X + t * rx, a.Y + t * ry)
            End If
            For Each pair In {({a, c, d}), ({b, c, d}), ({c, a, b}), ({d, a, b})}
                If OnSegment(pair(0), pair(1), pair(2)) Then Return New Point(pair(0).X, pair(0).Y)
            Next
            Return Nothing
        End Function

        Private Function OnSegment(p As Point, c As Point, d As Point) As Boolean
            Dim len = Math.Sqrt((d.X - c.X) ^ 2 + (d.Y - c.Y) ^ 2)
            If Math.Abs((p.X - c.X) * (d.Y - c.Y) - (p.Y - c.Y) * (d.X - c.X)) > Tolerance * Math.Max(len, 1) Then Return False
            Return p.X >= Math.Min(c.X, d.X) - Tolerance AndAlso p.X <= Math.Max(c.X, d.X) + Tolerance AndAlso
                p.Y >= Math.Min(c.Y, d.Y) - Tolerance AndAlso p.Y <= Math.Max(c.Y, d.Y) + Tolerance
        End Function
    End Module

End Namespace
