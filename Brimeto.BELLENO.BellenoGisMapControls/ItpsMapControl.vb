''' <summary>
''' A map control that the exporter drives: its layers, the view and the data's extents, the
''' entity count in a window, search and layer visibility.
''' </summary>
Public Interface ItpsMapControl

    ''' <summary>A rectangle in map units.</summary>
    Class Extents
        Public xMin As Double
        Public yMin As Double
        Public xMax As Double
        Public yMax As Double

        Public Sub New(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double)
            Me.xMin = xMin
            Me.yMin = yMin
            Me.xMax = xMax
            Me.yMax = yMax
        End Sub
    End Class

    Function search(ByVal sLayer As String, ByVal sField As String, ByVal sSearch As String, ByVal bPanToFirstResult As Boolean) As String()
    Function getLayerFilterList() As String
    Function getFullExtents() As Extents
    Function getCurrentExtents() As Extents
    Function getNumEntities(ByVal window As Extents, ByVal sLayerlist() As String) As Integer
    Function BellenoGetMapControl() As ESRI.ArcGIS.Controls.AxMapControl
    Function layerCount() As Integer
    Sub showHelpInfo()
    Sub addLayerFromFile(ByVal sFile As String)
    Function getLayerName(ByVal index As Integer) As String
    Property LayerVisibility(ByVal index As Integer) As Boolean
    Sub deleteLayer(ByVal index As Integer)
    Function getEsriMapControl() As ESRI.ArcGIS.Controls.AxMapControl

End Interface
