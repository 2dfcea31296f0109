' Stand-in support, not part of the project: reads the stand-in layer files that the ArcGIS and
' Cadcorp stand-ins load (README, "Stand-in layer files"). A file whose text starts with { is a
' GeoJSON FeatureCollection, one feature layer; any other file lists layer files, one path a
' line relative to its own folder, and is one group layer (or, for a map document, the map).
Imports System.IO
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO

Namespace LayerFiles

    ''' <summary>One layer read from a file: features with their fields, or a group of layers.</summary>
    Public Class DataLayer
        Public Name As String
        Public Visible As Boolean = True
        Public Fields As New List(Of String)
        Public Features As New List(Of DataFeature)
        ''' <summary>The layers of a group layer; Nothing for a feature layer.</summary>
        Public Children As List(Of DataLayer)

        ''' <summary>The features whose geometry intersects the window, tested exactly.</summary>
        Public Function FeaturesIn(ByVal window As Envelope) As List(Of DataFeature)
            Dim box As Geometry = GeometryFactory.Default.ToGeometry(window)
            Return Features.Where(Function(f) f.Geometry.Intersects(box)).ToList
        End Function

        ''' <summary>The envelope of all features, those of the group's layers included.</summary>
        Public Function Extent() As Envelope
            Dim env As New Envelope
            For Each f In Features
                env.ExpandToInclude(f.Geometry.EnvelopeInternal)
            Next
            If Children IsNot Nothing Then
                For Each child In Children
                    env.ExpandToInclude(child.Extent)
                Next
            End If
            Return env
        End Function

        ''' <summary>This layer when it holds features, else the feature layers of the group.</summary>
        Public Function FeatureLayers() As List(Of DataLayer)
            If Children Is Nothing Then Return New List(Of DataLayer) From {Me}
            Return Children.SelectMany(Function(c) c.FeatureLayers).ToList
        End Function
    End Class

    ''' <summary>One feature: its geometry and its values in the order of the layer's fields.</summary>
    Public Class DataFeature
        Public Geometry As Geometry
        Public Values As Object()
    End Class

    Public Module LayerFileReader

        Public Function ReadLayer(ByVal sFile As String) As DataLayer
            Dim layer As New DataLayer With {.Name = Path.GetFileNameWithoutExtension(sFile)}
            Dim text As String = File.ReadAllText(sFile)
            If Not text.TrimStart.StartsWith("{") Then
                layer.Children = ReadList(sFile)
                Return layer
            End If
            Dim collection = New GeoJsonReader().Read(Of FeatureCollection)(text)
            ' The fields are the property names in the order first seen.
            For Each f In collection
                If f.Attributes IsNot Nothing Then
                    layer.Fields.AddRange(f.Attributes.GetNames.Where(Function(n) Not layer.Fields.Contains(n)))
                End If
            Next
            For Each f In collection
                layer.Features.Add(New DataFeature With {.Geometry = f.Geometry,
                    .Values = layer.Fields.Select(Function(n) If(f.Attributes IsNot Nothing AndAlso f.Attributes.Exists(n), f.Attributes(n), Nothing)).ToArray})
            Next
            Return layer
        End Function

        ''' <summary>The layers that a group layer file or a map document lists.</summary>
        Public Function ReadList(ByVal sFile As String) As List(Of DataLayer)
            Dim sFolder As String = Path.GetDirectoryName(Path.GetFullPath(sFile))
            Return File.ReadAllLines(sFile).Where(Function(l) l.Trim.Length > 0).
                Select(Function(l) ReadLayer(Path.Combine(sFolder, l.Trim))).ToList
        End Function
    End Module
End Namespace
