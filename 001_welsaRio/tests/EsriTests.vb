' ESRI sources: CommitAll into a table of a map document of the stand-in (stubs/ArcGIS).
Public Class EsriTests
    ''' <summary>
    ''' The same FOID is committed twice with a moved point. The table file should end with one row
    ''' per FOID, plus a row for the added S2, and nothing left to commit.
    ''' </summary>
    <Fact>
    Public Sub CommitAll_Twice_UpdatesTheTableRowsWithoutDuplicates()
        Dim sMap As String = GetMyDaldarixDesktopDataFolder() & "/c2map"
        IO.Directory.CreateDirectory(sMap)
        ' The map file names the Signs table. The assertions read its rows from the tab-separated
        ' Signs.txt beside it.
        IO.File.WriteAllText(sMap & "/site.mxd", "Signs" & vbLf)
        IO.File.WriteAllText(sMap & "/Signs.txt", "FOID" & vbTab & "SHAPE" & vbTab & "Legend" & vbLf & "S1" & vbTab & "POINT(0 0)" & vbTab & "STOP" & vbLf)
        PostGISTests.MakeSources("{_CLASS:""C2Signs"",_FOID:""S1"",_GEOM:""POINT(5 6 7)"",_EDITTED:""2024-05-01 10:00:00"",Legend:""GIVE WAY|Give way"",Other:""x""},",
                                 "{_CLASS:""C2Signs"",_FOID:""S2"",_GEOM:""POINT(8 9 1)"",_EDITTED:""2024-05-01 10:00:00"",Legend:""YIELD""},")
        Call New DesktopExternalDataSource().CommitAll()
        PostGISTests.MakeSources("{_CLASS:""C2Signs"",_FOID:""S1"",_GEOM:""POINT(5 7 7)"",_EDITTED:""2024-05-02 10:00:00"",Legend:""NO ENTRY""},")
        Call New DesktopExternalDataSource().CommitAll()
        ' The Z value is dropped (POINT(5 7 7) is written as POINT(5 7)). S1 is overwritten in
        ' place rather than added again. Other, which has no column, is not written.
        Assert.Equal({"FOID" & vbTab & "SHAPE" & vbTab & "Legend", "S1" & vbTab & "POINT(5 7)" & vbTab & "NO ENTRY", "S2" & vbTab & "POINT(8 9)" & vbTab & "YIELD"},
                     IO.File.ReadAllLines(sMap & "/Signs.txt"))
        ' Every stored edit was exported by the earlier commits, so a third commit finds nothing
        ' and returns 0.
        Assert.Equal(0, New DesktopExternalDataSource().CommitAll())
    End Sub
End Class
