' Provides the shared base for tasks that move data between a spreadsheet workbook and entity
' extensions, while subclasses drive the actual import or export. The constructor captures the
' current user and admin flag. LoadEntity, LoadMapping (which needs Reader already open) and
' LoadOverrides (which needs Mapping) then fill in shared state. LoadExtension must fill ColumnMap
' before GetColumn can resolve mapped columns. The typed Get helpers read one extension value
' through a DAO chosen by GetDAO and rehydrate list items, entities and users from stored integer
' IDs. Errors are reported by recording a task message and then throwing WorkbookException, while
' WorksheetWarning and DataTagWarning only record.
Imports Jade.Data.Entities
Imports Jade.DataTags
Imports Jade.Server.Services.Tasks
Imports Jade.Services.Tasks
Imports ProspectDirector.Core
Imports ProspectDirector.Core.DataTags
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Plugins
Imports ProspectDirector.Core.Security

Namespace Services

    ''' <summary>
    ''' Controls the import/export of data from a workbook to one or more extensions
    ''' </summary>
    ''' <remarks>
    ''' One workbook will be opened and processed per task but, depending on the mapping,
    ''' may read or write to multiple entities and extensions.  Due to the complexity, a
    ''' full validation will be performed prior to saving anything.  Once the validation
    ''' phase is successful, all changes will then be saved.  Changes will be made up to
    ''' and including FINISH when there are no errors.  When there are errors in Excel,
    ''' all data will have been extracted and the error(s) described to the uploader.
    ''' </remarks>
    Friend MustInherit Class WorkbookTask : Inherits ServiceTask

        ' Fields
        Private ReadOnly EntityID As Integer                            ' The Entity ID
        ''' <summary>
        ''' Caches entity lookups; GetDAO uses it to find the ancestor entity at a column's override
        ''' depth.
        ''' </summary>
        Private ReadOnly EntCache As New EntityCache                    ' Entity cache
        ''' <summary>
        ''' Identifies the plugin whose mappings are selected in LoadMapping and whose overrides
        ''' file is read in LoadOverrides.
        ''' </summary>
        Protected ReadOnly PluginID As Guid
        Protected ReadOnly User As User                                 ' The task user
        Protected ReadOnly IsAdmin As Boolean                           ' Is the task user a system admin?
        Protected Entity As EntityBase                                  ' The entity that owns the workbook
        Protected Mapping As Mapping                                    ' The mapping
        Protected Selector As MappingSelector                           ' The mapping selector
        Protected Reader As WorkbookReader                              ' The workbook reader
        Protected DAL As ExtensionDAL                                   ' The extension DAL
        Protected Session As ExtensionSession                           ' The DAL session
        Protected Extension As Extension                                ' The extension we are processing
        ''' <summary>
        ''' Keyed by column custom ID without regard to case, and rebuilt by each LoadExtension
        ''' call, so it describes the extension most recently loaded.
        ''' </summary>
        Protected ColumnMap As Dictionary(Of String, ExtensionColumn)   ' The collection of columns

        ' Properties
        Protected Overrides ReadOnly Property SyncTaskID As String
            Get
                ' Appends the entity ID to the base key, e.g. a base key "X" with entity 42 gives
                ' "X/42", so workbook tasks for different entities get distinct sync keys.
                Return String.Format("{0}/{1}", MyBase.SyncTaskID, EntityID)
            End Get
        End Property
        ''' <summary>
        ''' Reports the abstract base type, so subclasses that do not override this present
        ''' WorkbookTask as their task type.
        ''' </summary>
        Protected Overrides ReadOnly Property TaskType As Type
            Get
                Return GetType(WorkbookTask)
            End Get
        End Property

        ' Constructor
        Protected Sub New(ByVal pluginID As Guid, ByVal entityID As Integer)
            Me.PluginID = pluginID
            Me.EntityID = entityID
            ' A core session and transaction are held only while the current user and their
            ' system-admin flag are read; both values are kept for the task's lifetime and drive
            ' permission checks and the admin-only message details.
            Using New Jade.Data.CoreSession
                Using New Jade.Data.CoreTransaction
                    Me.User = Security.User.GetCurrentUser()
                    Me.IsAdmin = Me.User.IsSysAdmin(Nothing)
                End Using
            End Using
        End Sub

        ' Gets the cell
        Protected Function GetCell(ByVal src As Mapping.Cell) As Aspose.Cells.Cell
            ' Requires Reader to be open; a range-mapped cell is resolved through GetRange and
            ' anything else as a single named cell on the mapped worksheet.
            If (src.IsRange) Then Return Me.Reader.GetRange(src.Worksheet.Name, src.Name, False)
            Return Me.Reader.GetCell(src.Worksheet.Name, src.Name, False)
        End Function
        Protected Function GetCell(ByVal src As Mapping.Cell, ByVal rowOffset As Integer, ByVal colOffset As Integer) As Aspose.Cells.Cell
            ' The offsets are added to the resolved cell's zero-based row and column indexes, e.g.
            ' a base cell at row 3, column 2 with offsets 1 and 0 gives the cell at row 4, column
            ' 2 of the same worksheet.
            Dim Cell As Aspose.Cells.Cell = Me.GetCell(src)
            Return Cell.Worksheet.Cells(Cell.Row + rowOffset, Cell.Column + colOffset)
        End Function

        ' Gets the column
        Protected Function GetColumn(ByVal mc As Mapping.Cell) As ExtensionColumn

            Dim col As ExtensionColumn = Nothing

            ' The mapped column ID is matched against column custom IDs, ignoring case; on a miss
            ' ExtensionError records the message and throws, so Nothing is never returned from
            ' here.
            If (Not Me.ColumnMap.TryGetValue(mc.Column.ID, col)) Then
                Me.ExtensionError(mc, Nothing, My.Resources.EXTENSION_COLUMN_NOT_FOUND)
            End If

            Return col

        End Function

        ' Gets the DAO
        Protected Function GetDAO(ByVal col As Mapping.Column) As ExtensionDAO

            ' Non-overridden... use the extension DAL 
            If (Not col.Depth.HasValue) Then Return Me.DAL.GetDAO(Me.Extension)

            ' Overridden... get the DAO for the specified ancestor
            Dim Ancestor As EntityBase = Me.EntCache.GetEntity(Me.Entity.Id, col.Depth.Value) : If (Ancestor Is Nothing) Then Me.OverrideError(col, My.Resources.ANCESTOR_NOT_FOUND, col.Depth.Value)
            ' With a depth set, the DAO comes from a DAL for the ancestor entity within the
            ' current session rather than the task's own DAL; a missing ancestor makes
            ' OverrideError throw before this line. Entity, Session and Extension must already be
            ' set.
            Return Me.Session.GetDAL(Ancestor.Id, 0).GetDAO(Me.Extension)

        End Function

        ' Gets values from extensions and rehydrates selection lists and entities
        Protected Function GetBoolean(ByVal dao As ExtensionDAO, ByVal col As ExtensionColumn) As Boolean?
            ' Every typed getter follows this pattern: a stored null yields Nothing, otherwise the
            ' object goes through the VB conversion function, which throws if the stored value
            ' cannot be converted.
            Dim Result As Object = dao.GetObject(col.Id, False)
            If (Result Is Nothing) Then Return Nothing
            Return CBool(Result)
        End Function
        Protected Function GetDate(ByVal dao As ExtensionDAO, ByVal col As ExtensionColumn) As Date?
            Dim Result As Object = dao.GetObject(col.Id, False)
            If (Result Is Nothing) Then Return Nothing
            Return CDate(Result)
        End Function
        Protected Function GetDecimal(ByVal dao As ExtensionDAO, ByVal col As ExtensionColumn) As Decimal?
            Dim Result As Object = dao.GetObject(col.Id, False)
            If (Result Is Nothing) Then Return Nothing
            Return CDec(Result)
        End Function
        Protected Function GetInt32(ByVal dao As ExtensionDAO, ByVal col As ExtensionColumn) As Integer?
            Dim Result As Object = dao.GetObject(col.Id, False)
            If (Result Is Nothing) Then Return Nothing
            Return CInt(Result)
        End Function
        Protected Function GetInt64(ByVal dao As ExtensionDAO, ByVal col As ExtensionColumn) As Long?
            Dim Result As Object = dao.GetObject(col.Id, False)
            If (Result Is Nothing) Then Return Nothing
            Return CLng(Result)
        End Function
        Protected Function GetString(ByVal dao As ExtensionDAO, ByVal col As ExtensionColumn) As String

            Dim Result As Object = dao.GetObject(col.Id, False)
            If (Result Is Nothing) Then Return Nothing
            Return CStr(Result)

        End Function
        Protected Function GetSelectedIDs(ByVal dao As ExtensionDAO, ByVal col As MultiSelectListColumn) As List(Of Integer)
            ' The stored object is returned as is, with no null check or conversion, and is
            ' expected to hold the list of selected item IDs.
            Return dao.GetObject(col.Id, False)
        End Function
        Protected Function GetListItem(ByVal dao As ExtensionDAO, ByVal col As ExtensionColumn) As SelectionListItem
            ' List items are stored by integer ID, so the ID is read through GetInt32 and the item
            ' then loaded; a null ID gives Nothing.
            Dim Result As Integer? = Me.GetInt32(dao, col)
            If (Result Is Nothing) Then Return Nothing
            Return PersistableBase(Of SelectionListItem, Integer).Load(Result.Value)
        End Function
        Protected Function GetListItemValue(ByVal mc As Mapping.Cell, ByVal item As SelectionListItem) As String

            ' The mapped cell's Value setting chooses which item property is written out; any
            ' other setting yields Nothing.
            Select Case mc.Value

                Case Mapping.ListItemValue.CustomID
                    Return item.CustomId

                Case Mapping.ListItemValue.Label
                    Return item.Label

                Case Mapping.ListItemValue.Value
                    Return item.Value

                Case Else
                    Return Nothing

            End Select

        End Function
        Protected Function GetListItemObject(ByVal mc As Mapping.Cell, ByVal item As SelectionListItem) As Object

            Select Case mc.Value

                Case Mapping.ListItemValue.CustomID
                    Return item.CustomId

                Case Mapping.ListItemValue.Label
                    Return item.Label

                Case Mapping.ListItemValue.Value
                    ' For the Value setting the item's string is converted to the list's declared
                    ' data type so the cell receives a typed value, e.g. an item "12.50" in a
                    ' Decimal list returns 12.5.
                    Select Case item.SelectionList.DataType

                        Case SelectionListDataType.Date
                            Dim dte As Date
                            ' Each TryParse here uses the current culture; on failure control
                            ' drops out of the inner Select.
                            If (Date.TryParse(item.Value, dte)) Then Return dte

                        Case SelectionListDataType.Decimal
                            Dim dec As Decimal
                            If (Decimal.TryParse(item.Value, dec)) Then Return dec

                        Case SelectionListDataType.Int32
                            Dim int32 As Integer
                            If (Integer.TryParse(item.Value, int32)) Then Return int32

                        Case SelectionListDataType.Int64
                            Dim int64 As Long
                            If (Long.TryParse(item.Value, int64)) Then Return int64

                        Case SelectionListDataType.String
                            Return item.Value

                    End Select

                    ' Reached when parsing fails or the data type matches no case, so the raw
                    ' string is returned unchanged.
                    Return item.Value

                Case Else
                    Return Nothing

            End Select

        End Function
        Protected Function GetEntity(ByVal dao As ExtensionDAO, ByVal col As ExtensionColumn) As EntityBase
            Dim Result As Integer? = Me.GetInt32(dao, col)
            If (Result Is Nothing) Then Return Nothing
            ' Entities are stored by integer ID and resolved the same way as list items.
            Return PersistableBase(Of EntityBase, Integer).Load(Result.Value)
        End Function
        Protected Function GetUser(ByVal dao As ExtensionDAO, ByVal col As ExtensionColumn) As User
            Dim Result As Integer? = Me.GetInt32(dao, col)
            If (Result Is Nothing) Then Return Nothing
            ' Users are likewise stored by integer ID and loaded through Security.User.
            Return Security.User.Load(Result.Value)
        End Function

        'checking for permissions
        Protected Function HasPermissions(perms As Integer) As Boolean
            ' Checks the given permissions value against the owning entity's ACL for the task
            ' user, so LoadEntity must have succeeded first.
            Return Entity.ACL.HasPermissions(perms, User)
        End Function

        ' Loads the extension and its columns
        Protected Function LoadExtension(ByVal src As Mapping.Extension) As Extension
            Dim ext As Extension = ElementWithCustomId(Of Extension, Integer).Load(src.ID)
            ' An unknown extension fails with a MappingException rather than the WorkbookException
            ' used elsewhere; on success ColumnMap is rebuilt for this extension before it is
            ' returned.
            If (ext Is Nothing) Then Throw New MappingException(My.Resources.EXTENSION_NOT_FOUND, src.ID)
            Me.ColumnMap = Me.LoadColumns(ext)
            Return ext
        End Function
        Private Function LoadColumns(ByVal ext As Extension) As Dictionary(Of String, ExtensionColumn)

            Dim Columns As New Dictionary(Of String, ExtensionColumn)(StringComparer.OrdinalIgnoreCase)

            ' Add the columns to the map
            For Each col As ExtensionColumn In ext.Columns
                ' Columns without a custom ID cannot be referenced by a mapping and are left out;
                ' when custom IDs differ only in case, the later column replaces the earlier one.
                If (Not String.IsNullOrWhiteSpace(col.CustomId)) Then
                    Columns(col.CustomId) = col
                End If
            Next

            Return Columns

        End Function

        ' Loads data from the datasource
        Protected Sub LoadEntity(ByVal entID As Integer)

            Me.AddInfo(My.Resources.WORKBOOK_LOAD_ENTITY)
            Me.SetAction(My.Resources.WORKBOOK_LOAD_ENTITY)

            ' Load the entity
            Me.Entity = PersistableBase(Of EntityBase, Integer).Load(entID)
            ' A missing entity aborts the task here, and later helpers that touch Entity assume
            ' this step succeeded.
            If (Me.Entity Is Nothing) Then Throw New MappingException(My.Resources.ENTITY_NOT_FOUND)

        End Sub

        ' Selects the mapping
        Protected Sub LoadMapping(ByVal reqType As String)

            Me.AddInfo(My.Resources.WORKBOOK_LOAD_MAPPING)
            Me.SetAction(My.Resources.WORKBOOK_LOAD_MAPPING)

            ' Select the best-matching mapping
            Me.Selector = New MappingSelector(Me.PluginID, reqType)
            ' The selector is handed the open Reader, so the workbook must be opened before this
            ' call; Mapping is set only when selection returns.
            Me.Mapping = Me.Selector.Select(Me.Reader, True)

            ' Success
            Me.AddInfo("Using {0} ...", Me.Mapping.Name)

        End Sub
        ''' <summary>
        ''' Overrides are optional: a missing overrides file or a document of Nothing leaves the
        ''' mapping as selected. This must run after LoadMapping because it initialises overrides on
        ''' the selected mapping.
        ''' </summary>
        Protected Sub LoadOverrides()

            ' Load the overrides file
            Dim file As PluginFile = PluginFile.Load(Me.PluginID, "overrides") : If (file Is Nothing) Then Return

            ' Get and check the document
            Dim doc As XDocument = file.GetDocument() : If (doc Is Nothing) Then Return

            ' Initialise the overrides
            Me.Mapping.InitOverrides(doc)

        End Sub

        ' Raises an Error or Warning message
        Protected Sub OnError(ByVal mc As Mapping.Cell, ByVal col As ExtensionColumn, ByVal cell As Aspose.Cells.Cell, ByVal msg As String, ByVal ParamArray args() As Object)
            ' The column's error mode decides severity: Fail records an error and throws, Warn
            ' records a warning and lets processing continue, and any other mode records nothing.
            Select Case mc.Column.ErrorMode
                Case Mapping.ErrorMode.Fail : Me.WorksheetError(mc, col, cell, msg, args)
                Case Mapping.ErrorMode.Warn : Me.WorksheetWarning(mc, col, cell, msg, args)
            End Select
        End Sub
        Protected Sub OverrideError(ByVal col As Mapping.Column, ByVal fmt As String, ByVal ParamArray args() As Object)

            ' Create the error message
            Dim msg As TaskMessageDTO = Me.CreateError(My.Resources.TASK_ERROR, String.Format(fmt, args))
            ' Override failures name the column and extension IDs, as no worksheet cell is
            ' involved.
            msg.AddInfo("Column: {0}", col.ID)
            msg.AddInfo("Extension: {0}", col.Extension.ID)
            Me.AddMessage(msg)

            ' Throw a mapping exeception
            Throw New WorkbookException

        End Sub
        Protected Sub DataTagWarning(ByVal tag As Mapping.DataTag, ByVal result As Object, ByVal fmt As String, ByVal ParamArray args() As Object)

            ' Create the error message
            Dim msg As TaskMessageDTO = Me.CreateWarn(My.Resources.TASK_WARNING, String.Format(fmt, args))
            ' Data tag warnings carry the tag URL and, when present, the result; processing
            ' continues afterwards.
            msg.AddInfo("URL: {0}", tag.URL)
            If (result IsNot Nothing) Then msg.AddInfo("Result: {0}", result)
            Me.AddMessage(msg)

        End Sub
        Protected Sub ExtensionError(ByVal mc As Mapping.Cell, ByVal col As ExtensionColumn, ByVal fmt As String, ByVal ParamArray args() As Object)

            ' Create the error message
            Dim msg As TaskMessageDTO = Me.CreateError(My.Resources.TASK_ERROR, String.Format(fmt, args))
            ' The field name is optional because GetColumn calls this with no column when the
            ' lookup fails.
            If (col IsNot Nothing) Then msg.AddInfo("Field: {0}", col.Name)
            msg.AddInfo("Column: {0}", mc.Column.ID)
            msg.AddInfo("Extension: {0}", mc.Extension.ID)
            Me.AddMessage(msg)

            ' Throw a mapping exeception
            Throw New WorkbookException

        End Sub
        Protected Sub WorksheetError(ByVal mc As Mapping.Cell, ByVal col As ExtensionColumn, ByVal cell As Aspose.Cells.Cell, ByVal fmt As String, ByVal ParamArray args() As Object)

            ' Create the error message
            Dim msg As TaskMessageDTO = Me.CreateError(My.Resources.TASK_ERROR, String.Format(fmt, args))
            ' Worksheet errors carry the same cell details as warnings, and then the throw stops
            ' further processing.
            Me.AddWorksheetInfo(msg, mc, col, cell)
            Me.AddMessage(msg)

            ' Throw a mapped exception
            Throw New WorkbookException

        End Sub
        Protected Sub WorksheetWarning(ByVal mc As Mapping.Cell, ByVal col As ExtensionColumn, ByVal cell As Aspose.Cells.Cell, ByVal fmt As String, ByVal ParamArray args() As Object)

            ' Create the warning message
            Dim msg As TaskMessageDTO = Me.CreateWarn(My.Resources.TASK_WARNING, String.Format(fmt, args))
            ' Unlike WorksheetError this returns normally, so the caller carries on after the
            ' warning is recorded.
            Me.AddWorksheetInfo(msg, mc, col, cell)
            Me.AddMessage(msg)

        End Sub
        Private Sub AddWorksheetInfo(ByVal msg As TaskMessageDTO, ByVal mc As Mapping.Cell, ByVal col As ExtensionColumn, ByVal cell As Aspose.Cells.Cell)

            ' Add the column name
            If (col IsNot Nothing) Then msg.AddInfo("Field: {0}", col.Name)

            ' Add label text
            Dim LabelText As String = Me.GetLabelText(mc)
            ' Field and label details go to every user so they can locate the problem in their own
            ' terms.
            If (LabelText IsNot Nothing) Then msg.AddInfo("Label: {0}", LabelText)

            ' Add worksheet / cell
            If (mc.IsRange) Then
                ' For ranges both the cell actually used and the range name are reported, so the
                ' user can tell which cell of the range is meant.
                msg.AddInfo("Worksheet: {0}, Cell: {1}, Range: {2}", mc.Worksheet.Name, cell.Name, mc.Name)
            Else
                msg.AddInfo("Worksheet: {0}, Cell: {1}", mc.Worksheet.Name, cell.Name)
            End If

            ' Add admin info
            If (Me.IsAdmin) Then
                ' Extension, column and selection list identifiers are internal details, added
                ' only for system admins.
                msg.AddInfo("Extension: {0}", mc.Extension.ID)
                msg.AddInfo("Column: {0}", mc.Column.ID)
                Dim lc As ListColumn = TryCast(col, ListColumn)
                If (lc IsNot Nothing) Then msg.AddInfo("Selection List: {0}", lc.SelectionList.CustomId)
                If (Not String.IsNullOrWhiteSpace(mc.Item)) Then msg.AddInfo("Selection List Item: {0}", mc.Item)
            End If

        End Sub
        ''' <summary>
        ''' When the label points at a cell, its text serves as a format string, e.g. text "Client:
        ''' {0}" with cell value "Acme" gives "Client: Acme"; with no text the raw cell value is
        ''' used. If the cell cannot be found, the constant text is returned, which may be Nothing.
        ''' </summary>
        Private Function GetLabelText(ByVal mc As Mapping.Cell) As String

            ' Get the label.  If there is no label, return nada.
            Dim lb As Mapping.Label = Me.Mapping.GetLabel(mc) : If (lb Is Nothing) Then Return Nothing

            ' If the label references a cell, get it.
            If (lb.Cell IsNot Nothing) Then
                Dim src As Aspose.Cells.Cell = Me.Reader.GetCell(mc.Worksheet.Name, lb.Cell, True)
                If (src IsNot Nothing) Then
                    If (lb.Text Is Nothing) Then Return src.StringValueWithoutFormat
                    Return String.Format(lb.Text, src.StringValueWithoutFormat)
                End If
            End If

            ' The label references a constant
            Return lb.Text

        End Function

        ' This exception is used as a flow control mechanism
        Protected NotInheritable Class WorkbookException : Inherits MappingException
            ''' <summary>
            ''' Carries no message of its own; each throw in this class follows the recording of a
            ''' task message.
            ''' </summary>
            Public Sub New()
            End Sub
        End Class

    End Class

End Namespace
