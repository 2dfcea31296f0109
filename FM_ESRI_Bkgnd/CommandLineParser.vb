Namespace Global.Brimeto.BELLENO.Tools

    ''' <summary>The program's arguments, each NAME=value; names match whatever their case.</summary>
    Public Class CommandLineParser
        Private ReadOnly mArgs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
            For Each sArg As String In Environment.GetCommandLineArgs.Skip(1)
                Dim iEquals As Integer = sArg.IndexOf("="c)
                If iEquals > 0 Then mArgs(sArg.Substring(0, iEquals)) = sArg.Substring(iEquals + 1)
            Next
        End Sub

        ''' <summary>The value of the argument, or "" when it isn't given.</summary>
        Default Public ReadOnly Property Item(ByVal sName As String) As String
            Get
                Dim sValue As String = ""
                Return If(mArgs.TryGetValue(sName, sValue), sValue, "")
            End Get
        End Property
    End Class
End Namespace
