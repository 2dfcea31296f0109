Imports System.IO

Namespace Global.Brimeto.BELLENO.Tools

    ''' <summary>
    ''' The ini file beside the program, named after it. Sections and keys match whatever their
    ''' case; a missing file is an empty ini.
    ''' </summary>
    Public Class IniFile
        Private ReadOnly msFile As String
        Private ReadOnly mSections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
            ' The ini path is the assembly's own path with its extension swapped, so Tool.exe
            ' reads Tool.ini beside it, and Save writes back to this same path.
            msFile = Path.ChangeExtension(GetType(IniFile).Assembly.Location, ".ini")
            If Not File.Exists(msFile) Then Exit Sub
            Dim section As Dictionary(Of String, String) = Nothing
            ' Lines are trimmed before any test, so indented headers and keys still parse, and
            ' keys and values lose their surrounding spaces.
            For Each sLine As String In File.ReadAllLines(msFile).Select(Function(l) l.Trim)
                ' A header makes its section current. A repeated header reopens the same
                ' dictionary, so the keys of both blocks merge.
                If sLine.StartsWith("[") AndAlso sLine.EndsWith("]") Then
                    section = GetSection(sLine.Substring(1, sLine.Length - 2).Trim)
                ElseIf section IsNot Nothing AndAlso sLine.Contains("=") AndAlso Not sLine.StartsWith(";") Then
                    ' The split is at the first "=", so "a=b=c" gives key "a" and value "b=c". A
                    ' key seen twice in one section keeps its later value.
                    Dim iEquals As Integer = sLine.IndexOf("="c)
                    section(sLine.Substring(0, iEquals).Trim) = sLine.Substring(iEquals + 1).Trim
                End If
            Next
        End Sub

        ''' <summary>
        ''' A section is created on first use. The reader and the setter therefore share one
        ''' dictionary per name, whatever its case.
        ''' </summary>
        Private Function GetSection(ByVal sSection As String) As Dictionary(Of String, String)
            If Not mSections.ContainsKey(sSection) Then
                mSections(sSection) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            End If
            Return mSections(sSection)
        End Function

        ''' <summary>The value of the key in the section, or "" when there is none.</summary>
        Default Public Property Item(ByVal sSection As String, ByVal sKey As String) As String
            Get
                Dim sValue As String = ""
                ' A failed TryGetValue leaves sValue as Nothing, which the next line turns back
                ' into "".
                If mSections.ContainsKey(sSection) Then mSections(sSection).TryGetValue(sKey, sValue)
                Return If(sValue, "")
            End Get
            Set(value As String)
                ' Setting a key in an unknown section creates that section.
                GetSection(sSection)(sKey) = value
            End Set
        End Property

        Public Sub Save()
            ' The whole file is overwritten from the dictionaries. Comments, blank lines and
            ' skipped lines of the file read are not kept, and a section with no keys still gets
            ' its header.
            Using wr As New StreamWriter(msFile, False)
                For Each section In mSections
                    wr.WriteLine("[" & section.Key & "]")
                    For Each entry In section.Value
                        wr.WriteLine(entry.Key & "=" & entry.Value)
                    Next
                Next
            End Using
        End Sub
    End Class
End Namespace
