Imports Aspose.Cells
Imports Impex.Services
Imports Jade.Data
Imports Jade.Data.Entities
Imports Jade.Rules
Imports Jade.Server.Services.Tasks
Imports Jade.Services.Tasks
Imports Jade.Rules.Services
Imports ProspectDirector.Core.Rules
Imports ProspectDirector.Core.Explorer
Imports ProspectDirector.Core.Files
Imports ProspectDirector.Services.Rules
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Plugins
Imports ProspectDirector.Core.Security
Imports ProspectDirector.Services

Namespace Services
Friend NotInheritable Class ImportTask
    Inherits WorkbookTask

    Private Sub New(pluginID As Guid, entityID As Integer)
        MyBase.New(pluginID, entityID)
    End Sub

    ''' <summary>
    ''' The task runs ImportWorkbookTask with req as its state, and the returned DTO carries only
    ''' the task ID.
    ''' </summary>
    Friend Shared Function RunImport(pluginID As Guid, req As ImportRequest) As TaskDTO
        Dim task As New ImportTask(pluginID, req.EntityID)
        task.RunTask(AddressOf task.ImportWorkbookTask, req)
        Return New TaskDTO(task.Id)
    End Function

    Private ReadOnly Response As New ScriptResponse

    ''' <summary>
    ''' Response is serialized only on a final status, so a failed run still returns whatever
    ''' ExecuteRules filled in before throwing.
    ''' </summary>
    Protected Overrides Sub OnTaskStatus(status As TaskStatusDTO)
        If status.Complete OrElse status.Failed Then
            status.Tags("response") = ToJSON(Response)
        End If
    End Sub

    Private Sub ImportWorkbookTask(state As Object)
        Dim req = DirectCast(state, ImportRequest)
        ' WorkbookException only sets Failed, while MappingException also records its message. Any
        ' other exception, such as NotSupportedException from ImportData, is not caught here.
        Try
            Using New CoreSession()
                Using New CoreTransaction()
                    ImportWorkbook(req)
                End Using
            End Using
        Catch ex As WorkbookException
            Failed = True
        Catch ex As MappingException
            AddError(ex.Message)
            Failed = True
        End Try
    End Sub

    Private Sub ImportWorkbook(req As ImportRequest)
        Me.Session = Extensions.ExtensionSession.GetCurrent()

        'Initialize progress counter.
        AddSteps(8)

        'Load the requested entity.
        LoadEntity(req.EntityID)

        NextStep(1)

        'Verify permissions.
        CheckPermissions()

        NextStep(1)

        'Load the workbook.
        LoadWorkbook(req)

        NextStep(1)

        'Load the workbook mapping.
        LoadMapping(req.FileType)

        NextStep(1)

        'Load the override values.
        LoadOverrides()

        NextStep(1)

        'Import the workbook.
        ImportWorksheets()

        NextStep(1)

        'Save the workbook.
        SaveWorkbook(req)

        NextStep(1)

        'Executing rules.
        ExecuteRules(req)

        NextStep(1)
    End Sub

    Private Sub ImportWorksheets()
        'Read the data from the workbook into the extensions.
        'This will update the extension tables with the values specified in the spreadsheet.
        Mapping.InitImport()

        'Initialize progress counter.
        AddSteps(Mapping.CountExtensions())

        'Iterate through the worksheets in the mapping (order preserved).
        DAL = Me.Session.GetDAL(Entity.Id, 0)
        ' Worksheets and their extensions are processed in mapping order, and the session is
        ' flushed only after all of them.
        For Each ws In Mapping.Worksheets
            AddInfo(My.Resources.IMPORT_WORKSHEET, ws.Name)
            SetAction(My.Resources.IMPORT_WORKSHEET, ws.Name)
            For Each ext In ws.Extensions
                ImportExtension(ext)
                NextStep(1)
            Next
        Next

        'Flush the batch.
        Me.Session.Flush()
    End Sub

    Private Sub ImportExtension(ext As Mapping.Extension)
        ' A mapping extension with no cells is skipped without loading anything, so its stored
        ' data is left untouched.
        If ext.Cells.Count = 0 Then Return

        'Load the extension.
        Extension = LoadExtension(ext)

        ' For a list extension, MaxRows wins over MaxCols; with neither set, the list is not
        ' imported.
        If Not Extension.IsList Then
            'Only read in cells that are applicable.
            ImportCells(ext)
        ElseIf ext.MaxRows IsNot Nothing Then
            ImportRows(ext)
        ElseIf ext.MaxCols IsNot Nothing Then
            ImportColumns(ext)
        End If
    End Sub

    Private Sub ImportRows(ext As Mapping.Extension)
        If Log.IsDebugEnabled Then
            Log.Debug("Importing cell data by row ...")
        End If

        'Iterate through the existing data along with the spreadsheet data.
        Dim rowIDs = New List(Of Integer)(ExtensionDAO.ListRowIDs(Extension, DAL.EntId))
        Dim max = ext.MaxRows.Value
        Dim rowIdx = 0
        ' Stored rows are paired with sheet rows by position: the Nth non-blank sheet row
        ' overwrites the Nth stored row. Once stored rows run out, rowID 0 makes the DAO start a
        ' new row. For example, 5 stored rows and 3 non-blank sheet rows update the first 3, and
        ' the last 2 are deleted below.
        For rowNum = 0 To max - 1
            Dim rowID = 0
            If rowIdx < rowIDs.Count Then
                rowID = rowIDs(rowIdx)
            End If

            'Load the existing row if available.
            Dim dao As New ExtensionDAO(Extension, DAL.EntId, rowID)

            'Clear the existing values so that new values don't replace old ones.
            'There's certain scenarios that would result in values no longer being present.
            'For example, when the mapping is changed to exclude a column.
            'If the values aren't cleared, they won't be overwritten.
            If rowID <> 0 Then
                ' Only stored rows need clearing; a new row (rowID 0) starts empty.
                For Each field In Extension.Columns
                    dao.SetObject(field.Id, Nothing)
                Next
            End If

            'Now add in the spreadsheet data.
            'Iterate through the cells from the spreadsheet.
            'The values should be scoped (filtered via expressions) to the row number.
            'In the process, determine if one of the cells has a value.
            'In this context, we don't care which cell is added, we just want some value from the row.
            Dim hasValue = False
            For Each mc In ext.Cells
                'Load the cell with the row ID filter applied.
                Dim wsCell = GetCell(mc, rowNum, 0)

                'Load the column so we know the data type that we are dealing with.
                Dim link = GetColumn(mc)

                'Adjust the letter coordinate.
                Dim adjustedMC = New Mapping.Cell(mc, wsCell.Name)

                'Each cell is a field value (column value), so read the data from the cell.
                ImportData(dao, adjustedMC, link, wsCell)

                'The cell has a value if the formulas have been calculated.
                'The result could be null, but not the blank cell type.
                If wsCell.Type <> CellValueType.IsNull Then hasValue = True
            Next

            ' rowIdx moves on only when a row held a value. With ScanAll, a blank sheet row is
            ' skipped and the next non-blank row reuses the same stored row. Without ScanAll, the
            ' first blank row ends the import for this extension, and every stored row past that
            ' point is deleted.
            If hasValue Then
                dao.Flush()
                rowIdx += 1
            ElseIf Not ext.ScanAll Then
                Exit For
            End If
        Next

        'Delete existing rows not touched.
        While rowIdx < rowIDs.Count
            ExtensionDAO.Delete(Extension, DAL.EntId, rowIDs(rowIdx))
            rowIdx += 1
        End While
    End Sub

    Private Sub ImportColumns(ext As Mapping.Extension)
        If Log.IsDebugEnabled Then
            Log.Debug("Importing cell data by column ...")
        End If

        'Iterate through the existing data along with the spreadsheet data.
        Dim rowIDs = New List(Of Integer)(ExtensionDAO.ListRowIDs(Extension, DAL.EntId))
        Dim max = ext.MaxCols.Value
        Dim rowIdx = 0
        ' This uses the same positional pairing as ImportRows, with the column number as the
        ' filter instead of the row number. Stored rows match non-blank sheet columns one to one.
        For colNum = 0 To max - 1
            Dim rowID = 0
            If rowIdx < rowIDs.Count Then
                rowID = rowIDs(rowIdx)
            End If

            'Load the existing row if available.
            Dim dao As New ExtensionDAO(Extension, DAL.EntId, rowID)

            'Clear the existing values so that new values don't replace old ones.
            'There's certain scenarios that would result in values no longer being present.
            'For example, when the mapping is changed to exclude a column.
            'If the values aren't cleared, they won't be overwritten.
            If rowID <> 0 Then
                For Each field In Extension.Columns
                    dao.SetObject(field.Id, Nothing)
                Next
            End If

            'Now add in the spreadsheet data.
            'Iterate through the cells from the spreadsheet.
            'The values should be scoped (filtered via expressions) to the column number.
            'In the process, determine if one of the cells has a value.
            'In this context, we don't care which cell is added, we just want some value from the row.
            Dim hasValue = False
            For Each mc In ext.Cells
                'Load the cell with the column number filter applied.
                Dim wsCell = GetCell(mc, 0, colNum)

                'Load the column so we know the data type that we are dealing with.
                Dim link = GetColumn(mc)

                'Adjust the letter coordinate.
                Dim adjustedMC = New Mapping.Cell(mc, wsCell.Name)

                'Each cell is a field value (column value), so read the data from the cell.
                ImportData(dao, adjustedMC, link, wsCell)

                'The cell has a value if the formulas have been calculated.
                'The result could be null, but not the blank cell type.
                If wsCell.Type <> CellValueType.IsNull Then hasValue = True
            Next

            ' As in ImportRows, a blank column is either skipped (ScanAll) or ends the scan, and
            ' unmatched stored rows are deleted below.
            If hasValue Then
                dao.Flush()
                rowIdx += 1
            ElseIf Not ext.ScanAll Then
                Exit For
            End If
        Next

        'Delete existing rows not touched.
        While rowIdx < rowIDs.Count
            ExtensionDAO.Delete(Extension, DAL.EntId, rowIDs(rowIdx))
            rowIdx += 1
        End While
    End Sub

    Private Sub ImportCells(ext As Mapping.Extension)
        If Log.IsDebugEnabled Then
            Log.Debug("Importing cell data by cell ...")
        End If

        For Each mc In ext.Cells
            'while we add the values, let's find the references that we need.
            Dim wsCell = GetCell(mc)
            Dim link = GetColumn(mc)
            Dim dao = GetDAO(mc.Column)

            'Each cell is a field value (column value), so read the data from the cell.
            ImportData(dao, mc, link, wsCell)
        Next
    End Sub

    ''' <summary>
    ''' Dispatch is on the ColumnClass name, so a new column type must be added here or the import
    ''' fails with NotSupportedException.
    ''' </summary>
    Private Sub ImportData(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        'We have to deal with each supported data type individually.
        Select Case col.ColumnClass
            Case "BooleanColumn"
                ImportBoolean(dao, mc, col, cell)
            Case "DateTimeColumn"
                ImportDateTime(dao, mc, col, cell)
            Case "DecimalColumn"
                ImportDecimal(dao, mc, col, cell)
            Case "Int32Column"
                ImportInt32(dao, mc, col, cell)
            Case "Int64Column"
                ImportInt64(dao, mc, col, cell)
            Case "StringColumn"
                ImportString(dao, mc, col, cell)
            Case "MultiSelectListColumn"
                ImportMSL(dao, mc, col, cell)
            Case "SingleSelectListColumn"
                ImportSSL(dao, mc, col, cell)
            Case "EntityColumn"
                ImportEntityRef(dao, mc, col, cell)
            Case "UserColumn"
                ImportUserRef(dao, mc, col, cell)
            Case Else
                Throw New NotSupportedException(
                    $"{col.ColumnType.Name} columns are not supported.")
        End Select
    End Sub

#Region " Extension Columns "

    ''' <summary>
    ''' Several names share one value, so every alias parses to the same underlying 0 or 1, and
    ''' converting that integer gives the Boolean.
    ''' </summary>
    Private Enum BooleanAlias
        'BIT values
        [False] = 0
        [True] = 1

        'Single letter aliases.
        [F] = [False]
        [T] = [True]

        'Verboes aliases.
        No = [False]
        Yes = [True]

        'Single letter aliases.
        N = [False]
        Y = [True]
    End Enum

    Private Sub ImportBoolean(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        'We have to handle the data a bit differently depending on how we access the cell.
        Dim val As Boolean? = Nothing
        If Not HasNullValue(mc, cell) Then
            'Type is true/false or an alias (True, F, T, 0, 1, etc).
            If cell.Type = CellValueType.IsBool Then
                'If native, use the value.
                val = cell.BoolValue
            Else
                'Otherwise, parse the string value (all are supported formats for boolean (bit)).
                Dim str = cell.StringValueWithoutFormat
                Dim [alias] As BooleanAlias
                ' Parsing ignores case, so "yes", "Y" and "TRUE" all match. Enum.TryParse also
                ' accepts numeric strings such as "0" or "1".
                If [Enum].TryParse(str, True, [alias]) Then
                    'Easy, it's in the enumeration.
                    val = Convert.ToBoolean(CInt([alias]))
                Else
                    'Just see if it is an integer.
                    Dim aliasInt As Integer = 0
                    If Not Integer.TryParse(str, aliasInt) Then
                        OnError(mc, col, cell, My.Resources.IMPORT_INVALID_BOOL, str)
                        Return
                    Else
                        ' Any nonzero integer counts as True, so "2" or "-1" import as True.
                        val = aliasInt <> 0
                    End If
                End If
            End If
        End If

        'For fixed depth columns, set the value based on the column definition.
        If Not SetValue(dao, mc, col, val) Then
            'Otherwise, check to make sure the value matches the depth of the column.
            CompareValues(mc, col, cell, val, GetBoolean(dao, col))
        End If
    End Sub

    Private Sub ImportDateTime(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        'We have to handle the data a bit differently depending on how we access the cell.
        Dim val As Date? = Nothing
        If Not HasNullValue(mc, cell) Then
            'Check the type.
            If cell.Type = CellValueType.IsDateTime Then
                'If native, use the value.
                val = cell.DateTimeValue
            Else
                'Otherwise, parse the string value (all are supported formats for datetime).
                Dim str = cell.StringValue
                Dim dt As Date
                If Not Date.TryParse(str, dt) Then
                    OnError(mc, col, cell, My.Resources.IMPORT_INVALID_DATE, str)
                    Return
                End If
                val = dt
            End If

            'Verify the date conforms to MSSQL constraints.
            If val < SqlTypes.SqlDateTime.MinValue.Value Then
                OnError(mc, col, cell, "Date must not be before {0:d}.", SqlTypes.SqlDateTime.MinValue.Value)
                Return
            End If
            If val > SqlTypes.SqlDateTime.MaxValue.Value Then
                OnError(mc, col, cell, "Date must not be after {0:d}.", SqlTypes.SqlDateTime.MaxValue.Value)
                Return
            End If
        End If

        'For fixed depth columns, set the value based on the column definition.
        If Not SetValue(dao, mc, col, val) Then
            'Otherwise, check to make sure the value matches the depth of the column.
            CompareValues(mc, col, cell, val, GetDate(dao, col))
        End If
    End Sub

    Private Sub ImportDecimal(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        'We have to handle the data a bit differently depending on how we access the cell.
        Dim val As Decimal? = Nothing
        If Not HasNullValue(mc, cell) Then
            'If the cell type is Text, then we need to remove the unformatted value.
            'See the remarks here: https://docs.aspose.com/cells/net/filtering-cells-from-a-worksheet/
            Dim str = cell.StringValueWithoutFormat
            Dim dec As Decimal
            ' Passing Nothing as the provider means the current culture's separators apply. Under
            ' a culture with comma thousands, these styles accept "1,234.5" as 1234.5, "1.5E3" as
            ' 1500 and a trailing sign such as "12-" as -12. A currency symbol or parentheses are
            ' rejected.
            If Not Decimal.TryParse(str,
                Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or
                Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowTrailingSign Or
                Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowThousands Or
                Globalization.NumberStyles.AllowExponent, Nothing, dec) Then
                OnError(mc, col, cell, My.Resources.IMPORT_INVALID_DECIMAL, str)
                Return
            Else
                val = dec
            End If
        End If

        'For fixed depth columns, set the value based on the column definition.
        If Not SetValue(dao, mc, col, val) Then
            'Otherwise, check to make sure the value matches the depth of the column.
            CompareValues(mc, col, cell, val, GetDecimal(dao, col))
        End If
    End Sub

    Private Sub ImportInt32(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        'We have to handle the data a bit differently depending on how we access the cell.
        Dim val As Integer? = Nothing
        If Not HasNullValue(mc, cell) Then
            'If the cell type is Text, then we need to remove the unformatted value.
            'See the remarks here: https://docs.aspose.com/cells/net/filtering-cells-from-a-worksheet/
            Dim str = cell.StringValueWithoutFormat
            Dim int As Integer
            ' The default Integer style allows surrounding spaces and a leading sign only. So
            ' "1,000", "1.0" and values beyond the Int32 range are reported as invalid, not
            ' rounded or truncated.
            If Not Integer.TryParse(str, int) Then
                OnError(mc, col, cell, My.Resources.IMPORT_INVALID_INT32, str)
                Return
            Else
                val = int
            End If
        End If

        'For fixed depth columns, set the value based on the column definition.
        If Not SetValue(dao, mc, col, val) Then
            'Otherwise, check to make sure the value matches the depth of the column.
            CompareValues(mc, col, cell, val, GetInt32(dao, col))
        End If
    End Sub

    Private Sub ImportInt64(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        'We have to handle the data a bit differently depending on how we access the cell.
        Dim val As Long? = Nothing
        If Not HasNullValue(mc, cell) Then
            'If the cell type is Text, then we need to remove the unformatted value.
            'See the remarks here: https://docs.aspose.com/cells/net/filtering-cells-from-a-worksheet/
            Dim str = cell.StringValueWithoutFormat
            Dim int As Long
            ' The same rules as ImportInt32 apply, with the Int64 range.
            If Not Long.TryParse(str, int) Then
                OnError(mc, col, cell, My.Resources.IMPORT_INVALID_INT64, str)
                Return
            Else
                val = int
            End If
        End If

        'For fixed depth columns, set the value based on the column definition.
        If Not SetValue(dao, mc, col, val) Then
            'Otherwise, check to make sure the value matches the depth of the column.
            CompareValues(mc, col, cell, val, GetInt64(dao, col))
        End If
    End Sub

    Private Sub ImportString(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        Dim val As String = Nothing
        If Not HasNullValue(mc, cell) Then
            'Get the value as a string.
            val = cell.StringValueWithoutFormat.Trim()
            If String.IsNullOrEmpty(val) Then
                val = Nothing
            End If
        End If

        ' This mirrors SetValue for strings. No depth writes the value, and a depth with ErrorMode
        ' Ignore does nothing. Any other depth only compares against the stored value, ignoring
        ' case.
        If Not mc.Column.Depth.HasValue Then
            'Set, but don't check errors (no depth set assumes consistent source).
            dao.SetObject(col.Id, val)
        ElseIf mc.Column.ErrorMode <> Mapping.ErrorMode.Ignore Then
            'Compare, assuming there is a value in the database.
            CompareValues(mc, col, cell, val, GetString(dao, col))
        End If
    End Sub

    Private Sub ImportMSL(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        'Only fixed depth columns are supported for multi-select lists.
        'And only individual values set, not the entire collection.
        If Not mc.Column.Depth.HasValue Then
            Dim mslCol = DirectCast(col, MultiSelectListColumn)
            ' A mapping item names one list entry, and the cell toggles just that entry. Without
            ' an item, the cell holds the whole selection as separated text.
            If Not String.IsNullOrWhiteSpace(mc.Item) Then
                ImportMSLItem(dao, mc, mslCol, cell)
            Else
                ImportMSLItems(dao, mc, mslCol, cell)
            End If
        End If
    End Sub

    Private Sub ImportMSLItem(dao As ExtensionDAO, mc As Mapping.Cell, col As MultiSelectListColumn, cell As Cell)
        'Load the list item by its value.
        Dim listItm = SelectionListItem.Load(col.SelectionList.Id, mc.Item)
        If listItm Is Nothing Then
            OnError(mc, col, cell, My.Resources.LIST_ITEM_NOT_FOUND, mc.Item)
            Return
        End If

        'Get the values already selected in the collection.
        Dim selectedItems = New HashSet(Of Integer)(GetSelectedIDs(dao, col))

        'Determine if the column has true/false values defined in terms of any, null, or the string value of the cell.
        If mc.Column.TrueValues.Contains(Mapping.Column.ANY_VALUE) Then
            If Not HasNullValue(mc, cell) Then selectedItems.Add(listItm.Id) Else selectedItems.Remove(listItm.Id)
        ElseIf mc.Column.FalseValues.Contains(Mapping.Column.ANY_VALUE) Then
            If HasNullValue(mc, cell) Then selectedItems.Add(listItm.Id) Else selectedItems.Remove(listItm.Id)
        Else
            If HasNullValue(mc, cell) Then
                If mc.Column.TrueValues.Contains(Mapping.Column.NULL_VALUE) Then
                    selectedItems.Add(listItm.Id)
                ElseIf mc.Column.FalseValues.Contains(Mapping.Column.NULL_VALUE) Then
                    selectedItems.Remove(listItm.Id)
                Else
                    OnError(mc, col, cell, "Unexpected null value.")
                    Return
                End If
            Else
                Dim val = cell.StringValueWithoutFormat.Trim()
                If mc.Column.TrueValues.Contains(val) Then
                    selectedItems.Add(listItm.Id)
                ElseIf mc.Column.FalseValues.Contains(val) Then
                    selectedItems.Remove(listItm.Id)
                Else
                    OnError(mc, col, cell, "Unexpected value: {0}", val)
                    Return
                End If
            End If
        End If

        dao.SetObject(col.Id, selectedItems)
    End Sub

    Private Sub ImportMSLItems(dao As ExtensionDAO, mc As Mapping.Cell, col As MultiSelectListColumn, cell As Cell)
        Dim selectedItems As New List(Of Integer)
        If Not HasNullValue(mc, cell) Then
            'Get the list items in this cell's value (comma separated).
            'Parse the list items.
            Dim itemMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            ' When two list items map to the same text, ignoring case, the first one wins.
            For Each listItm In col.SelectionList.Items
                Dim itemVal = GetListItemValue(mc, listItm)
                If Not itemMap.ContainsKey(itemVal) Then itemMap(itemVal) = listItm.Id
            Next

            'Get the cell value.
            'There may be items whose text is unique across entity references.
            Dim val = cell.StringValueWithoutFormat.Trim()
            ' Entries are trimmed and de-duplicated ignoring case, and empty entries are dropped.
            ' For example, "A, a,,B" with separator "," gives {"A", "B"}.
            Dim items = val.Split({mc.Separator}, StringSplitOptions.RemoveEmptyEntries)
            Dim values = New HashSet(Of String)(items.Select(Function(x) x.Trim()), StringComparer.OrdinalIgnoreCase)

            'Validate the selected value refrences one of the list items.
            For Each value In values
                Dim lkpId As Integer
                ' An unknown value is reported but the loop continues, so the recognised values
                ' are still stored. The stored selection is replaced, not merged.
                If Not itemMap.TryGetValue(value, lkpId) Then
                    OnError(mc, col, cell, "Unexpected value: {0}", value)
                Else
                    selectedItems.Add(lkpId)
                End If
            Next
        End If
        ' A null cell stores an empty list, which clears the selection.
        dao.SetObject(col.Id, selectedItems)
    End Sub

    Private Sub ImportSSL(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        'We have to handle the data a bit differently depending on how we access the cell.
        Dim val As String = Nothing
        Dim itmId As Integer? = Nothing
        If Not HasNullValue(mc, cell) Then
            'All cell formats are allowed, so read the string value.
            val = cell.StringValueWithoutFormat.Trim()

            'Find the value in the list.
            Dim lst = DirectCast(col, SingleSelectListColumn)
            For Each itm In lst.SelectionList.Items
                Dim itmVal = GetListItemValue(mc, itm)
                ' Matching is ordinal and case-sensitive and takes the first item with that text.
                ' The later comparison against the stored value ignores case.
                If String.Equals(val, itmVal) Then
                    itmId = itm.Id
                    Exit For
                End If
            Next

            'Verify value contained in the list.
            If itmId Is Nothing Then
                OnError(mc, col, cell, My.Resources.IMPORT_ITEM_NOT_FOUND, val)
                Return
            End If
        End If

        'For fixed depth columns, set the value based on the column definition.
        If Not SetValue(dao, mc, col, itmId) Then
            'Otherwise, check to make sure the value matches the depth of the column.
            Dim itm = GetListItem(dao, col)
            Dim itmVal = GetListItemValue(mc, itm)
            CompareValues(mc, col, cell, val, itmVal)
        End If
    End Sub

    Private Sub ImportEntityRef(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        'Only fixed values are supported, so we don't need to compare.
        'The name of the entity may not be unique, so we can detect an exception to
        'this - a certain configuration may exclude some entities.
        Dim val As String = Nothing
        Dim entID As Integer? = Nothing
        If Not HasNullValue(mc, cell) Then
            'All cell formats are allowed, so read the string value.
            val = cell.StringValueWithoutFormat.Trim()

            'Find the value in the list.
            Dim typeCode = mc.Column.EntityType
            ' Zero matches report an error and skip the cell. More than one match is reported
            ' through ExtensionError; if that returns, the first ID from Find is used.
            Dim entIDs = EntityBase.Find(typeCode, val)
            If entIDs.Count = 0 Then
                Dim typ = ElementWithCustomId(Of EntityType, Integer).Load(typeCode)
                If typ Is Nothing Then
                    ExtensionError(mc, col, My.Resources.IMPORT_ENT_TYPE_NOT_FOUND, typeCode)
                End If
                OnError(mc, col, cell, My.Resources.IMPORT_ENT_NAME_NOT_FOUND, typ.Name, val)
                Return
            ElseIf entIDs.Count > 1 Then
                Dim typ = ElementWithCustomId(Of EntityType, Integer).Load(typeCode)
                If typ Is Nothing Then
                    ExtensionError(mc, col, My.Resources.IMPORT_ENT_TYPE_NOT_FOUND, typeCode)
                End If
                ExtensionError(mc, col, My.Resources.IMPORT_ENT_NAME_NOT_UNIQUE, typ.Name, val)
            End If
            entID = entIDs.First()
        End If

        'Only fixed columns are supported for entity reference, so we have to set the value.
        If Not SetValue(dao, mc, col, entID) Then
            ' The stored entity is compared by name, ignoring case, and a missing stored entity
            ' compares as Nothing.
            CompareValues(mc, col, cell, val, GetEntity(dao, col)?.Name)
        End If
    End Sub

    Private Sub ImportUserRef(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        'Only fixed values are supported, so we don't need to compare.
        'The name of the user may not be unique, so we can detect an exception to
        'this - a certain configuration may exclude some entities.
        Dim val As String = Nothing
        Dim userID As Integer? = Nothing
        If Not HasNullValue(mc, cell) Then
            'All cell formats are allowed, so read the string value.
            val = cell.StringValueWithoutFormat.Trim()

            'Find the value in the list.
            Dim userIDs = User.Find(val)
            ' Unlike entity references, a non-unique user name also skips the cell, so no user is
            ' picked from several matches.
            If userIDs.Count = 0 Then
                OnError(mc, col, cell, My.Resources.IMPORT_USER_NOT_FOUND, val)
                Return
            ElseIf userIDs.Count > 1 Then
                ExtensionError(mc, col, My.Resources.IMPORT_USER_NOT_UNIQUE, val)
                Return
            End If
            userID = userIDs.First()
        End If

        'Only fixed columns are supported for entity reference, so we have to set the value.
        If Not SetValue(dao, mc, col, userID) Then
            CompareValues(mc, col, cell, val, GetUser(dao, col)?.DisplayName)
        End If
    End Sub

    ''' <summary>
    ''' The checks run in order: an IsNull type or Nothing value, then a blank or whitespace
    ''' unformatted string, then a match in the mapping's NullValues. NullValues is matched against
    ''' the trimmed string, so a mapped "N/A" also matches " N/A ". When NullValues is Nothing, the
    ''' ?. yields Nothing, which If treats as False.
    ''' </summary>
    Private Function HasNullValue(mc As Mapping.Cell, cell As Cell) As Boolean
        'Null by computed value.
        If cell.Type = CellValueType.IsNull OrElse cell.Value Is Nothing Then Return True

        'Null by unformatted string value.
        Dim str = cell.StringValueWithoutFormat
        If String.IsNullOrWhiteSpace(str) Then Return True

        'Null by mapped value.
        If mc.NullValues?.Contains(str.Trim()) Then Return True

        'Otherwise, the value is not null.
        Return False
    End Function

#End Region

#Region " Value File XML "

    ''' <summary>
    ''' Returns True when the caller is done with the cell. That is either a column with no depth,
    ''' where the value is written (Nothing clears the field), or a column with a depth and
    ''' ErrorMode Ignore, where nothing is written or compared. False means the caller must compare
    ''' against the stored value instead of writing.
    ''' </summary>
    Private Function SetValue(Of T As Structure)(
        dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, val As T?) As Boolean
        If mc.Column.Depth Is Nothing Then
            If val IsNot Nothing Then
                dao.SetObject(col.Id, val.Value)
            Else
                dao.SetObject(col.Id, Nothing)
            End If
            Return True
        End If
        Return mc.Column.ErrorMode = Mapping.ErrorMode.Ignore
    End Function

    ''' <summary>
    ''' Nullable values match only when both are Nothing or both hold values equal under
    ''' EqualityComparer(Of T).Default. When only one side is Nothing, one of the NULL mismatch
    ''' messages is reported.
    ''' </summary>
    Private Sub CompareValues(Of T As Structure)(mc As Mapping.Cell, col As ExtensionColumn, cell As Cell, val As T?, cval As T?)
        'Check to make sure current and new values match.
        'Note, in this case either value can be null, which we aren't checking for at this time.
        If cval Is Nothing Then
            If val IsNot Nothing Then
                OnError(mc, col, cell, My.Resources.IMPORT_MISMATCH_NULL1, val.Value)
            End If
        ElseIf val Is Nothing Then
            OnError(mc, col, cell, My.Resources.IMPORT_MISMATCH_NULL2, cval.Value)
        ElseIf Not EqualityComparer(Of T).Default.Equals(val.Value, cval.Value) Then
            OnError(mc, col, cell, My.Resources.IMPORT_MISMATCH, val.Value, cval.Value)
        End If
    End Sub

    ''' <summary>
    ''' Strings compare ignoring case, so "abc" and "ABC" are not a mismatch.
    ''' </summary>
    Private Sub CompareValues(mc As Mapping.Cell, col As ExtensionColumn, cell As Cell, val As String, cval As String)
        'Check to make sure current and new values match.
        'Note, in this case either value can be null, which we aren't checking for at this time.
        If cval Is Nothing Then
            If val IsNot Nothing Then
                OnError(mc, col, cell, My.Resources.IMPORT_MISMATCH_NULL1, val)
            End If
        ElseIf val Is Nothing Then
            OnError(mc, col, cell, My.Resources.IMPORT_MISMATCH_NULL2, cval)
        ElseIf Not String.Equals(val, cval, StringComparison.OrdinalIgnoreCase) Then
            OnError(mc, col, cell, My.Resources.IMPORT_MISMATCH, val, cval)
        End If
    End Sub

#End Region

#Region " Read / Write Workbook "

    Private Sub CheckPermissions()
        ' Write permission is required. Denial raises MappingException, which ImportWorkbookTask
        ' records as an error.
        If Not HasPermissions(CheckedPermissions.Write) Then
            Throw New MappingException(My.Resources.IMPORT_DENIED)
        End If
    End Sub

    Private Sub LoadWorkbook(req As ImportRequest)
        'Load the workbook as read/write.
        AddInfo(My.Resources.IMPORT_LOAD_WORKBOOK)
        SetAction(My.Resources.IMPORT_LOAD_WORKBOOK)
        Me.Reader = New WorkbookReader(req.FilePath)
    End Sub

    Private Sub SaveWorkbook(req As ImportRequest)
        'Once we know the worksheets we are dealing with, save changes to the file.
        Dim efile = EntityFile.Load(Entity.id, req.FileType, PluginID)
        If efile Is Nothing Then
            ' There is one stored workbook per entity, file type and plugin: the first import
            ' creates it, and later imports replace its content.
            efile = EntityFile.Create(req.FilePath, req.FileName, req.FileType, Entity.id, PluginID)
        Else
            efile.Replace(req.FilePath, req.FileName, req.FileType)
        End If

        If Not String.IsNullOrWhiteSpace(req.FolderID) Then
            'The filename (minus extension) is also used as the folder name.
            Dim folder = GetFolder(req.FolderID)
            If folder IsNot Nothing Then
                'Find the file reference link that we are replacing (if any).
                Dim metadata = efile.GetMetadataXML()
                If metadata Is Nothing Then
                    metadata = XDocument.Parse("<metadata/>")
                End If

                'Get the document type for spreadsheets.
                Dim dt As DocumentType = Nothing
                If Not String.IsNullOrWhiteSpace(req.DocumentTypeID) Then
                    dt = ElementWithCustomId(Of DocumentType, Integer).Load(req.DocumentTypeID)
                    If dt Is Nothing Then
                        AddWarn(My.Resources.DOC_TYPE_NOT_FOUND, req.DocumentTypeID)
                    End If
                End If
                ' An unknown DocumentTypeID only warns. The type then falls back to the entity
                ' type's default, then the system default.
                If dt Is Nothing Then
                    'Look for a documents tab.
                    'Fall back to the system default.
                    dt = If(Me.Entity.Type.DefaultDocType, DocumentType.LoadDefault())
                End If

                Dim file = GetFile(metadata)
                ' The earlier file is reused only while its status is Display. Otherwise a new
                ' file is added and its ID written back to the metadata, so the next import finds
                ' it.
                If file IsNot Nothing AndAlso file.Status = EntityStatus.Display Then
                    file.DocType = dt
                    FileRepository.ReplaceFile(req.FilePath, file)
                    ' This falls back to the path only when FileName is Nothing.
                    file.Rename(If(req.FileName, req.FilePath))
                Else
                    Dim repository = FileRepository.Load()
                    ' ChangeExtension with Nothing strips the extension, so "Budget.xlsx" becomes
                    ' the file name "Budget".
                    Dim name = IO.Path.ChangeExtension(req.FileName, Nothing)
                    file = repository.AddFile(name, Entity, folder, dt, req.FilePath)
                    metadata.Root.@file = file.Id.ToString()
                    efile.SetMetadataXML(metadata)
                End If
            End If
        End If
    End Sub

    Private Function GetFile(metadata As XDocument) As File
        If metadata Is Nothing Then Return Nothing

        Dim fileID = 0
        If Not Integer.TryParse(metadata.Root.@file, fileID) Then
            Return Nothing
        End If

        Return File.Load(fileID)
    End Function

    Private Function GetFolder(folderID As String) As ExplorerFolder
        'Load the folder either by ID or name.
        Dim folder As ExplorerFolder
        Dim id = 0
        ' A numeric folderID is treated as a record ID, and anything else as a folder name under
        ' the entity's type. A missing or non-file folder only warns, and the workbook stays saved
        ' without being filed.
        If Integer.TryParse(folderID, id) Then
            folder = PersistableBase(Of ExplorerFolder, Integer).Load(id)
        Else
            folder = ExplorerFolder.Load(Entity.Type.CustomId, folderID)
        End If

        If folder Is Nothing Then
            AddWarn(My.Resources.FOLDER_NOT_FOUND, folderID)
            Return Nothing
        ElseIf Not TypeOf folder.Form Is FileFolderForm Then
            AddWarn(My.Resources.FOLDER_NOT_FILE_FOLDER)
            Return Nothing
        Else
            Return folder
        End If
    End Function

#End Region

#Region " Rule Execution "

    Private Sub ExecuteRules(req As ImportRequest)
        'Load the optional rule script.
        'If specified, rules are executed.
        Dim rules = GetRuleSet(req)
        If rules Is Nothing Then Return

        'Initialize the rules context.
        Dim args As New EntityContextArgs(Me, False, False) With {
            .EntityID = req.EntityID
        }
        Dim ctx As New EntityContext(args)
        Dim ent = ctx.GetTargetEntity(0)
        ' The state is captured before the rules run, so GetChanges below reports what the rules
        ' altered.
        Dim state As New EntityState(ent)

        'Execute the rule scripts.
        'Note, scripts will be executed within a database transaction, so all changes are
        'rolled-back if any violations occur.
        If Log.IsDebugEnabled Then Log.DebugFormat("Executing '{0}' rules ...", rules.ScriptName)
        Try
            rules.Execute(ctx)
        Catch ex As Exception
            'Encapsulate all rule exceptions in the prompt object.
            'The framework will automatically transform to JSON and send to the client.
            Throw New MappingException(ex, ex.Message)
        End Try
        ' Response is filled before the error checks, so the prompt, redirect and context reach
        ' the client through OnTaskStatus even when the import then fails.
        Response.EventName = ctx.EventName
        Response.Context = New ContextValueCollection(ctx.Values)
        Response.Prompt = ctx.GetPrompt()
        Response.Redirect = ctx.GetRedirect()

        ' Both throws happen before ctx.Flush, so rule changes are not flushed. The
        ' MappingException leaves the CoreTransaction block opened in ImportWorkbookTask.
        If ctx.HasErrors Then
            Response.ScriptErrors = New ScriptErrors(ctx.Errors)
            For Each err In ctx.Errors
                AddError(err)
            Next
            Throw New MappingException("Failed to import workbook due to errors in rules.")
        ElseIf Response.Prompt?.Rollback Then
            Throw New MappingException("Unable to import workbook because a rules prompt forced a rollback.")
        End If

        'Flush the rules session to disk.
        ctx.Flush()

        If ctx.HasAlerts Then
            Response.ScriptAlerts = New ScriptAlerts(ctx.Alerts)
            For Each msg In ctx.Alerts
                AddInfo(msg)
            Next
        End If
        Dim changes = state.GetChanges()
        If changes.Count > 0 Then Response.EntityChanges = changes
        If Log.IsDebugEnabled Then Log.DebugFormat("'{0}' rules executed.", rules.ScriptName)
    End Sub

    ''' <summary>
    ''' A ScriptID of Nothing means the import runs without rules. Cache failures are wrapped in
    ''' MappingException, so ImportWorkbookTask records the message instead of letting the exception
    ''' escape.
    ''' </summary>
    Private Shared Function GetRuleSet(req As ImportRequest) As RuleSet
        If req.ScriptID Is Nothing Then Return Nothing

        Try
            Return RuleSetCache.Instance.GetRuleSet(req.ScriptID.Value)
        Catch ex As Exception
            'Encapsulate all rule exceptions in the rules prompt.
            'The framework will automatically transform to JSON and send to the client.
            Throw New MappingException(ex, ex.Message)
        End Try
    End Function

#End Region

End Class
End Namespace
