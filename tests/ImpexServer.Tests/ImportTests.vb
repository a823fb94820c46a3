Imports Impex.Services
Imports Jade.Data.Entities
Imports Jade.Services.Tasks
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Plugins
Imports ProspectDirector.Core.Security
Imports FiledFile = ProspectDirector.Core.Files.File

''' <summary>
''' ImportWorkbook through WorkbookServiceClient: the task's steps, every column class, null
''' handling, error modes, overrides, the stored and filed workbook, and rules.
''' </summary>
Public Class ImportTests

    Public Sub New()
        LoadPlatform()
    End Sub

    ''' <summary>Imports a Summary sheet of cell name / value pairs into entity 2 (Apollo).</summary>
    Friend Shared Function Import(setup As Action(Of ImportRequest), ParamArray cells() As Object) As TaskStatusDTO
        ' The defaults target entity 2 and a fresh Budget workbook. setup runs after them, so it
        ' can replace any field, such as EntityID or FilePath.
        Dim req As New ImportRequest With {.EntityID = 2, .FileType = "Budget", .FileName = "budget.xlsx",
            .FilePath = BudgetWorkbook(".xlsx", cells)}
        setup?.Invoke(req)
        Return Finish(New WorkbookServiceClient().ImportWorkbook(req).Data)
    End Function

    ''' <summary>
    ''' The column is found by CustomId within the extension; Single throws if none or several
    ''' match. The stored value for that entity is then read.
    ''' </summary>
    Friend Shared Function Stored(extensionID As String, column As String, Optional entity As Integer = 2) As Object
        Dim ext = Extension.Load(extensionID)
        Return New ExtensionDAL(entity).GetDAO(ext).GetObject(ext.Columns.Single(Function(c) c.CustomId = column).Id, False)
    End Function

    Friend Shared Sub UseMapping(worksheet As String)
        ' All translation files are deleted first, so the mapping added next is the only one. The
        ' given XML becomes the Summary worksheet of a Budget version 1 mapping.
        PluginFile.DeleteFiles(PluginID, "translation")
        AddMapping($"<mapping><workbook type=""Budget"" version=""1"" /><worksheet name=""Summary"">{worksheet}</worksheet></mapping>")
    End Sub

    Private Shared Sub UseOverrides(xml As String)
        ' The overrides are stored as a plug-in file with no type.
        Dim file As New PluginFile(PluginID, "overrides.xml", "overrides", Nothing)
        file.SetStringContent(xml)
        file.Persist()
    End Sub

    <Fact>
    Public Sub ImportWorkbook_ReadsEveryColumnClass()
        ' B6 is beyond the Int32 range, so Big expects a Long. B7's outer spaces are trimmed. B12
        ' is reached through the SizeCell name.
        Dim status = Import(Nothing, "B2", True, "B3", #3/1/2026#, "B4", 1234.5, "B5", 42, "B6", 9000000000.0,
                            "B7", " Moon base ", "B8", "Green", "B9", "a, c", "B10", "Gemini", "B11", "Ann Lee", "B12", "2")
        Assert.False(status.Failed, Messages(status))
        ' Assert.Equal on Object compares types too, so Total must be Decimal (1234.5D) and Count
        ' Integer. Texts such as "Green", "a, c" and "2" are stored as the numbers listed.
        Dim expected As New Dictionary(Of String, Object) From {
            {"Approved", True}, {"Start", #3/1/2026#}, {"Total", 1234.5D}, {"Count", 42}, {"Big", 9000000000L},
            {"Title", "Moon base"}, {"Colour", 2}, {"Tags", New List(Of Integer) From {3, 5}}, {"Owner", 3},
            {"Manager", 1}, {"Size", 7}}
        For Each pair In expected
            Assert.Equal(pair.Value, Stored("Budget", pair.Key))
        Next
        Assert.Contains("Info | Using budget.xml ...", Messages(status))
        Assert.Contains("Info | Importing worksheet Summary ...", Messages(status))
    End Sub

    <Fact>
    Public Sub ImportWorkbook_FailsOnTheEntityPermissionWorkbookOrMapping()
        ' Each key is the exact last message. Each value changes one request field, so each case
        ' fails at a different check.
        Dim cases As New Dictionary(Of String, Action(Of ImportRequest)) From {
            {Resources.ENTITY_NOT_FOUND, Sub(r) r.EntityID = 99},
            {Resources.IMPORT_DENIED, Sub(r) r.EntityID = 4},
            {String.Format(Resources.WORKBOOK_INVALID_EXTENSION, ".csv"), Sub(r) r.FilePath = "budget.csv"},
            {Resources.WORKBOOK_NOT_FOUND, Sub(r) r.FilePath = "missing.xlsx"},
            {Resources.SELECTOR_NO_MATCH, Sub(r) r.FilePath = MakeWorkbook(New Dictionary(Of String, Object) From {{"Summary!A1", "Quote"}})}}
        For Each pair In cases
            Dim status = Import(pair.Value)
            Assert.True(status.Failed)
            Assert.Equal(pair.Key, status.Messages.Last().Text)
        Next
        ' No failed import leaves a stored workbook for entity 2.
        Assert.Null(EntityFile.Load(2, "Budget", PluginID))
    End Sub

    <Fact>
    Public Sub ImportWorkbook_FailsOnAnUnknownExtensionOrColumn_NamingThem()
        UseMapping("<extension id=""Nope""><column id=""Title""><cell name=""B7"" /></column></extension>")
        Assert.Equal(String.Format(Resources.EXTENSION_NOT_FOUND, "Nope"), Import(Nothing).Messages.Last().Text)
        UseMapping("<extension id=""Budget""><column id=""Nope""><cell name=""B7"" /></column></extension>")
        Dim status = Import(Nothing)
        Assert.True(status.Failed)
        ' The failure's details name the column first, then the extension.
        Assert.Equal({"Column: Nope", "Extension: Budget"}, status.Messages.Last().Info)
    End Sub

    <Fact>
    Public Sub ImportWorkbook_ReadsListRows_PairingReplacingAndDeletingStoredRows()
        Dim lines = Extension.Load("Lines")
        ' Three list rows are written from A14 down, and only the first has an Amount.
        Import(Nothing, "A14", "Fuel", "B14", 100, "A15", "Food", "A16", "Air")
        Dim rows = ExtensionDAO.ListRowIDs(lines, 2)
        Assert.Equal(3, rows.Count)
        ' A15 is blank, so the list ends there and A16 is not read. The first stored row ID is
        ' reused and the other two are deleted.
        Import(Nothing, "A14", "Water", "A16", "Ignored after the blank row")
        Assert.Equal({rows(0)}, ExtensionDAO.ListRowIDs(lines, 2))
        Assert.Equal(Of Object)("Water", Stored("Lines", "Item"))
        ' The reused row is rewritten, not merged, so its old Amount of 100 is gone.
        Assert.Null(Stored("Lines", "Amount"))

        UseMapping("<extension id=""Lines"" max-rows=""2"" all=""true""><column id=""Item""><cell name=""A14"" /></column></extension>")
        ' max-rows 2 from A14 covers A14 and A15. Only Fuel is kept, and A16 and A17 lie outside.
        Import(Nothing, "A14", "Fuel", "A16", "Air", "A17", "Beyond max-rows")
        Assert.Equal({"Fuel"}, ExtensionDAO.ListRowIDs(lines, 2).Select(Function(id) CStr(New ExtensionDAO(lines, 2, id).GetObject(21, False))))
        UseMapping("<extension id=""Lines"" max-cols=""3"" all=""true""><column id=""Item""><cell name=""A20"" /></column></extension>")
        ' The blank B20 does not end the list, and Air in C20 is kept. D20 lies past the three
        ' columns A to C.
        Import(Nothing, "A20", "Fuel", "C20", "Air", "D20", "Beyond max-cols")
        Assert.Equal({"Fuel", "Air"}, ExtensionDAO.ListRowIDs(lines, 2).Select(Function(id) CStr(New ExtensionDAO(lines, 2, id).GetObject(21, False))))
    End Sub

    <Fact>
    Public Sub ImportWorkbook_ConvertsAliasesAndText_AndWarnsOfBadValues()
        ' Every bad value here only warns, so the import as a whole succeeds. B7 "N/A" stores
        ' nothing for Title.
        Dim status = Import(Nothing, "B2", "maybe", "B3", "1700-01-01", "B4", "abc", "B5", "1.5", "B6", "x",
                            "B7", "N/A", "B8", "green", "B9", "a, z", "B10", "Nobody", "B11", "Nobody", "B12", "3")
        Assert.False(status.Failed)
        Dim text = Messages(status)
        For Each expected In {String.Format(Resources.IMPORT_INVALID_BOOL, "maybe"), "Date must not be before",
                              String.Format(Resources.IMPORT_INVALID_DECIMAL, "abc"), String.Format(Resources.IMPORT_INVALID_INT32, "1.5"),
                              String.Format(Resources.IMPORT_INVALID_INT64, "x"), String.Format(Resources.IMPORT_ITEM_NOT_FOUND, "green"),
                              "Unexpected value: z", String.Format(Resources.IMPORT_ENT_NAME_NOT_FOUND, "Project", "Nobody"),
                              String.Format(Resources.IMPORT_USER_NOT_FOUND, "Nobody"), String.Format(Resources.IMPORT_ITEM_NOT_FOUND, "3")}
            Assert.Contains(expected, text)
        Next
        Assert.Contains("Warning | Not a true/false value: maybe | Field: Approved | Label: Approved? | Worksheet: Summary, Cell: B2 | Extension: Budget | Column: Approved", text)
        ' A cell reached through a named range also reports the range name and the selection list.
        Assert.Contains("Worksheet: Summary, Cell: B12, Range: SizeCell | Extension: Budget | Column: Size | Selection List: Sizes", text)
        Assert.Null(Stored("Budget", "Title"))
        ' Only the known item of "a, z" is kept; z is reported as unexpected.
        Assert.Equal(New List(Of Integer) From {3}, Stored("Budget", "Tags"))

        ' The aliases expect "Y" to be true, "no" and "0" to be false, and "-2" to be true. B3
        ' also tests that the text "2026-03-01" is read as a date.
        For Each pair In {({"Y", "no", "0", "-2"}, {True, False, False, True})}
            For i = 0 To pair.Item1.Length - 1
                Import(Nothing, "B2", pair.Item1(i), "B3", "2026-03-01")
                Assert.Equal(pair.Item2(i), CBool(Stored("Budget", "Approved")))
            Next
        Next
        Assert.Equal(#3/1/2026#, Stored("Budget", "Start"))
    End Sub

    <Fact>
    Public Sub ImportWorkbook_FailsOnAmbiguousReferencesAndUnknownEntityTypes()
        Assert.Contains(String.Format(Resources.IMPORT_ENT_NAME_NOT_UNIQUE, "Project", "Mercury"), Messages(Import(Nothing, "B10", "Mercury")))
        Assert.Contains(String.Format(Resources.IMPORT_USER_NOT_UNIQUE, "Bob Stone"), Messages(Import(Nothing, "B11", "Bob Stone")))
        ' An unknown ent-type fails the whole import instead of warning.
        UseMapping("<extension id=""Budget""><column id=""Owner"" ent-type=""Nope""><cell name=""B10"" /></column></extension>")
        Dim status = Import(Nothing, "B10", "Gemini")
        Assert.True(status.Failed)
        Assert.Equal(String.Format(Resources.IMPORT_ENT_TYPE_NOT_FOUND, "Nope"), status.Messages.Last().Text)
    End Sub

    <Fact>
    Public Sub ImportWorkbook_ErrorModesAndMultiSelectItems()
        UseMapping("<extension id=""Budget""><column id=""Count"" on-error=""ignore""><cell name=""B5"" /></column>" &
                   "<column id=""Tags"" true=""X"" false=""{null}""><cell name=""B9"" item=""b"" /></column>" &
                   "<column id=""Total"" on-error=""fail""><cell name=""B4"" /></column></extension>")
        User.Load(1).SysAdmin = False
        ' Count's bad value is dropped without a message under on-error ignore. B9 "x" equals
        ' Tags' true text, so item b is selected.
        Dim status = Import(Nothing, "B5", "many", "B9", "x", "B4", 5)
        Assert.False(status.Failed, Messages(status))
        Assert.Empty(status.Messages.Where(Function(m) m.Level <> "Info"))
        Assert.Equal(New List(Of Integer) From {4}, Stored("Budget", "Tags"))
        ' B9 is absent here, and Tags is then stored as an empty list.
        Import(Nothing, "B4", 5)
        Assert.Empty(DirectCast(Stored("Budget", "Tags"), List(Of Integer)))
        status = Import(Nothing, "B4", "abc")
        Assert.True(status.Failed)
        ' vbLf splits on the line ends, and Trim removes a CR that Environment.NewLine leaves.
        ' Under on-error fail, the last line is the error naming the field and the cell.
        Assert.Equal("Error | Not a number: abc | Field: Total | Worksheet: Summary, Cell: B4", Messages(status).Split(vbLf).Last().Trim())
    End Sub

    <Fact>
    Public Sub ImportWorkbook_AppliesOverrides_MovingAColumnOrComparingWithAnAncestor()
        ' Entity 1 gets Total 10 first, so the depth-1 override has an ancestor value to compare
        ' with.
        Import(Sub(r) r.EntityID = 1, "B4", 10)
        UseOverrides("<overrides><extension id=""Budget""><column id=""Title""><override ext=""Other"" col=""Note"" /></column>" &
                     "<column id=""Total""><override depth=""1"" /></column></extension></overrides>")
        Dim status = Import(Nothing, "B7", "Moon base", "B4", 10)
        Assert.False(status.Failed, Messages(status))
        Assert.Equal(Of Object)("Moon base", Stored("Other", "Note"))
        ' The override moved Title to Other's Note. Total is compared with the ancestor, and
        ' neither is stored on Budget.
        Assert.Null(Stored("Budget", "Title"))
        Assert.Null(Stored("Budget", "Total"))
        ' 11 against the ancestor's 10 gives a mismatch; the arguments are Decimals.
        Assert.Contains(String.Format(Resources.IMPORT_MISMATCH, 11D, 10D), Messages(Import(Nothing, "B4", 11)))
        ' Entity 3 has no ancestor at depth 1, so the import fails.
        status = Import(Sub(r) r.EntityID = 3, "B4", 10)
        Assert.True(status.Failed)
        Assert.Contains(String.Format(Resources.ANCESTOR_NOT_FOUND, 1), Messages(status))
    End Sub

    <Fact>
    Public Sub ImportWorkbook_StoresTheWorkbook_AndFilesItInAFolder()
        Import(Nothing)
        Dim stored = EntityFile.Load(2, "Budget", PluginID)
        Dim firstCopy = stored.RepositoryPath
        Assert.True(File.Exists(firstCopy))
        Dim status = Import(Sub(r) r.FolderID = "Documents")
        ' The same loaded object shows a new repository path after the second import. The
        ' metadata's file attribute points to the filed copy, named without its extension.
        Assert.NotEqual(firstCopy, stored.RepositoryPath)
        Dim filed = FiledFile.Load(CInt(stored.GetMetadataXML().Root.@file))
        Assert.Equal({"budget", "Sheet"}, {filed.Name, filed.DocType.CustomId})

        status = Import(Sub(r)
                            r.FolderID = "1"
                            r.DocumentTypeID = "Nope"
                        End Sub)
        Assert.Contains(String.Format(Resources.DOC_TYPE_NOT_FOUND, "Nope"), Messages(status))
        ' An unknown document type leaves the same filed object in place, which is now named
        ' "budget.xlsx".
        Assert.Same(filed, FiledFile.Load(CInt(stored.GetMetadataXML().Root.@file)))
        Assert.Equal("budget.xlsx", filed.Name)
        ' Once the filed copy is marked deleted, the next import files a new one with the
        ' requested type.
        filed.Status = EntityStatus.Deleted
        Import(Sub(r)
                   r.FolderID = "Documents"
                   r.DocumentTypeID = "Doc"
               End Sub)
        Dim refiled = FiledFile.Load(CInt(stored.GetMetadataXML().Root.@file))
        Assert.NotSame(filed, refiled)
        Assert.Equal("Doc", refiled.DocType.CustomId)
        Assert.Contains(String.Format(Resources.FOLDER_NOT_FOUND, "99"), Messages(Import(Sub(r) r.FolderID = "99")))
        Assert.Contains(Resources.FOLDER_NOT_FILE_FOLDER, Messages(Import(Sub(r) r.FolderID = "Links")))
    End Sub

    <Fact>
    Public Sub ImportWorkbook_RunsRules_AndAnswersTheirResponse()
        ' Rule set 1 passes. Its response tag is JSON holding the event, the context's source and
        ' the entity changes.
        Dim status = Import(Sub(r) r.ScriptID = 1)
        Assert.False(status.Failed, Messages(status))
        Assert.Contains("Info | Checked.", Messages(status))
        Dim response = Text.Json.JsonDocument.Parse(status.Tags("response")).RootElement
        Assert.Equal("Import", response.GetProperty("EventName").GetString())
        Assert.Equal("workbook", response.GetProperty("Context").GetProperty("source").GetString())
        Assert.Equal("Apollo II", response.GetProperty("EntityChanges").GetProperty("Name").GetString())

        status = Import(Sub(r) r.ScriptID = 2)
        Assert.True(status.Failed)
        Assert.Contains("Error | Totals must balance.", Messages(status))
        Assert.Contains("Totals must balance.", status.Tags("response"))
        ' Rule set 3 fails, and its response asks for a rollback. A missing rule set is reported
        ' by its number.
        status = Import(Sub(r) r.ScriptID = 3)
        Assert.True(status.Failed)
        Assert.Contains("""Rollback"":true", status.Tags("response"))
        Assert.Contains("Rule set 99 not found.", Messages(Import(Sub(r) r.ScriptID = 99)))
    End Sub

End Class
