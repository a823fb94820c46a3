Imports System.IO.Compression
Imports Impex.Services.Manage
Imports Jade.Services
Imports ProspectDirector.Core.Plugins

''' <summary>
''' The management service through its client: listing, exporting and importing mappings and
''' templates, and loading and saving the overrides.
''' </summary>
Public Class ManageTests

    Private ReadOnly Client As New ServiceClient(Of IManageService)()

    ''' <summary>
    ''' The Impex plug-in starts disabled for each test; the overrides test enables it itself before
    ''' running an import.
    ''' </summary>
    Public Sub New()
        LoadPlatform()
        Plugin.Load("Impex").Enabled = False
    End Sub

    ''' <summary>
    ''' Every entry gets the same Budget version 9 mapping text whatever its name, so an entry named
    ''' budget.xlsx still holds XML. The Using block closes the archive before the path is returned,
    ''' so the zip is complete on disk. The Guid file name keeps several packages in one test apart.
    ''' </summary>
    Private Shared Function Zip(ParamArray names() As String) As PackageDTO
        Dim path = IO.Path.Combine(WorkDir, Guid.NewGuid().ToString() & ".zip")
        Using archive = ZipFile.Open(path, ZipArchiveMode.Create)
            For Each name In names
                Using writer As New StreamWriter(archive.CreateEntry(name).Open())
                    writer.Write("<mapping format=""1""><workbook type=""Budget"" version=""9"" /></mapping>")
                End Using
            Next
        End Using
        Return New PackageDTO With {.FilePath = path}
    End Function

    <Fact>
    Public Sub ListMappingsAndTemplates_SortByTypeAndVersion()
        ' budget.xml (Budget, version 1) is already stored before these two are added. Quote is
        ' added first but listed last, so the list is ordered by type and then version, not by
        ' insertion.
        AddMapping("<mapping><workbook type=""Quote"" version=""2"" /></mapping>", "quote.xml")
        AddMapping("<mapping><workbook type=""Budget"" version=""2"" /></mapping>", "budget2.xml")
        Dim mappings = Client.Invoke(Function(s) s.ListMappings()).Data
        Assert.Equal({"budget.xml", "budget2.xml", "quote.xml"}, mappings.Select(Function(m) m.Name))
        Assert.Equal({"Budget 1 ann", "Budget 2 ann", "Quote 2 ann"}, mappings.Select(Function(m) $"{m.Type} {m.Version} {m.CreatedBy}"))
        ' CreatedDate comes back as text in the current culture's "g" short date and time form.
        Assert.Equal(#1/31/2026#.ToString("g"), mappings(0).CreatedDate)
        ' Quote is again added before Budget, yet Budget is listed first. Its ID is the Id of the
        ' stored "template" file for that type.
        AddTemplate("quote.xlsx", "Quote", BudgetWorkbook(".xlsx"))
        AddTemplate("budget.xlsx", "Budget", BudgetWorkbook(".xlsx"))
        Dim templates = Client.Invoke(Function(s) s.ListTemplates()).Data
        Assert.Equal({"Budget", "Quote"}, templates.Select(Function(t) t.Type))
        Assert.Equal(PluginFile.Load(PluginID, "template", "Budget").Id, templates(0).ID)
    End Sub

    <Fact>
    Public Sub ExportFiles_GiveOneFileAsItself_AndSeveralOrNoneAsAZip()
        AddMapping("<mapping><workbook type=""Quote"" version=""2"" /></mapping>", "quote.xml")
        ' Mapping files are stored under the "translation" category and looked up by workbook
        ' type.
        Dim quote = PluginFile.Load(PluginID, "translation", "Quote")
        ' A single selected ID is exported as the stored file itself: same name and byte-for-byte
        ' content, written into WorkDir\Export.
        Dim one = Client.Invoke(Function(s) s.ExportMappings(New ExportRequest With {.FileIDs = New HashSet(Of Guid) From {quote.Id}})).Data
        Assert.Equal("quote.xml", one.FileName)
        Assert.Equal(Path.Combine(WorkDir, "Export"), Path.GetDirectoryName(one.FilePath))
        Assert.Equal(quote.GetContent(), File.ReadAllBytes(one.FilePath))

        ' An ExportRequest with no FileIDs exports every mapping. Two files give a zip named
        ' "Translations-…zip" holding both.
        Dim all = Client.Invoke(Function(s) s.ExportMappings(New ExportRequest())).Data
        Assert.Matches("^Translations-.*\.zip$", all.FileName)
        Using archive = ZipFile.OpenRead(all.FilePath)
            Assert.Equal({"budget.xml", "quote.xml"}, archive.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n))
        End Using
        AddTemplate("budget.xlsx", "Budget", BudgetWorkbook(".xlsx"))
        Assert.Matches("^Templates-.*\.zip$", Client.Invoke(Function(s) s.ExportTemplates(New ExportRequest())).Data.FileName)

        ' quote.Id belongs to a mapping, never a template, so it is missing from templates. One
        ' missing ID gives singular wording; two give the plural.
        Dim wording As New Dictionary(Of String, ISet(Of Guid)) From {
            {"Selected template file not found.", New HashSet(Of Guid) From {quote.Id}},
            {"Selected template files not found.", New HashSet(Of Guid) From {quote.Id, Guid.NewGuid()}}}
        ' Once all templates are deleted, an empty ID set asks for everything and gets the "No
        ' template files found." wording. All three cases carry the RecordNotFound code.
        PluginFile.DeleteFiles(PluginID, "template")
        wording("No template files found.") = New HashSet(Of Guid)
        For Each pair In wording
            Dim ex = Assert.Throws(Of ServiceException)(Function() Client.Invoke(Function(s) s.ExportTemplates(New ExportRequest With {.FileIDs = pair.Value})))
            Assert.Equal(CInt(ServiceErrors.RecordNotFound), ex.Code)
            Assert.Equal(pair.Key, ex.Message)
        Next
    End Sub

    <Fact>
    Public Sub ImportMappingsAndTemplates_RefuseEmptyPackages_AndStopAtTheLicence()
        ' Each import runs as a task, and Finish waits for its status. A package with no .xml
        ' fails with "no files", and one with budget.xml stops at the licence. The template import
        ' needs a workbook entry: .xml alone counts as none, and budget.xlsx reaches the licence
        ' message although its content is XML text.
        Dim cases As New Dictionary(Of String, Func(Of IManageService, ServiceResponse(Of Jade.Services.Tasks.TaskDTO))) From {
            {Resources.MAPPING_NO_FILES_FOUND, Function(s) s.ImportMappings(Zip("readme.txt"))},
            {Resources.MAPPING_LICENSE_RESTRICTION, Function(s) s.ImportMappings(Zip("budget.xml", "readme.txt"))},
            {Resources.TEMPLATE_NO_FILES_FOUND, Function(s) s.ImportTemplates(Zip("budget.xml"))},
            {Resources.TEMPLATE_LICENSE_RESTRICTION, Function(s) s.ImportTemplates(Zip("budget.xlsx"))}}
        For Each pair In cases
            Dim status = Finish(Client.Invoke(pair.Value).Data)
            Assert.True(status.Failed)
            Assert.Equal(pair.Key, status.Messages.Last().Text)
        Next
        ' All four imports failed, so only the original version 1 mapping remains; the zipped
        ' version 9 was never stored.
        Assert.Equal("1", Client.Invoke(Function(s) s.ListMappings()).Data.Single().Version)
    End Sub

    <Fact>
    Public Sub SaveOverrides_ValidatesAndSaves_AndTheNextImportFollowsThem()
        ' With no overrides saved yet, Content is Nothing rather than an empty string.
        Assert.Null(Client.Invoke(Function(s) s.LoadOverrides()).Data.Content)
        ' Content that does not parse, a format other than 1, or schema-invalid content is each
        ' refused with the InvalidInput code.
        For Each content In {"not xml", "<overrides format=""2"" />", "<overrides>" & vbLf & "<extension id=""Budget""><column /></extension></overrides>"}
            Dim ex = Assert.Throws(Of ServiceException)(Function() Client.Invoke(Function(s) s.SaveOverrides(New OverridesDTO With {.Content = content})))
            Assert.Equal(CInt(ServiceErrors.InvalidInput), ex.Code)
        Next
        Dim schemaError = Assert.Throws(Of ServiceException)(Function() Client.Invoke(Function(s) s.SaveOverrides(
            New OverridesDTO With {.Content = "<overrides>" & vbLf & "<extension /></overrides>"})))
        Assert.Equal(Of Object)(2, schemaError.Tags("Line"))

        ' This override moves the Budget extension's Title column to column Note of extension
        ' Other. It is saved verbatim under the name overrides.xml.
        Dim valid = "<overrides format=""1""><extension id=""Budget""><column id=""Title""><override ext=""Other"" col=""Note"" /></column></extension></overrides>"
        Client.Invoke(Function(s) s.SaveOverrides(New OverridesDTO With {.Content = valid}))
        Assert.Equal(valid, Client.Invoke(Function(s) s.LoadOverrides()).Data.Content)
        Assert.Equal("overrides.xml", PluginFile.Load(PluginID, "overrides").FileName)
        ' With the plug-in enabled, an import writing "Moon base" into B7 stores it at Other.Note,
        ' which shows the saved overrides are applied.
        Plugin.Load("Impex").Enabled = True
        ImportTests.Import(Nothing, "B7", "Moon base")
        Assert.Equal(Of Object)("Moon base", ImportTests.Stored("Other", "Note"))

        ' Whitespace-only content is accepted and kept as is. Saving replaces the single overrides
        ' file instead of adding a second one.
        Client.Invoke(Function(s) s.SaveOverrides(New OverridesDTO With {.Content = "  "}))
        Assert.Equal("  ", Client.Invoke(Function(s) s.LoadOverrides()).Data.Content)
        Assert.Single(PluginFile.List(PluginID, "overrides"))
    End Sub

End Class
