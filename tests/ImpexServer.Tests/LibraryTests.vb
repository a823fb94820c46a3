''' <summary>
''' The plug-in's public library calls: SchemaValidator on files and WorkbookReader.
''' </summary>
Public Class LibraryTests

    ''' <summary>What a call writes to the log (standard error).</summary>
    Private Shared Function Logged(work As Action) As String
        ' Console.Error is process-wide. The Finally puts the original writer back even when work
        ' throws, so output from later tests is not captured into this StringWriter.
        Dim original = Console.Error
        Dim log As New StringWriter()
        Console.SetError(log)
        Try
            work()
        Finally
            Console.SetError(original)
        End Try
        Return log.ToString()
    End Function

    <Fact>
    Public Sub SchemaValidator_LogsEachProblemWithItsLine_WithoutThrowing()
        Assert.Empty(Logged(Sub() SchemaValidator.ValidateMapping(Path.Combine(DataDir, "mappings", "budget.xml"))))
        Dim broken = Path.Combine(WorkDir, "broken.xml")
        File.WriteAllText(broken, "<mapping>" & vbLf & "<workbook type=""B"" version=""1"" priority=""high"" />" & vbLf & "<sheet /></mapping>")
        Dim log = Logged(Sub() SchemaValidator.ValidateMapping(broken))
        Assert.Contains("Line 2, ", log)
        Assert.Contains("Line 3, ", log)
        File.WriteAllText(broken, "<overrides format=""1"">" & vbLf & "<extension id=""E""><column id=""C""><override depth=""deep"" /></column></extension></overrides>")
        Assert.Contains("Line 2, ", Logged(Sub() SchemaValidator.ValidateOverrides(broken)))
    End Sub

    <Fact>
    Public Sub WorkbookReader_ChecksTheExtensionBeforeOpening_AndReportsLoadFailures()
        ' The extension check ignores case: every accepted extension, in any casing, passes the
        ' check and then fails only because no such file exists under WorkDir.
        For Each name In {"a.xls", "a.XLSX", "a.xlsm", "a.Xlsb"}
            Assert.Equal(Resources.WORKBOOK_NOT_FOUND, Assert.Throws(Of MappingException)(Function() New WorkbookReader(Path.Combine(WorkDir, name))).Message)
        Next
        ' Path.GetExtension gives ".csv", ".bak" and an empty string here, and that text is
        ' formatted into the message. No file is created, so the refusal must come before any
        ' attempt to open.
        For Each name In {"a.csv", "a.xlsx.bak", "xlsx"}
            Dim ex = Assert.Throws(Of MappingException)(Function() New WorkbookReader(name))
            Assert.Equal(String.Format(Resources.WORKBOOK_INVALID_EXTENSION, Path.GetExtension(name)), ex.Message)
        Next
        ' A valid extension on plain-text content gets past the extension check and fails at load
        ' time instead.
        Dim notAWorkbook = Path.Combine(WorkDir, "text.xlsx")
        File.WriteAllText(notAWorkbook, "plain text")
        Assert.Equal(Resources.WORKBOOK_LOAD_FAILED, Assert.Throws(Of MappingException)(Function() New WorkbookReader(notAWorkbook)).Message)
        Dim xls = New WorkbookReader(MakeWorkbook(New Dictionary(Of String, Object) From {{"Data!B2", "old format"}}, ext:=".xls"))
        Assert.Equal("old format", xls.GetCell("Data", "B2").StringValue)
    End Sub

    <Fact>
    Public Sub GetCellAndGetRange_FindCellsAndNames_OrAnswerNothingWhenSafe()
        Dim reader As New WorkbookReader(MakeWorkbook(
            New Dictionary(Of String, Object) From {{"Data!B2", "total"}, {"Data!C5", "local"}, {"Other!A1", "x"}},
            New Dictionary(Of String, String) From {{"Total", "Data!$B$2:$D$4"}, {"Data!Local", "Data!$C$5"}}))
        ' "b2" finds B2, so cell addresses are matched regardless of case.
        Assert.Equal("total", reader.GetCell("Data", "b2").StringValue)
        ' "Total" is a workbook-level name, so it resolves from any sheet. GetRange returns the
        ' first cell of Data!$B$2:$D$4, which is why Name is "B2".
        Assert.Equal("B2", reader.GetRange("Other", "Total").Name)
        Assert.Equal("local", reader.GetRange("Data", "Local").StringValue)
        ' "Local" is scoped to sheet Data. With no sheet, or with sheet Other, it is not found,
        ' and safe=True turns that into Nothing.
        Assert.Null(reader.GetRange(Nothing, "Local", True))
        Assert.Null(reader.GetRange("Other", "Local", True))

        ' Each entry pairs an expected message with a call taking the safe flag. True must yield
        ' Nothing and False a MappingException. "Total" is not a cell address, so GetCell fails
        ' even though a name "Total" exists.
        Dim misses As New Dictionary(Of String, Func(Of Boolean, Aspose.Cells.Cell)) From {
            {String.Format(Resources.WORKSHEET_NOT_FOUND, "Nope"), Function(safe) reader.GetCell("Nope", "A1", safe)},
            {"Failed to get cell: Total", Function(safe) reader.GetCell("Data", "Total", safe)},
            {String.Format(Resources.WORKSHEET_RANGE_NOT_FOUND, "Nope"), Function(safe) reader.GetRange("Data", "Nope", safe)}}
        For Each pair In misses
            Assert.Null(pair.Value(True))
            Assert.Equal(pair.Key, Assert.Throws(Of MappingException)(Function() pair.Value(False)).Message)
        Next
    End Sub

End Class
