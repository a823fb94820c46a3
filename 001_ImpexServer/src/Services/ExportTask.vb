' Fills an Excel template (Aspose.Cells) with one entity's data as a tracked background task and
' saves the result under the server work directory. RunExport builds the task and hands
' ExportWorkbookTask to RunTask, which opens a core session and transaction and runs a fixed,
' ordered list of steps. Each step sets shared state (Entity, Reader, Mapping, Extension, DAL)
' that later steps read. Worksheets receive data tag values and extension values, and each column
' class is sent to a typed writer with a shared null fallback. The saved file path is published
' through the task status once the task completes without failing.
Imports System.Collections.Generic
Imports System.Text
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Extensions
Imports Impex.Services
Imports System.ComponentModel
Imports Jade.Services
Imports Aspose.Cells
Imports Jade.Services.Tasks

Namespace Services

    Friend NotInheritable Class ExportTask
        Inherits WorkbookTask

        ''' <summary>
        ''' Private, so RunExport is the only way to create and start an export.
        ''' </summary>
        Private Sub New(ByVal pluginID As Guid, entityID As Integer)
            MyBase.New(pluginID, entityID)
        End Sub

        ''' <summary>
        ''' Set only by SaveWorkbook, the last step, so it stays Nothing whenever an earlier step
        ''' throws.
        ''' </summary>
        Private ExportPath As String

        ''' <summary>
        ''' Tags are added only on successful completion with a saved file. For example, Reader.Type
        ''' "Budget", entity "Acme" and Reader.Name "tpl.xlsx" give the name "Budget - Acme.xlsx".
        ''' </summary>
        Protected Overrides Sub OnTaskStatus(status As TaskStatusDTO)
            If status.Complete AndAlso Not Failed AndAlso Not String.IsNullOrWhiteSpace(Me.ExportPath) Then
                status.Tags("name") = String.Format("{0} - {1}{2}", Me.Reader.Type, Me.Entity.Name, IO.Path.GetExtension(Me.Reader.Name))
                status.Tags("path") = Me.ExportPath
            End If
        End Sub

        ''' <summary>
        ''' The request travels to ExportWorkbookTask as the untyped state argument; the caller gets
        ''' back only the task id to follow progress and read the status tags.
        ''' </summary>
        Friend Shared Function RunExport(ByVal pluginID As Guid, req As ExportRequest) As TaskDTO
            Dim task As New ExportTask(pluginID, req.EntityID)
            task.RunTask(AddressOf task.ExportWorkbookTask, req)
            Return New TaskDTO(task.Id)
        End Function

        ''' <summary>
        ''' A WorkbookException sets Failed without adding a message, while a MappingException's
        ''' message is recorded as an error first. Any other exception is not caught here. Both
        ''' Using blocks are disposed before either Catch runs.
        ''' </summary>
        Private Sub ExportWorkbookTask(state As Object)
            Dim req As ExportRequest = state
            Try
                Using New Jade.Data.CoreSession()
                    Using New Jade.Data.CoreTransaction()
                        Me.ExportWorkbook(req)
                    End Using
                End Using
            Catch ex As WorkbookException
                Failed = True
            Catch ex As MappingException
                AddError(ex.Message)
                Failed = True
            End Try
        End Sub

        Private Sub ExportWorkbook(req As ExportRequest)
            ' Read when this method runs, which is inside the CoreSession scope opened by
            ' ExportWorkbookTask.
            Me.Session = Extensions.ExtensionSession.GetCurrent()
            ' The order matters. LoadEntity must precede CheckPermissions and the DAL lookup,
            ' LoadTemplate sets the Reader that cells are written to, and LoadMapping sets the
            ' Mapping that ExportWorksheets walks. An exception stops the loop, so SaveWorkbook
            ' never runs and ExportPath stays unset.
            Dim steps As New List(Of Action) From {
                Sub()
                    Me.LoadEntity(req.EntityID)
                    Me.CheckPermissions()
                End Sub,
                Sub() Me.LoadTemplate(req),
                Sub() Me.LoadMapping(req.FileType),
                AddressOf Me.LoadOverrides,
                AddressOf Me.ExportWorksheets,
                AddressOf Me.SaveWorkbook
            }
            ' Progress total starts at six here, one per step, and ExportWorksheets adds more.
            Me.AddSteps(steps.Count)
            For Each [step] As Action In steps
                [step].Invoke()
                Me.NextStep(1)
            Next
        End Sub

        Private Sub ExportWorksheets()
            ' InitExport runs before CountExtensions. One progress step is added per extension,
            ' and each one is advanced in the loop below, including extensions that
            ' ExportExtension skips.
            Me.Mapping.InitExport()
            AddSteps(Mapping.CountExtensions())
            Me.DAL = Me.Session.GetDAL(Me.Entity.Id, 0)
            For Each ws As Mapping.Worksheet In Me.Mapping.Worksheets
                AddInfo(My.Resources.EXPORT_WORKSHEET, ws.Name)
                SetAction(My.Resources.EXPORT_WORKSHEET, ws.Name)

                ' Export DataTags
                If ws.DataTags.Count > 0 Then
                    ' A new handler and tag session are made for each worksheet that has tags.
                    ' Through ErrorHandler, tag conversion errors become their message text.
                    Dim handler As New ErrorHandler()
                    Dim dtSession As New ProspectDirector.Core.DataTags.DataTagSession(handler, Nothing, Nothing, Nothing)
                    For Each tag As Mapping.DataTag In ws.DataTags
                        ExportDataTag(tag, dtSession)
                    Next
                End If

                ' Export Extensions
                For Each e As Mapping.Extension In ws.Extensions
                    Me.ExportExtension(e)
                    Me.NextStep(1)
                Next
            Next
        End Sub

        ''' <summary>
        ''' GetObject signals failure through the ByRef fail flag. On failure a warning is logged
        ''' with the value and the cell is left as is. Otherwise the value goes to the tag's own
        ''' worksheet and cell.
        ''' </summary>
        Private Sub ExportDataTag(tag As Mapping.DataTag, session As ProspectDirector.Core.DataTags.DataTagSession)
            Dim fail As Boolean = False
            Dim val As Object = session.GetObject(tag.URL, Me.Entity.Id, 0, fail, Nothing)
            If fail Then
                DataTagWarning(tag, val, "Unable to convert data tag.")
            Else
                Me.Reader.GetCell(tag.Worksheet.Name, tag.Cell, False).PutValue(val)
            End If
        End Sub

        Private Sub ExportExtension(ext As Mapping.Extension)
            ' Me.Extension is set here for GetColumn and GetDAO in the writers below. A non-list
            ' extension fills single cells. A list with MaxRows fills downward, and MaxRows wins
            ' if both limits are set. A list with neither limit is loaded but writes nothing.
            If ext.Cells.Count = 0 Then Return 'Nothing to do here
            Me.Extension = Me.LoadExtension(ext)
            If Not Me.Extension.IsList Then
                Me.ExportCells(ext)
            ElseIf ext.MaxRows.HasValue Then
                Me.ExportRows(ext)
            ElseIf ext.MaxCols.HasValue Then
                Me.ExportColumns(ext)
            End If
        End Sub

        Private Sub ExportRows(ext As Mapping.Extension)
            ' Record i goes to row offset i from each mapped cell. With MaxRows 5 and 3 records,
            ' offsets 0 to 2 are written; with MaxRows 2 and 10 records, only the first two are
            ' written.
            Dim rowIDs As New List(Of Integer)(Extensions.ExtensionDAO.ListRowIDs(Me.Extension, Me.DAL.EntId))
            Dim index As Integer = 0
            Dim max = Math.Min(ext.MaxRows.GetValueOrDefault(), rowIDs.Count)
            While index < max
                Dim dao As New Extensions.ExtensionDAO(Me.Extension, Me.DAL.EntId, rowIDs(index))
                For Each mcell As Mapping.Cell In ext.Cells
                    Dim cell = Me.GetCell(mcell, index, 0)
                    ' Template formulas in the target area are kept and skipped silently.
                    If cell.IsFormula Then Continue For
                    Dim col As Extensions.ExtensionColumn = Me.GetColumn(mcell)
                    ' The copy carries the offset cell's name, so errors from ExportData point at
                    ' the actual cell, not the mapped origin.
                    Dim mc As New Mapping.Cell(mcell, cell.Name)
                    Me.ExportData(dao, mc, col, cell)
                Next
                index += 1
            End While
        End Sub

        Private Sub ExportColumns(ext As Mapping.Extension)
            ' Same as ExportRows, but record i goes to column offset i. Value is read directly
            ' because ExportExtension calls this only when MaxCols has a value.
            Dim rowIDs As New List(Of Integer)(Extensions.ExtensionDAO.ListRowIDs(Me.Extension, Me.DAL.EntId))
            Dim index As Integer = 0
            Dim max = Math.Min(ext.MaxCols.Value, rowIDs.Count)
            While index < max
                Dim dao As New Extensions.ExtensionDAO(Me.Extension, Me.DAL.EntId, rowIDs(index))
                For Each mcell As Mapping.Cell In ext.Cells
                    Dim cell = Me.GetCell(mcell, 0, index)
                    If cell.IsFormula Then Continue For
                    Dim col As Extensions.ExtensionColumn = Me.GetColumn(mcell)
                    Dim mc As New Mapping.Cell(mcell, cell.Name)
                    Me.ExportData(dao, mc, col, cell)
                Next
                index += 1
            End While
        End Sub

        Private Sub ExportCells(ext As Mapping.Extension)
            For Each mc As Mapping.Cell In ext.Cells
                Dim cell As Cell = Me.GetCell(mc)
                Dim col As Extensions.ExtensionColumn = Me.GetColumn(mc)
                Dim dao As Extensions.ExtensionDAO = Me.GetDAO(mc.Column)
                ' With debug logging on, a formula cell is reported through OnError and skipped.
                ' Otherwise WorksheetError reports it, and ExportData runs only if that call
                ' returns.
                If cell.IsFormula Then
                    If Me.Log.IsDebugEnabled Then
                        Me.OnError(mc, col, cell, My.Resources.EXPORT_CELL_FORMULA)
                        Continue For
                    Else
                        WorksheetError(mc, col, cell, My.Resources.EXPORT_CELL_FORMULA)
                    End If
                End If
                Me.ExportData(dao, mc, col, cell)
            Next
        End Sub

        Private Sub ExportData(dao As Extensions.ExtensionDAO, mc As Mapping.Cell, col As Extensions.ExtensionColumn, cell As Cell)
            ' Dispatch uses the column class name string. Unknown classes throw
            ' NotSupportedException, which ExportWorkbookTask does not catch.
            Select Case col.ColumnClass
                Case "BooleanColumn"
                    ExportBoolean(dao, mc, col, cell)
                Case "DateTimeColumn"
                    ExportDate(dao, mc, col, cell)
                Case "DecimalColumn"
                    ExportDecimal(dao, mc, col, cell)
                Case "Int32Column"
                    ExportInt32(dao, mc, col, cell)
                Case "Int64Column"
                    ExportInt64(dao, mc, col, cell)
                Case "StringColumn"
                    ExportString(dao, mc, col, cell)
                Case "MultiSelectListColumn"
                    ExportMSL(dao, mc, col, cell)
                Case "SingleSelectListColumn"
                    ExportSSL(dao, mc, col, cell)
                Case "EntityColumn"
                    ExportEntityRef(dao, mc, col, cell)
                Case "UserColumn"
                    ExportUserRef(dao, mc, col, cell)
                Case Else
                    Throw New NotSupportedException(String.Format("{0} columns are not supported.", col.ColumnType.Name))
            End Select
        End Sub

        Private Sub ExportBoolean(dao As Extensions.ExtensionDAO, mc As Mapping.Cell, col As Extensions.ExtensionColumn, cell As Cell)
            Dim val As Boolean? = Me.GetBoolean(dao, col)
            If Not val.HasValue Then
                ExportNullValue(mc, cell)
            Else
                cell.PutValue(val.Value)
            End If
        End Sub

        Private Sub ExportDate(dao As Extensions.ExtensionDAO, mc As Mapping.Cell, col As Extensions.ExtensionColumn, cell As Cell)
            Dim val As Date? = Me.GetDate(dao, col)
            If Not val.HasValue Then
                ExportNullValue(mc, cell)
            Else
                cell.PutValue(val.Value)
            End If
        End Sub

        Private Sub ExportDecimal(dao As Extensions.ExtensionDAO, mc As Mapping.Cell, col As Extensions.ExtensionColumn, cell As Cell)
            Dim val As Decimal? = Me.GetDecimal(dao, col)
            If Not val.HasValue Then
                ExportNullValue(mc, cell)
            Else
                ' Decimals are written as Double, not Decimal.
                cell.PutValue(Convert.ToDouble(val.Value))
            End If
        End Sub

        Private Sub ExportInt32(dao As Extensions.ExtensionDAO, mc As Mapping.Cell, col As Extensions.ExtensionColumn, cell As Cell)
            Dim val As Int32? = Me.GetInt32(dao, col)
            If Not val.HasValue Then
                ExportNullValue(mc, cell)
            Else
                cell.PutValue(val.Value)
            End If
        End Sub

        Private Sub ExportInt64(dao As Extensions.ExtensionDAO, mc As Mapping.Cell, col As Extensions.ExtensionColumn, cell As Cell)
            Dim val As Int64? = Me.GetInt64(dao, col)
            If Not val.HasValue Then
                ExportNullValue(mc, cell)
            Else
                ' Int64 values are written as Double, unlike Int32 values.
                cell.PutValue(CDbl(val.Value))
            End If
        End Sub

        Private Sub ExportString(dao As Extensions.ExtensionDAO, mc As Mapping.Cell, col As Extensions.ExtensionColumn, cell As Cell)
            Dim val As String = Me.GetString(dao, col)
            If val Is Nothing Then
                ExportNullValue(mc, cell)
            Else
                cell.PutValue(val)
            End If
        End Sub

        Private Sub ExportMSL(dao As Extensions.ExtensionDAO, mc As Mapping.Cell, col As Extensions.ExtensionColumn, cell As Cell)
            ' A cell with an Item names one list entry and shows whether it is selected. A cell
            ' without one lists every selected entry.
            Dim mslCol As Extensions.MultiSelectListColumn = col
            If Not String.IsNullOrWhiteSpace(mc.Item) Then
                Me.ExportMSLItem(dao, mc, mslCol, cell)
            Else
                Me.ExportMSLItems(dao, mc, mslCol, cell)
            End If
        End Sub

        Private Sub ExportMSLItem(dao As Extensions.ExtensionDAO, mc As Mapping.Cell, col As Extensions.MultiSelectListColumn, cell As Cell)
            ' The item is found by its text within the column's selection list. If it is not
            ' found, an error is reported and the cell is left untouched.
            Dim item As Extensions.SelectionListItem = Extensions.SelectionListItem.Load(col.SelectionList.Id, mc.Item)
            If item Is Nothing Then
                Me.OnError(mc, col, cell, My.Resources.LIST_ITEM_NOT_FOUND, mc.Item)
                Return
            End If
            If Me.GetSelectedIDs(dao, col).Contains(item.ID) Then
                ' NULL_VALUE ("{null}") means write the default or null value instead of text.
                If mc.Column.TrueValue.Equals(Mapping.Column.NULL_VALUE) Then
                    ExportNullValue(mc, cell)
                Else
                    cell.PutValue(mc.Column.TrueValue)
                End If
            Else
                If mc.Column.FalseValue.Equals(Mapping.Column.NULL_VALUE) Then
                    ExportNullValue(mc, cell)
                Else
                    cell.PutValue(mc.Column.FalseValue)
                End If
            End If
        End Sub

        Private Sub ExportMSLItems(dao As Extensions.ExtensionDAO, mc As Mapping.Cell, col As Extensions.MultiSelectListColumn, cell As Cell)
            ' Output follows the order of SelectionList.Items, not the order of selection. Items
            ' whose mapped value is Nothing are skipped, and the separator goes only between
            ' values. For example, with items A(1), B(2), C(5), selected ids {5, 2} and separator
            ' ", ", the result is "B, C". No selection, or no usable value, falls through to
            ' ExportNullValue.
            Dim ids As New HashSet(Of Integer)(Me.GetSelectedIDs(dao, col))
            If ids.Count > 0 Then
                Dim sb As New StringBuilder()
                For Each item As Extensions.SelectionListItem In col.SelectionList.Items
                    If Not ids.Contains(item.ID) Then Continue For
                    Dim str As String = Me.GetListItemValue(mc, item)
                    If str Is Nothing Then Continue For
                    If sb.Length > 0 Then sb.Append(mc.Separator)
                    sb.Append(str)
                Next
                If sb.Length > 0 Then
                    cell.PutValue(sb.ToString)
                    Return
                End If
            End If
            ExportNullValue(mc, cell)
        End Sub

        Private Sub ExportSSL(dao As Extensions.ExtensionDAO, mc As Mapping.Cell, col As Extensions.ExtensionColumn, cell As Cell)
            ' A missing item and an item whose mapped object is Nothing both get the null
            ' fallback.
            Dim item As Extensions.SelectionListItem = Me.GetListItem(dao, col)
            If item IsNot Nothing Then
                Dim obj As Object = GetListItemObject(mc, item)
                If obj IsNot Nothing Then
                    cell.PutValue(obj)
                    Return
                End If
            End If
            ExportNullValue(mc, cell)
        End Sub

        Private Sub ExportEntityRef(dao As Extensions.ExtensionDAO, mc As Mapping.Cell, col As Extensions.ExtensionColumn, cell As Cell)
            Dim entity As ProspectDirector.Core.EntityBase = Me.GetEntity(dao, col)
            ' Entity references are written as the entity's name.
            If entity Is Nothing Then ExportNullValue(mc, cell) Else cell.PutValue(entity.Name)
        End Sub

        Private Sub ExportUserRef(dao As Extensions.ExtensionDAO, mc As Mapping.Cell, col As Extensions.ExtensionColumn, cell As Cell)
            Dim user As ProspectDirector.Core.Security.User = Me.GetUser(dao, col)
            ' User references are written as the user's display name.
            If user Is Nothing Then ExportNullValue(mc, cell) Else cell.PutValue(user.DisplayName)
        End Sub

        Private Sub ExportNullValue(mc As Mapping.Cell, cell As Cell)
            ' DefaultValue takes priority over NullValue, and the cell is cleared only when
            ' neither is set. With DefaultValue "0" and NullValue "N/A", a missing value is
            ' written as "0".
            If mc.DefaultValue IsNot Nothing Then
                cell.Value = mc.DefaultValue
            ElseIf mc.NullValue IsNot Nothing Then
                cell.Value = mc.NullValue
            Else
                cell.Value = Nothing
            End If
        End Sub

        Private Sub CheckPermissions()
            ' Runs in the same step right after LoadEntity. Raising a MappingException means
            ' ExportWorkbookTask records EXPORT_DENIED as an error and marks the task failed.
            If Not HasPermissions(Extensions.ExtensionPermissions.View) Then
                Throw New MappingException(My.Resources.EXPORT_DENIED)
            End If
        End Sub

        Private Sub LoadTemplate(req As ExportRequest)
            AddInfo(My.Resources.EXPORT_LOAD_TEMPLATE)
            SetAction(My.Resources.EXPORT_LOAD_TEMPLATE)
            ' The template is found by plugin id, the "template" key and the request's file type.
            ' If none exists, the export fails through a MappingException before any data is read.
            Dim file As Plugins.PluginFile = Plugins.PluginFile.Load(Me.PluginID, "template", req.FileType)
            If file Is Nothing Then Throw New MappingException(My.Resources.EXPORT_NO_TEMPLATE)
            Me.Reader = New WorkbookReader(file.FileName, file.GetContent())
            AddInfo("Using {0} ...", file.FileName)
        End Sub

        Private Sub SaveWorkbook()
            ' The file gets a new GUID name with no extension in a "Workbooks" subfolder.
            ' CreateDirectory does nothing if the folder already exists.
            Dim dir As String = IO.Path.Combine(ImpexServer.GetWorkDirectory(-1), "Workbooks")
            Dim path As String = IO.Path.Combine(dir, Guid.NewGuid.ToString)
            IO.Directory.CreateDirectory(dir)
            Me.Reader.Workbook.Save(path)
            ' Assigned only after Save returns, so OnTaskStatus never reports a path for a file
            ' that failed to save.
            Me.ExportPath = path
        End Sub

        Protected Class ErrorHandler
            Inherits ProspectDirector.Core.DataTags.DataHandler
            ''' <summary>
            ''' Returns the exception's message as the converted text for a failed tag.
            ''' </summary>
            Public Overrides Function Convert(ex As ProspectDirector.Core.DataTags.DataTagException) As String
                Return ex.Message
            End Function
        End Class

    End Class

End Namespace
