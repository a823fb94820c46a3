Imports System.Xml.Schema

''' <summary>
''' The mapping model's rules: Mapping, MappingOverrides, and SchemaValidator against both schemas.
''' </summary>
Public Class MappingTests

    ''' <summary>
    ''' The body is wrapped in a mapping root with a default Budget version 1 workbook. The format
    ''' text is inserted raw, so "" leaves the attribute out.
    ''' </summary>
    Private Shared Function Load(body As String, Optional workbook As String = "<workbook type=""Budget"" version=""1"" />", Optional format As String = "format=""1""") As Mapping
        Return New Mapping(XDocument.Parse($"<mapping {format}>{workbook}{body}</mapping>"), "m.xml")
    End Function

    ''' <summary>
    ''' Init runs before returning, since the lookups and Count in these tests are read after Init.
    ''' </summary>
    Private Shared Function LoadOverrides(body As String, Optional format As String = "format=""1""") As MappingOverrides
        Dim ovr As New MappingOverrides(XDocument.Parse($"<overrides {format}>{body}</overrides>"))
        ovr.Init()
        Return ovr
    End Function

    <Fact>
    Public Sub Format_OtherThanOneIsRefused_MissingIsAccepted()
        ' Only format 1 is accepted, and non-numeric text is refused too. A missing format
        ' attribute is treated as acceptable for both document kinds.
        Assert.Throws(Of MappingException)(Function() Load("", format:="format=""2"""))
        Assert.Throws(Of MappingException)(Function() Load("", format:="format=""one"""))
        Assert.Equal("Budget", Load("", format:="").Type)
        Assert.Throws(Of MappingException)(Function() LoadOverrides("", format:="format=""2"""))
        ' An overrides document with no body yields an empty collection, not an error.
        Assert.Empty(LoadOverrides("", format:=""))
    End Sub

    <Fact>
    Public Sub Priority_DefaultsToMaxValue_AndIsParsed()
        ' Int32.MaxValue as the default makes a mapping without priority rank after any mapping
        ' that has one.
        Assert.Equal(Int32.MaxValue, Load("").Priority)
        Assert.Equal(5, Load("", "<workbook type=""Budget"" version=""2"" priority=""5"" />").Priority)
    End Sub

    <Fact>
    Public Sub MaxRows_WinsOverMaxCols()
        ' When both limits are given, InitImport keeps MaxRows (3) and clears MaxCols.
        Dim map = Load("<worksheet name=""S""><extension id=""Lines"" max-rows=""3"" max-cols=""4"">" &
                       "<column id=""Item""><cell name=""A1"" /></column></extension></worksheet>")
        map.InitImport()
        Dim ext = map.Worksheets.Single().Extensions.Single()
        Assert.Equal(3, ext.MaxRows.Value)
        Assert.Null(ext.MaxCols)
    End Sub

    <Fact>
    Public Sub Column_TrueAndFalseSets_AndTheirDefaults()
        ' Column A has no true or false lists. It defaults to TrueValue "Yes", a TrueValues set
        ' containing ANY_VALUE, and FalseValue NULL_VALUE.
        Dim map = Load("<worksheet name=""S""><extension id=""E"">" &
                       "<column id=""A""><cell name=""A1"" /></column>" &
                       "<column id=""B"" true=""Y, Ja"" false="" , ""><cell name=""A2"" /></column>" &
                       "</extension></worksheet>")
        map.InitImport()
        Dim cols = map.Worksheets.Single().Extensions.Single().Cells.Select(Function(c) c.Column).ToList()
        Assert.Equal("Yes", cols(0).TrueValue)
        Assert.Contains(Mapping.Column.ANY_VALUE, cols(0).TrueValues)
        Assert.Equal(Mapping.Column.NULL_VALUE, cols(0).FalseValue)
        ' "Y, Ja" is split on commas and trimmed. The first entry, "Y", becomes TrueValue, and the
        ' set is stored in lower case, so it holds "ja". " , " leaves only blanks, so FalseValue
        ' falls back to NULL_VALUE.
        Assert.Equal("Y", cols(1).TrueValue)
        Assert.Contains("ja", cols(1).TrueValues)
        Assert.Equal(Mapping.Column.NULL_VALUE, cols(1).FalseValue)
    End Sub

    <Fact>
    Public Sub Cell_ImportAndExportFlags_AndNullList()
        ' A1 is excluded from import and A2 from export. export="False" shows the flag is read
        ' regardless of case.
        Dim body = "<worksheet name=""S""><extension id=""E""><column id=""A"">" &
                   "<cell name=""A1"" import=""false"" /><cell name=""A2"" export=""False"" null=""N/A, -"" />" &
                   "</column></extension></worksheet>"
        ' InitImport keeps A2 and makes its first null entry, "N/A", NullValue, while NullValues
        ' holds the lower-cased "n/a". A fresh Mapping is loaded for the export check because this
        ' one has already dropped A1.
        Dim import = Load(body)
        import.InitImport()
        Dim cell = import.Worksheets.Single().Extensions.Single().Cells.Single()
        Assert.Equal("A2", cell.Name)
        Assert.Equal("N/A", cell.NullValue)
        Assert.Contains("n/a", cell.NullValues)
        Dim export = Load(body)
        export.InitExport()
        Assert.Equal("A1", export.Worksheets.Single().Extensions.Single().Cells.Single().Name)
        ' A1 has no null attribute, so its NullValues stays Nothing rather than an empty set.
        Assert.Null(export.Worksheets.Single().Extensions.Single().Cells.Single().NullValues)
    End Sub

    <Fact>
    Public Sub Overrides_MoveAColumnIntoAnotherExtension()
        Dim map = Load("<worksheet name=""S""><extension id=""Budget"">" &
                       "<column id=""Title""><cell name=""B7"" /></column><column id=""Total""><cell name=""B4"" /></column>" &
                       "</extension></worksheet>")
        ' "budget" and "TITLE" still hit Budget and Title, so override keys ignore case.
        ' InitOverrides runs before InitImport.
        map.InitOverrides(XDocument.Parse("<overrides><extension id=""budget""><column id=""TITLE"">" &
                                          "<override ext=""Other"" col=""Note"" /></column></extension></overrides>"))
        map.InitImport()
        Dim exts = map.Worksheets.Single().Extensions
        ' The Title column's cell B7 moves into a new extension Other as column Note, which is
        ' appended after Budget; Budget keeps only Total.
        Assert.Equal({"Budget", "Other"}, exts.Select(Function(e) e.ID))
        Assert.Equal("Total", exts(0).Cells.Single().Column.ID)
        Assert.Equal("Note", exts(1).Cells.Single().Column.ID)
        Assert.Equal("B7", exts(1).Cells.Single().Name)
    End Sub

    <Fact>
    Public Sub EmptyExtensionsAndWorksheets_AreDropped()
        ' E's only cell is import=false, so E empties and is dropped. T's only extension empties
        ' in the same way, which drops worksheet T, and CountExtensions then gives 1.
        Dim map = Load("<worksheet name=""S""><extension id=""E""><column id=""A""><cell name=""A1"" import=""false"" /></column></extension>" &
                       "<extension id=""F""><column id=""B""><cell name=""B1"" /></column></extension></worksheet>" &
                       "<worksheet name=""T""><extension id=""G""><column id=""C""><cell name=""C1"" import=""false"" /></column></extension></worksheet>")
        map.InitImport()
        Assert.Equal("S", map.Worksheets.Single().Name)
        Assert.Equal("F", map.Worksheets.Single().Extensions.Single().ID)
        Assert.Equal(1, map.CountExtensions())
    End Sub

    <Fact>
    Public Sub Overrides_KeysIgnoreCase_AndOnlyRealOverridesAreKept()
        ' Only real changes are kept. An override pointing back to its own extension and column
        ' (ACC/same, ignoring case) is discarded, as is depth 0. Name (depth 2), Mode (on-error)
        ' and Moved (col only) remain, giving Count 3.
        Dim ovr = LoadOverrides("<extension id=""Acc""><column id=""Name""><override depth=""2"" /></column>" &
                            "<column id=""Same""><override ext=""ACC"" col=""same"" /></column>" &
                            "<column id=""Zero""><override depth=""0"" /></column>" &
                            "<column id=""Mode""><override on-error=""ignore"" /></column>" &
                            "<column id=""Moved""><override col=""Other"" /></column></extension>")
        Assert.Equal(2, ovr.GetOverride("ACC", "NAME").Depth.Value)
        Assert.Null(ovr.GetOverride("Acc", "Same"))
        Assert.Null(ovr.GetOverride("Acc", "Zero"))
        Assert.Equal(Mapping.ErrorMode.Ignore, ovr.GetOverride("acc", "mode").ErrorMode.Value)
        Assert.Equal("Other", ovr.GetOverride("Acc", "Moved").ColID)
        Assert.Equal(3, ovr.Count)
    End Sub

    ''' <summary>
    ''' The handler records every exception instead of throwing, so a test can check how many
    ''' problems were found and on which lines.
    ''' </summary>
    Private Shared Function Problems(validate As Action(Of ValidationEventHandler)) As List(Of XmlSchemaException)
        Dim found As New List(Of XmlSchemaException)
        validate(Sub(sender, e) found.Add(e.Exception))
        Return found
    End Function

    <Fact>
    Public Sub Validate_PassesValidDocuments_AndReportsTheLineOfABrokenOne()
        ' LoadOptions.SetLineInfo is what gives the reported schema exceptions their LineNumber.
        Dim valid = XDocument.Parse(File.ReadAllText(Path.Combine(DataDir, "mappings", "budget.xml")), LoadOptions.SetLineInfo)
        Assert.Empty(Problems(Sub(h) Call New Mapping(valid, "budget.xml").Validate(h)))
        Dim broken = XDocument.Parse("<mapping format=""1"">" & vbLf & "<workbook type=""B"" version=""1"" />" & vbLf &
                                     "<worksheet name=""S""><extension id=""E"" max-rows=""many"" /></worksheet></mapping>", LoadOptions.SetLineInfo)
        Assert.Equal(3, Problems(Sub(h) Call New Mapping(broken, "broken.xml").Validate(h)).Single().LineNumber)

        Dim ovr = XDocument.Parse("<overrides format=""1""><extension id=""E""><column id=""C"">" &
                                  "<override ext=""F"" depth=""1"" on-error=""warn"" /></column></extension></overrides>", LoadOptions.SetLineInfo)
        Assert.Empty(Problems(Sub(h) Call New MappingOverrides(ovr).Validate(h)))
        Dim badOvr = XDocument.Parse("<overrides>" & vbLf & vbLf & "<extension id=""E""><column id=""C"" /></extension></overrides>", LoadOptions.SetLineInfo)
        Assert.Equal(3, Problems(Sub(h) Call New MappingOverrides(badOvr).Validate(h)).Single().LineNumber)
    End Sub

End Class
