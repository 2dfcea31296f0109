Imports Brimeto.BELLENO.Controls.BellenoSisControls
Imports NetTopologySuite.Geometries

''' <summary>
''' The map control of Cadcorp mode: ItpsMapControl over one Cadcorp SIS map control, whose
''' overlays are the map's layers.
''' </summary>
Public Class BellenoCadcorpMapControl
    Inherits UserControl
    Implements ItpsMapControl

    Private SISMAP As New BellenoSisMapControl

    Public Sub New()
        SISMAP.Dock = DockStyle.Fill
        Controls.Add(SISMAP)
    End Sub

    Public Function getCadcorpMapControl() As BellenoSisMapControl
        Return SISMAP
    End Function

    ''' <summary>
    ''' The values of sField in the first overlay named sLayer (any case) that contain sSearch,
    ''' any case. With bPanToFirstResult, a first match that is a point centres the view on it
    ''' and Nothing is returned.
    ''' </summary>
    Public Function search(ByVal sLayer As String, ByVal sField As String, ByVal sSearch As String, ByVal bPanToFirstResult As Boolean) As String() Implements ItpsMapControl.search
        Dim overlay = SISMAP.Overlays.FirstOrDefault(Function(o) String.Compare(o.Name, sLayer, True) = 0)
        If overlay Is Nothing OrElse sField.Length = 0 Then Return New String() {}
        Dim iField As Integer = overlay.Fields.FindIndex(Function(f) String.Compare(f, sField, True) = 0)
        If iField < 0 Then Return New String() {}
        Dim found = overlay.Features.Where(Function(f) f.Values(iField) IsNot Nothing AndAlso
            f.Values(iField).ToString.ToUpper.Contains(sSearch.ToUpper.Trim)).ToList
        If bPanToFirstResult AndAlso found.Count > 0 AndAlso TypeOf found(0).Geometry Is Point Then
            Dim env As Envelope = SISMAP.ViewExtent
            Dim centre As Coordinate = found(0).Geometry.Coordinate
            SISMAP.ViewExtent = New Envelope(centre.X - env.Width / 2, centre.X + env.Width / 2, centre.Y - env.Height / 2, centre.Y + env.Height / 2)
            Return Nothing
        End If
        Return found.Select(Function(f) f.Values(iField).ToString).ToArray
    End Function

    Public Function getLayerFilterList() As String Implements ItpsMapControl.getLayerFilterList
        Return "Overlay Files|*.*"
    End Function

    Public Function getFullExtents() As ItpsMapControl.Extents Implements ItpsMapControl.getFullExtents
        Return ToExtents(SISMAP.FullExtent)
    End Function

    Public Function getCurrentExtents() As ItpsMapControl.Extents Implements ItpsMapControl.getCurrentExtents
        Return ToExtents(SISMAP.ViewExtent)
    End Function

    Private Shared Function ToExtents(ByVal env As Envelope) As ItpsMapControl.Extents
        Return New ItpsMapControl.Extents(env.MinX, env.MinY, env.MaxX, env.MaxY)
    End Function

    ''' <summary>For each named layer, the items of every overlay with that name that intersect the window.</summary>
    Public Function getNumEntities(ByVal window As ItpsMapControl.Extents, ByVal sLayerlist() As String) As Integer Implements ItpsMapControl.getNumEntities
        Dim env As New Envelope(window.xMin, window.xMax, window.yMin, window.yMax)
        Return sLayerlist.Where(Function(s) s IsNot Nothing).Sum(Function(s) _
            SISMAP.Overlays.Where(Function(o) o.Name = s).Sum(Function(o) o.FeaturesIn(env).Count))
    End Function

    ''' <summary>There is no ArcGIS map control in Cadcorp mode.</summary>
    Public Function BellenoGetMapControl() As ESRI.ArcGIS.Controls.AxMapControl Implements ItpsMapControl.BellenoGetMapControl
        Return Nothing
    End Function

    Public Function getEsriMapControl() As ESRI.ArcGIS.Controls.AxMapControl Implements ItpsMapControl.getEsriMapControl
        Return Nothing
    End Function

    Public Function layerCount() As Integer Implements ItpsMapControl.layerCount
        Return SISMAP.Overlays.Count
    End Function

    Public Sub showHelpInfo() Implements ItpsMapControl.showHelpInfo
        MessageBox.Show("Cadcorp SIS licence level: " & SISMAP.Level.ToString)
    End Sub

    ''' <summary>After every load the view is zoomed to the full extent of all overlays.</summary>
    Public Sub addLayerFromFile(ByVal sFile As String) Implements ItpsMapControl.addLayerFromFile
        SISMAP.AddOverlay(sFile)
        SISMAP.ViewExtent = SISMAP.FullExtent
    End Sub

    Public Function getLayerName(ByVal index As Integer) As String Implements ItpsMapControl.getLayerName
        Return SISMAP.Overlays(index).Name
    End Function

    Public Property LayerVisibility(ByVal index As Integer) As Boolean Implements ItpsMapControl.LayerVisibility
        Get
            Return SISMAP.Overlays(index).Visible
        End Get
        Set(value As Boolean)
            SISMAP.Overlays(index).Visible = value
        End Set
    End Property

    Public Sub deleteLayer(ByVal index As Integer) Implements ItpsMapControl.deleteLayer
        SISMAP.Overlays.RemoveAt(index)
    End Sub
End Class
