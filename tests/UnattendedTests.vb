Imports FM_ESRI_Bkgnd

''' <summary>The program run as its callers run it: mono FMESRIBkgnd.exe MXD=... GRP=...</summary>
Public Class UnattendedTests

    ''' <summary>
    ''' Writes an ESRI-mode ini, a map document listing roads.json and sites.json, and an empty out
    ''' folder. It then runs the program under mono with MXD and GRP plus any extra arguments.
    ''' </summary>
    Private Shared Function RunProgram(ByVal ParamArray args() As String) As String
        WriteIni("[MAPCONTROL]", "MODE=ESRI")
        Dim sData As String = NewData()
        File.WriteAllLines(Path.Combine(sData, "all.mxd"), {"roads.json", "sites.json"})
        Directory.CreateDirectory(Path.Combine(sData, "out"))
        Dim sArgs As String = String.Join(" ", {"MXD=" & sData & "/all.mxd", "GRP=" & sData & "/out/job.grp"}.Concat(args))
        ' The shell isn't used, so mono starts directly. The assembly path is quoted in case it
        ' holds spaces.
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(frmMain).Assembly.Location & """ " & sArgs) With {.UseShellExecute = False})
            ' The run may take up to two minutes before the test fails.
            Assert.True(p.WaitForExit(120000))
        End Using
        Return Path.Combine(sData, "out")
    End Function

    <Fact>
    Public Sub GrpRunExportsTheWholeDataSetInTilesLogsOkAndCloses()
        Dim sOut As String = RunProgram("MAXENTITIES=1", "GRID=500")
        ' With one entity per tile and a 500 grid, only the tiles holding data are written, and
        ' the log is named after the GRP file.
        Assert.Equal({"AA1.vdf", "AB2.vdf", "job.log"}, Directory.GetFiles(sOut).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f))
        Assert.Equal({"POLYLINE" & vbTab & "roads" & vbTab & "open" & vbTab & "0 0;100 100;200 100", "POINT" & vbTab & "sites" & vbTab & "50 60"},
                     File.ReadAllLines(Path.Combine(sOut, "AA1.vdf")).Select(Function(l) String.Join(vbTab, l.Split(CChar(vbTab)).TakeWhile(Function(f) Not f.Contains("=")))))
        Assert.Equal("OK", File.ReadAllText(Path.Combine(sOut, "job.log")).Trim)
    End Sub

    <Fact>
    Public Sub GrpRunWithUnreadableMaxEntitiesLogsCancel()
        Dim sOut As String = RunProgram("MAXENTITIES=many")
        ' A MAXENTITIES value that isn't a number writes no tiles, only a log that says CANCEL.
        Assert.Equal({"job.log"}, Directory.GetFiles(sOut).Select(AddressOf Path.GetFileName))
        Assert.Equal("CANCEL", File.ReadAllText(Path.Combine(sOut, "job.log")).Trim)
    End Sub
End Class
