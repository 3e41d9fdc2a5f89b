Public Class pelritoUtilsTests
    Private Const sJFL As String = "{_CLASS:""Pole"",_FOID:""123"",_GEOM:""LINESTRING(1 2,3 4)"",_STYLE:""Red,2"",FieldName:""x"",Name:""6"" pipe"",},"

    <Fact>
    Public Sub JFLRecordFieldsAreReadAndReplaced()
        ' values may hold commas and quotes; Name must not match inside FieldName
        Assert.Equal("LINESTRING(1 2,3 4)", ExtractJSONfield("_GEOM", sJFL))
        Assert.Equal("Red,2", ExtractJSONfield("_STYLE", sJFL))
        Assert.Equal("6"" pipe", ExtractJSONfield("Name", sJFL))
        Assert.Equal("", ExtractJSONfield("Missing", sJFL))
        Assert.Equal(New List(Of String) From {"_CLASS", "_FOID", "_GEOM", "_STYLE", "FieldName", "Name"}, ExtractJSONFieldNames(sJFL))

        Dim sNew As String = ReplaceJSONfield("_STYLE", "Blue,1", sJFL)
        Assert.Equal("Blue,1", ExtractJSONfield("_STYLE", sNew))
        Assert.Equal("x", ExtractJSONfield("FieldName", sNew))
        ' a missing field is added inside the record
        sNew = ReplaceJSONfield("Age", "12", "{_CLASS:""Pole""},")
        Assert.Equal("{_CLASS:""Pole"",Age:""12""},", sNew)

        ' a K-Sources block spans lines
        Dim sBlock As String = "{" & Environment.NewLine & "CLASS:""Trees""," & Environment.NewLine & "SOURCEGEOMETRY:""East,North""," & Environment.NewLine & "},"
        Assert.Equal("Trees", ExtractJSONfield("CLASS", sBlock))
        Assert.Equal("East,North", ExtractJSONfield("SOURCEGEOMETRY", sBlock))
    End Sub

    <Fact>
    Public Sub DelimitedFieldsAreZeroBased()
        Assert.Equal("100.5", getCSVField(0, "100.5,200", ","))
        Assert.Equal("", getCSVField(2, "100.5,200", ","))
        Assert.Equal(4, getCSVFieldI(1, "pline 4", " "))
        Assert.Equal(200.25, getCSVFieldN(1, "100 200.25", " "))
        Assert.Equal(0, getCSVFieldI(1, "SiteID:", ":"))
        Assert.Equal(2, getCharCount("25/12/2020", "/"))
        Assert.Equal("'O''Neil'", sqlTextDelim("O'Neil"))
        Assert.Equal(New Date(2020, 12, 25, 13, 5, 9), ToDate(StandardDate(New Date(2020, 12, 25, 13, 5, 9), True)))
        Assert.Equal("25/12/2020", StandardDate(ToDate("25/12/2020"), False))
    End Sub

    <Fact>
    Public Sub WKTIsParsedAndWritten()
        Dim pt As dPT3d = WKTtoPT("POINT(1851676.5 5545085)")
        Assert.Equal(1851676.5, pt.X)
        Assert.Equal(5545085, pt.Y)
        Assert.Equal(3.5, WKTtoPT("POINT(1 2 3.5)").Z)

        Dim pts As New List(Of dPT3d)
        Assert.Equal(4, WKTtoPTS("POLYGON((0 0,10 0,10 10,0 0))", pts))
        Assert.Equal(10, pts(2).Y)
        Assert.Equal(2, WKTtoPTS("LINESTRING(1 2 3,4 5 6)", pts))
        Assert.Equal(6, pts(1).Z)

        ' three decimals; a closed line is closed back to its first point; levels only when set
        Dim sWKT As String = PolyLinetoWKT(New List(Of dPT3d) From {New dPT3d(0, 0, 0), New dPT3d(4, 0, 0), New dPT3d(4, 2, 0)}, True)
        Assert.Equal("POLYGON(0.000 0.000,4.000 0.000,4.000 2.000,0.000 0.000)", sWKT)
        Assert.Equal("LINESTRING(0.500 1.000 0.000,3.000 4.000 5.000)", PolyLinetoWKT(New List(Of dPT3d) From {New dPT3d(0.5, 1, 0), New dPT3d(3, 4, 5)}, False))
        Assert.Equal("POINT(1.250 2.000 3.000)", PTtoWKT(New dPT3d(1.25, 2, 3)))
        Assert.Equal("POINT(1851676.123 5545085.000)", PTtoWKT(New dPT3d(1851676.1234, 5545085, 0)))
        Assert.Equal("LINESTRING(0.5 1,3 4)", To2D("LINESTRING(0.5 1 2,3 4 5)"))
        Assert.Equal("POINT(1 2)", To2D("POINT(1 2)"))

        Dim ptC As dPT3d = PolyCentre(New List(Of dPT3d) From {New dPT3d(0, 0, 0), New dPT3d(4, 0, 0), New dPT3d(4, 2, 0), New dPT3d(0, 2, 0)})
        Assert.Equal(2, ptC.X, 6)
        Assert.Equal(1, ptC.Y, 6)
    End Sub

    <Fact>
    Public Sub SettingsRoundTrip()
        SetConfigSetting("HELPERTESTKEY", "first")
        SetConfigSetting("HELPERTESTKEY", "c:\temp\a=b")
        Assert.Equal("c:\temp\a=b", GetConfigSetting("helpertestkey"))
        Assert.Equal(1, ReadAllLines(GetMyDaldarixFolder() & "\K-Config.TXT").Where(Function(s) s.StartsWith("HELPERTESTKEY=")).Count)
        Assert.Equal("", GetConfigSetting("HELPERNOSUCHKEY"))

        Dim sFile As String = GetTempFolder() & "\helperA-settings.txt"
        WriteCompleteFile(sFile, "Pole-DISABLED=Depth,Gain" & Environment.NewLine & "Pole-TOP=<FOID>" & Environment.NewLine)
        Assert.Equal("Depth,Gain", GetSetting("Pole-DISABLED", sFile, -1))
        Assert.Equal("Gain", GetSetting("Pole-DISABLED", sFile, 1))
        Assert.Equal("", GetSetting("Pole-BOTTOM", sFile, -1))
        Assert.Equal("", GetSetting("Pole-TOP", sFile & ".missing", -1))

        AppendToFile(GetMyDaldarixDesktopDataFolder() & "\K-SourceSettings.TXT", "HelperATrees-Height-AUXFIELD=tblAux,FOID")
        Assert.Equal("tblAux,FOID", GetDataSourceExtentedSetting("HelperATrees", "Height-AUXFIELD"))
        Assert.Equal("", GetDataSourceExtentedSetting("HelperAPoles", "Height-AUXFIELD"))
    End Sub
End Class
