' Stand-in for ArcGIS Engine's geometry types (ESRI.ArcGIS.Geometry), which can't be had here: only
' the members that the project calls. All data shares one spatial reference, so Project keeps the
' coordinates as they are.
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>
    ''' Wraps NetTopologySuite geometries as ArcGIS-style shapes through FromNts. A point becomes a
    ''' Point. A line or multi-line becomes a polyline GeometryList of Path parts. A polygon or
    ''' multipolygon becomes a Polygon whose parts list each shell and then its holes, with a
    ''' dictionary holding each shell's hole count for InteriorRingCount and ExteriorRingBag.
    ''' Envelope, Path and Ring only hold the coordinates they are given and run no checks on them.
    ''' </summary>
    Public Enum esriGeometryType
        esriGeometryPoint = 1
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryPath = 6
        esriGeometryRing = 11
    End Enum

    Public Interface ISpatialReference
        ReadOnly Property Name As String
        ReadOnly Property Abbreviation As String
        ReadOnly Property [Alias] As String
    End Interface

    Public Class UnknownCoordinateSystem
        Implements ISpatialReference
        Public ReadOnly Property Name As String = "Unknown" Implements ISpatialReference.Name
        Public ReadOnly Property Abbreviation As String = "Unknown" Implements ISpatialReference.Abbreviation
        Public ReadOnly Property [Alias] As String = "Unknown" Implements ISpatialReference.Alias
    End Class

    Public Interface IGeometry
        ReadOnly Property GeometryType As esriGeometryType
        Property SpatialReference As ISpatialReference
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
    End Interface

    Public MustInherit Class GeometryBase
        Implements IGeometry
        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub
    End Class

    Public Interface IPoint
        Inherits IGeometry
        ReadOnly Property X As Double
        ReadOnly Property Y As Double
    End Interface

    Public Class Point
        Inherits GeometryBase
        Implements IPoint
        Public Sub New(ByVal dX As Double, ByVal dY As Double)
            X = dX
            Y = dY
        End Sub
        Public ReadOnly Property X As Double Implements IPoint.X
        Public ReadOnly Property Y As Double Implements IPoint.Y
        Public Overrides ReadOnly Property GeometryType As esriGeometryType = esriGeometryType.esriGeometryPoint
    End Class

    Public Interface IEnvelope
        Inherits IGeometry
        ReadOnly Property XMin As Double
        ReadOnly Property YMin As Double
        ReadOnly Property XMax As Double
        ReadOnly Property YMax As Double
        ReadOnly Property Width As Double
        ReadOnly Property Height As Double
        ReadOnly Property LowerLeft As IPoint
        ReadOnly Property UpperRight As IPoint
        Sub PutCoords(ByVal dXMin As Double, ByVal dYMin As Double, ByVal dXMax As Double, ByVal dYMax As Double)
        Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean)
    End Interface

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope
        Public Property XMin As Double Implements IEnvelope.XMin
        Public Property YMin As Double Implements IEnvelope.YMin
        Public Property XMax As Double Implements IEnvelope.XMax
        Public Property YMax As Double Implements IEnvelope.YMax
        Public Overrides ReadOnly Property GeometryType As esriGeometryType = esriGeometryType.esriGeometryEnvelope
        Public ReadOnly Property Width As Double Implements IEnvelope.Width
            Get
                Return XMax - XMin
            End Get
        End Property
        Public ReadOnly Property Height As Double Implements IEnvelope.Height
            Get
                Return YMax - YMin
            End Get
        End Property
        Public ReadOnly Property LowerLeft As IPoint Implements IEnvelope.LowerLeft
            Get
                Return New Point(XMin, YMin)
            End Get
        End Property
        Public ReadOnly Property UpperRight As IPoint Implements IEnvelope.UpperRight
            Get
                Return New Point(XMax, YMax)
            End Get
        End Property
        Public Sub PutCoords(ByVal dXMin As Double, ByVal dYMin As Double, ByVal dXMax As Double, ByVal dYMax As Double) Implements IEnvelope.PutCoords
            XMin = dXMin
            YMin = dYMin
            XMax = dXMax
            YMax = dYMax
        End Sub
        ''' <summary>With asRatio the width and height are scaled about the centre, else each side moves out by dx or dy.</summary>
        Public Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean) Implements IEnvelope.Expand
            If asRatio Then
                dx = Width * (dx - 1) / 2
                dy = Height * (dy - 1) / 2
            End If
            PutCoords(XMin - dx, YMin - dy, XMax + dx, YMax + dy)
        End Sub
        Friend Function ToNts() As Nts.Envelope
            Return New Nts.Envelope(XMin, XMax, YMin, YMax)
        End Function
    End Class

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal index As Integer) As IPoint
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount As Integer
        ReadOnly Property Geometry(ByVal index As Integer) As IGeometry
    End Interface

    Public Interface IRing
        Inherits IGeometry
    End Interface

    Public Interface IEnumGeometry
        Sub Reset()
        Function [Next]() As IGeometry
    End Interface

    Public Interface IPolygon4
        Inherits IGeometry
        ReadOnly Property ExteriorRingBag As IEnumGeometry
        ReadOnly Property InteriorRingCount(ByVal exteriorRing As IRing) As Integer
        Sub SimplifyEx(ByVal allowReorder As Boolean, ByVal allowPathSplitting As Boolean, ByVal keepOrientation As Boolean)
    End Interface

    ''' <summary>A path of a polyline; the Ring subclass is a ring of a polygon.</summary>
    Public Class Path
        Inherits GeometryBase
        Implements IPointCollection
        Private ReadOnly mPoints As Nts.Coordinate()
        Public Sub New(ByVal points As Nts.Coordinate())
            mPoints = points
        End Sub
        Public Overrides ReadOnly Property GeometryType As esriGeometryType = esriGeometryType.esriGeometryPath
        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return mPoints.Length
            End Get
        End Property
        Public ReadOnly Property Point(ByVal index As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return New Point(mPoints(index).X, mPoints(index).Y)
            End Get
        End Property
    End Class

    Public Class Ring
        Inherits Path
        Implements IRing
        Public Sub New(ByVal points As Nts.Coordinate())
            MyBase.New(points)
        End Sub
        Public Overrides ReadOnly Property GeometryType As esriGeometryType = esriGeometryType.esriGeometryRing
    End Class

    ''' <summary>The parts of a polyline or polygon, and an enumeration over a list of them.</summary>
    Public Class GeometryList
        Inherits GeometryBase
        Implements IGeometryCollection, IEnumGeometry
        Protected ReadOnly mParts As New List(Of IGeometry)
        Private mNext As Integer
        Private ReadOnly mType As esriGeometryType
        Public Sub New(ByVal eType As esriGeometryType, ByVal parts As IEnumerable(Of IGeometry))
            mType = eType
            mParts.AddRange(parts)
        End Sub
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return mType
            End Get
        End Property
        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return mParts.Count
            End Get
        End Property
        Public ReadOnly Property Geometry(ByVal index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return mParts(index)
            End Get
        End Property
        Public Sub Reset() Implements IEnumGeometry.Reset
            mNext = 0
        End Sub
        Public Function [Next]() As IGeometry Implements IEnumGeometry.Next
            mNext += 1
            Return If(mNext <= mParts.Count, mParts(mNext - 1), Nothing)
        End Function
    End Class

    ''' <summary>Rings in order: each exterior ring followed by its holes.</summary>
    Public Class Polygon
        Inherits GeometryList
        Implements IPolygon4
        Private ReadOnly mHoles As New Dictionary(Of IGeometry, Integer)
        Public Sub New(ByVal polygons As IEnumerable(Of Nts.Polygon))
            MyBase.New(esriGeometryType.esriGeometryPolygon, {})
            For Each p In polygons
                Dim shell As New Ring(p.Shell.Coordinates)
                mHoles(shell) = p.Holes.Length
                mParts.Add(shell)
                mParts.AddRange(p.Holes.Select(Function(h) New Ring(h.Coordinates)))
            Next
        End Sub
        Public ReadOnly Property ExteriorRingBag As IEnumGeometry Implements IPolygon4.ExteriorRingBag
            Get
                Return New GeometryList(esriGeometryType.esriGeometryRing, mHoles.Keys)
            End Get
        End Property
        Public ReadOnly Property InteriorRingCount(ByVal exteriorRing As IRing) As Integer Implements IPolygon4.InteriorRingCount
            Get
                Return mHoles(exteriorRing)
            End Get
        End Property
        ''' <summary>The rings read from a layer file are kept as they are.</summary>
        Public Sub SimplifyEx(ByVal allowReorder As Boolean, ByVal allowPathSplitting As Boolean, ByVal keepOrientation As Boolean) Implements IPolygon4.SimplifyEx
        End Sub
    End Class

    Friend Module Shapes
        ''' <summary>The ArcGIS shape of a geometry read from a layer file.</summary>
        Friend Function FromNts(ByVal g As Nts.Geometry) As IGeometry
            Select Case True
                Case TypeOf g Is Nts.Point
                    Return New Point(g.Coordinate.X, g.Coordinate.Y)
                Case TypeOf g Is Nts.LineString, TypeOf g Is Nts.MultiLineString
                    Return New GeometryList(esriGeometryType.esriGeometryPolyline,
                        Enumerable.Range(0, g.NumGeometries).Select(Function(i) New Path(g.GetGeometryN(i).Coordinates)))
                Case TypeOf g Is Nts.Polygon, TypeOf g Is Nts.MultiPolygon
                    Return New Polygon(Enumerable.Range(0, g.NumGeometries).Select(Function(i) CType(g.GetGeometryN(i), Nts.Polygon)))
            End Select
            Throw New NotSupportedException(g.GeometryType & " is not a stand-in layer geometry")
        End Function
    End Module
End Namespace
