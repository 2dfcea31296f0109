Imports Brimeto.BELLENO.Controls.BellenoSisControls
Imports NetTopologySuite.Geometries
Imports VDProLib5

''' <summary>
''' Exports the items of the listed Cadcorp overlays that fall in a window into a VectorDraw
''' drawing, one VD layer per overlay, and raises statusUpdate as it goes.
''' </summary>
Public Class CadcorpBkgrnd
    Implements IMapBkgrnd

    Public Event statusUpdate(ByVal sStatus As String) Implements IMapBkgrnd.statusUpdate
    Private SISMAP As BellenoSisMapControl

    Public Property TestPolylineMiddlePoint As Boolean Implements IMapBkgrnd.TestPolylineMiddlePoint
    Public Property StatusMessage As String Implements IMapBkgrnd.StatusMessage
    Public Property ApplicationPath As String Implements IMapBkgrnd.ApplicationPath
    Public Property LayerList As String() Implements IMapBkgrnd.LayerList
    Public Property gridSize As Double Implements IMapBkgrnd.gridSize
    Public Property ExportAllFields As Boolean Implements IMapBkgrnd.ExportAllFields

    Public Sub New(ByVal mapControl As BellenoSisMapControl)
        SISMAP = mapControl
    End Sub

    ''' <summary>
    ''' Points become VD points, lines open polylines and each ring of an area a closed polyline.
    ''' With TestPolylineMiddlePoint, line work is drawn only when the middle point of its first
    ''' part lies in the window. Returns the number of items exported.
    ''' </summary>
    Public Function createBackgroundVdf(ByVal VD As AxVDProLib5.AxVDPro, ByVal window As ItpsMapControl.Extents) As Integer Implements IMapBkgrnd.createBackgroundVdf
        Dim env As New Envelope(window.xMin, window.xMax, window.yMin, window.yMax)
        Dim iCount As Integer = 0
        RaiseEvent statusUpdate("Export Count " & StatusMessage)
        For Each sLayer As String In LayerList.Where(Function(s) s IsNot Nothing)
            For Each overlay In SISMAP.Overlays.Where(Function(o) o.Name = sLayer)
                VD.ActiveDocument.Layers.Add(sLayer)
                VD.ActiveDocument.ActiveLayer = sLayer
                For Each item In overlay.FeaturesIn(env)
                    Dim figures As New List(Of vdFigure)
                    If TypeOf item.Geometry Is Point Then
                        figures.Add(VD.ActiveDocument.Entities.AddPoint(New Object() {item.Geometry.Coordinate.X, item.Geometry.Coordinate.Y}))
                    Else
                        Dim parts As List(Of LineString) = Enumerable.Range(0, item.Geometry.NumGeometries).SelectMany(Function(i) Lines(item.Geometry.GetGeometryN(i))).ToList
                        Dim middle As Coordinate = parts(0).Coordinates(parts(0).NumPoints \ 2)
                        If TestPolylineMiddlePoint AndAlso Not env.Covers(middle) Then Continue For
                        For Each part In parts
                            Dim line = VD.ActiveDocument.Entities.AddPolyLine(part.Coordinates.Select(Function(c) New Object() {c.X, c.Y}).ToArray)
                            If TypeOf part Is LinearRing Then line.Flag = vdConstPlineFlag.VD_PLINE_CLOSED
                            figures.Add(line)
                        Next
                    End If
                    If ExportAllFields Then
                        For Each fig In figures
                            For i As Integer = 0 To overlay.Fields.Count - 1
                                fig.XProperties.AddXProperty(overlay.Fields(i), vdConstXPropType.vdString, Convert.ToString(item.Values(i)))
                            Next
                        Next
                    End If
                    iCount += 1
                Next
                RaiseEvent statusUpdate("Exporting VD Features" & StatusMessage & " (" & iCount.ToString & ") @ " & Now.ToShortTimeString)
            Next
        Next
        RaiseEvent statusUpdate("Exporting " & StatusMessage & " (Complete @ " & Now.ToShortTimeString & ")")
        Return iCount
    End Function

    ''' <summary>A line, or the rings of an area: the shell and then its holes.</summary>
    Private Shared Function Lines(ByVal part As Geometry) As IEnumerable(Of LineString)
        Dim area = TryCast(part, Polygon)
        If area Is Nothing Then Return {DirectCast(part, LineString)}
        Return New LineString() {area.Shell}.Concat(area.Holes)
    End Function
End Class
