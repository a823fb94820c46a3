Imports ProspectDirector.Core.Plugins

''' <summary>
''' MappingSelector over the plug-in's stored mappings: priority order, detection rules and the
''' errors when nothing can be selected.
''' </summary>
Public Class MappingSelectorTests

    ''' <summary>
    ''' Every test starts with no stored mapping files, so only the files it adds take part.
    ''' </summary>
    Public Sub New()
        LoadPlatform()
        PluginFile.DeleteFiles(PluginID, "translation")
    End Sub

    ''' <summary>
    ''' The priority text is inserted raw, so an empty string leaves the attribute out. The rules
    ''' become children of the workbook element, and the file is named v{version}.xml.
    ''' </summary>
    Private Shared Sub Add(version As String, priority As String, rules As String)
        AddMapping($"<mapping><workbook type=""Budget"" version=""{version}"" {priority}>{rules}</workbook></mapping>", $"v{version}.xml")
    End Sub

    ''' <summary>
    ''' Sheet Summary has A1 = "Budget" and B2 = "Kind A", and the workbook-level name Kind points
    ''' at B2.
    ''' </summary>
    Private Shared Function Reader() As WorkbookReader
        Return New WorkbookReader(MakeWorkbook(
            New Dictionary(Of String, Object) From {{"Summary!A1", "Budget"}, {"Summary!B2", "Kind A"}},
            New Dictionary(Of String, String) From {{"Kind", "Summary!$B$2"}}))
    End Function

    <Fact>
    Public Sub Select_TriesTheLowestPriorityFirst()
        ' v1 (priority 5) and v3 (priority 1) both match, and v2 has no priority, so it ranks
        ' last. v3 wins because the lowest number is tried first. "budget" finds the Budget
        ' mappings, so the type is matched regardless of case. Select also sets Version and Type
        ' on the reader.
        Add("1", "priority=""5""", "<worksheet name=""Summary""><cell name=""A1"" value=""Budget"" /></worksheet>")
        Add("2", "", "")
        Add("3", "priority=""1""", "<worksheet name=""Summary""><cell name=""A1"" value=""Budget"" /></worksheet>")
        Dim wb = Reader()
        Dim map = New MappingSelector(PluginID, "budget").Select(wb, True)
        Assert.Equal("v3.xml", map.Name)
        Assert.Equal("3", wb.Version)
        Assert.Equal("Budget", wb.Type)
    End Sub

    <Fact>
    Public Sub Select_FollowsCellAndRangeRules_AndFailsWhenNoneMatch()
        ' v1 fails because "budget" differs from "Budget" in case. v2 fails on a missing sheet, v3
        ' on a range value, and v4 on a missing name. v5 matches: a range rule without value only
        ' needs the name to exist. v6 would also match but ranks after v5.
        Add("1", "priority=""1""", "<worksheet name=""Summary""><cell name=""A1"" value=""budget"" /></worksheet>")
        Add("2", "priority=""2""", "<worksheet name=""Missing""><cell name=""A1"" value=""Budget"" /></worksheet>")
        Add("3", "priority=""3""", "<worksheet name=""Summary""><range name=""Kind"" value=""Kind B"" /></worksheet>")
        Add("4", "priority=""4""", "<worksheet name=""Summary""><range name=""Absent"" /></worksheet>")
        Add("5", "priority=""5""", "<worksheet name=""Summary""><range name=""Kind"" /><cell name=""A1"" value=""Budget"" /></worksheet>")
        Add("6", "priority=""6""", "<worksheet name=""Summary""><range name=""Kind"" value=""Kind A"" /></worksheet>")
        Dim wb = Reader()
        ' Without the second argument, Select returns Nothing, yet it still sets the reader's
        ' Version from the chosen mapping, v5.
        Assert.Null(New MappingSelector(PluginID).Select(wb))
        Assert.Equal("5", wb.Version)

        PluginFile.DeleteFiles(PluginID, "translation")
        ' The only mapping expects "Quote" in A1, so no rule set matches and Select throws
        ' SELECTOR_NO_MATCH instead of returning Nothing.
        Add("1", "priority=""1""", "<worksheet name=""Summary""><cell name=""A1"" value=""Quote"" /></worksheet>")
        Dim ex = Assert.Throws(Of MappingException)(Function() New MappingSelector(PluginID).Select(Reader()))
        Assert.Equal(Resources.SELECTOR_NO_MATCH, ex.Message)
    End Sub

    <Fact>
    Public Sub Selector_NeedsMappingFiles_OfTheRequestedType()
        ' The constructor itself fails when no mapping files are stored. It also fails, with the
        ' type formatted into the message, when files exist but none has the requested type.
        Dim ex = Assert.Throws(Of MappingException)(Function() New MappingSelector(PluginID))
        Assert.Equal(Resources.SELECTOR_NO_MAPPING_FILES, ex.Message)
        Add("1", "", "")
        ex = Assert.Throws(Of MappingException)(Function() New MappingSelector(PluginID, "Quote"))
        Assert.Equal(String.Format(Resources.SELECTOR_NO_MAPPING_TYPE, "Quote"), ex.Message)
    End Sub

End Class
