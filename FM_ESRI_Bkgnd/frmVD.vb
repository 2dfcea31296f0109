''' <summary>Holds the VectorDraw control that an export draws into and saves from.</summary>
Public Class frmVD

End Class
