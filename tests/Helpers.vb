Imports System.Reflection
Imports FM_ESRI_Bkgnd

''' <summary>What the tests share: layer files in a new folder, the program's ini, its dialogs and mouse.</summary>
Public Module Helpers

    Public ReadOnly IniPath As String = Path.ChangeExtension(GetType(frmMain).Assembly.Location, ".ini")

    ''' <summary>A new folder holding the layer files roads.json (two lines, one far out), sites.json
    ''' (two points), areas.json (a polygon with a hole, one without), town.lyr (a group of roads and
    ''' sites), region.lyr (a group of town and areas) and doc.mxd (sites alone).</summary>
    Public Function NewData() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath, "fmtest" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sFolder)
        WriteCollection(sFolder, "roads",
            Feature("LineString", "[[0,0],[100,100],[200,100]]", """TOID"":""r1"",""NAME"":""High Street"""),
            Feature("LineString", "[[600,600],[900,900]]", """TOID"":""r2"",""NAME"":""Mill Lane"""))
        WriteCollection(sFolder, "sites",
            Feature("Point", "[50,60]", """NAME"":""O'Brien House"",""TOID"":""p1"""),
            Feature("Point", "[700,800]", """NAME"":""Church"""))
        WriteCollection(sFolder, "areas",
            Feature("Polygon", "[[[0,0],[10,0],[10,10],[0,10],[0,0]],[[2,2],[4,2],[4,4],[2,4],[2,2]]]", """DESCTERM"":""Building"",""TOID"":""a1"",""THEME"":""Buildings"",""HEIGHT"":7"),
            Feature("Polygon", "[[[20,0],[30,0],[30,10],[20,0]]]", """TOID"":""a2"""))
        File.WriteAllLines(Path.Combine(sFolder, "town.lyr"), {"roads.json", "sites.json"})
        File.WriteAllLines(Path.Combine(sFolder, "region.lyr"), {"town.lyr", "areas.json"})
        File.WriteAllLines(Path.Combine(sFolder, "doc.mxd"), {"sites.json"})
        Return sFolder
    End Function

    Public Function Feature(ByVal sType As String, ByVal sCoordinates As String, ByVal sProperties As String) As String
        Return "{""type"":""Feature"",""geometry"":{""type"":""" & sType & """,""coordinates"":" & sCoordinates & "},""properties"":{" & sProperties & "}}"
    End Function

    Public Sub WriteCollection(ByVal sFolder As String, ByVal sName As String, ByVal ParamArray features() As String)
        File.WriteAllText(Path.Combine(sFolder, sName & ".json"), "{""type"":""FeatureCollection"",""features"":[" & String.Join(",", features) & "]}")
    End Sub

    ''' <summary>What an export of the window writes, one line an entity.</summary>
    Public Function Export(ByVal bkg As Brimeto.BELLENO.BellenoGisMapControls.IMapBkgrnd, ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double) As String()
        Dim VD As New AxVDProLib5.AxVDPro
        bkg.createBackgroundVdf(VD, New Brimeto.BELLENO.BellenoGisMapControls.ItpsMapControl.Extents(xMin, yMin, xMax, yMax))
        Dim sFile As String = Path.GetTempFileName
        VD.ActiveDocument.SaveAs(sFile, CType(100, VDProLib5.VdConstFileVer))
        Return File.ReadAllLines(sFile)
    End Function

    Public Sub WriteIni(ByVal ParamArray lines() As String)
        File.WriteAllLines(IniPath, lines)
    End Sub

    ''' <summary>Runs the action, closing each dialog it shows; gives their type names and texts.</summary>
    Public Function MessagesShownBy(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList
                                     If frm.Modal Then
                                         texts.Add(frm.GetType.Name & "|" & String.Join("|", frm.GetType.GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).
                                             Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) f.GetValue(frm))))
                                         frm.Close()
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        Try
            action()
        Finally
            tmr.Dispose()
        End Try
        Return texts
    End Function

    ''' <summary>Sends a mouse event (Down, Move or Up) to a control as WinForms does.</summary>
    Public Sub Mouse(ByVal ctl As Control, ByVal sEvent As String, ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        Raise(ctl, "OnMouse" & sEvent, New MouseEventArgs(button, 1, x, y, 0))
    End Sub

    ''' <summary>Calls a control's protected On... method, as WinForms does for input.</summary>
    Public Sub Raise(ByVal ctl As Control, ByVal sMethod As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType}, Nothing).Invoke(ctl, {e})
    End Sub

    Public Sub PumpFor(ByVal iMilliseconds As Integer)
        Dim until As Date = Now.AddMilliseconds(iMilliseconds)
        Do While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Public Function Field(ByVal target As Object, ByVal sName As String) As FieldInfo
        Return target.GetType.GetField(sName, BindingFlags.NonPublic Or BindingFlags.Instance)
    End Function
End Module
