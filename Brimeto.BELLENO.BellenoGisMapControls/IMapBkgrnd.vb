''' <summary>
''' Exports the features of the listed map layers that fall in a window into a VectorDraw drawing.
''' </summary>
Public Interface IMapBkgrnd

    Event statusUpdate(ByVal sStatus As String)

    Property TestPolylineMiddlePoint() As Boolean
    Property StatusMessage() As String
    Property ApplicationPath() As String
    Property LayerList() As String()
    Property gridSize() As Double
    Property ExportAllFields() As Boolean

    ''' <summary>Draws the features into VD and returns how many were exported.</summary>
    Function createBackgroundVdf(ByVal VD As AxVDProLib5.AxVDPro, ByVal window As ItpsMapControl.Extents) As Integer

End Interface
