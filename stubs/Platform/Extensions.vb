' Stand-in for the host platform's extensions (custom fields): their columns and selection lists,
' and the session, DAL and DAO that read and write an entity's rows in the in-memory store.
Imports Jade.Data
Imports Jade.Data.Entities

Namespace ProspectDirector.Core.Extensions

    Public Enum ExtensionPermissions
        View = 1
    End Enum

    Public Enum SelectionListDataType
        [String]
        Int32
        Int64
        [Decimal]
        [Date]
    End Enum

    Public Class SelectionList
        Public Property Id As Integer
        Public Property CustomId As String
        Public Property DataType As SelectionListDataType
        Public ReadOnly Property Items As New List(Of SelectionListItem)
    End Class

    Public Class SelectionListItem : Inherits PersistableBase(Of SelectionListItem, Integer)
        Public Property CustomId As String
        Public Property Label As String
        Public Property Value As String
        Public Property SelectionList As SelectionList

        ''' <summary>The item of the list with that value, ignoring case.</summary>
        Public Overloads Shared Function Load(listId As Integer, value As String) As SelectionListItem
            Return DataStore.All(Of SelectionListItem)().FirstOrDefault(
                Function(i) i.SelectionList.Id = listId AndAlso String.Equals(i.Value, value, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class Extension : Inherits ElementWithCustomId(Of Extension, Integer)
        Public Property IsList As Boolean
        Public ReadOnly Property Columns As New List(Of ExtensionColumn)
    End Class

    ''' <summary>A column; ColumnClass names its kind, such as "StringColumn".</summary>
    Public Class ExtensionColumn
        Public Property Id As Integer
        Public Property CustomId As String
        Public Property Name As String
        Public Property ColumnClass As String

        Public ReadOnly Property ColumnType As Type
            Get
                Return Me.GetType()
            End Get
        End Property
    End Class

    Public Class ListColumn : Inherits ExtensionColumn
        Public Property SelectionList As SelectionList
    End Class

    Public Class SingleSelectListColumn : Inherits ListColumn
    End Class

    Public Class MultiSelectListColumn : Inherits ListColumn
    End Class

    ''' <summary>A stored row of an extension for an entity.</summary>
    Public Class ExtensionRow
        Public Property ExtensionId As Integer
        Public Property EntityId As Integer
        Public Property RowId As Integer
        Public Property Values As New Dictionary(Of Integer, Object)
    End Class

    ''' <summary>The extension data of the current core session.</summary>
    Public Class ExtensionSession
        Private ReadOnly DALs As New Dictionary(Of Integer, ExtensionDAL)

        Public Shared Function GetCurrent() As ExtensionSession
            Dim items = CoreSession.Current.Items
            If Not items.ContainsKey(NameOf(ExtensionSession)) Then items(NameOf(ExtensionSession)) = New ExtensionSession()
            Return items(NameOf(ExtensionSession))
        End Function

        Public Function GetDAL(entId As Integer, revision As Integer) As ExtensionDAL
            If Not DALs.ContainsKey(entId) Then DALs(entId) = New ExtensionDAL(entId)
            Return DALs(entId)
        End Function

        ''' <summary>Writes every single-row DAO handed out by this session's DALs.</summary>
        Public Sub Flush()
            For Each dal In DALs.Values
                dal.Flush()
            Next
        End Sub
    End Class

    ''' <summary>An entity's single-row extensions; one DAO per extension.</summary>
    Public Class ExtensionDAL
        Private ReadOnly DAOs As New Dictionary(Of Integer, ExtensionDAO)
        Public ReadOnly Property EntId As Integer

        Public Sub New(entId As Integer)
            Me.EntId = entId
        End Sub

        Public Function GetDAO(ext As Extension) As ExtensionDAO
            If Not DAOs.ContainsKey(ext.Id) Then
                DAOs(ext.Id) = New ExtensionDAO(ext, EntId, ExtensionDAO.ListRowIDs(ext, EntId).FirstOrDefault())
            End If
            Return DAOs(ext.Id)
        End Function

        Friend Sub Flush()
            For Each dao In DAOs.Values
                dao.Flush()
            Next
        End Sub
    End Class

    ''' <summary>One row's values, kept apart until Flush. Row id 0 is a new row, stored on Flush.
    ''' A multi-select value is always a List(Of Integer), empty when unset.</summary>
    Public Class ExtensionDAO
        Private ReadOnly Ext As Extension
        Private ReadOnly EntId As Integer
        Private RowId As Integer
        Private ReadOnly Values As New Dictionary(Of Integer, Object)

        Public Sub New(ext As Extension, entId As Integer, rowId As Integer)
            Me.Ext = ext
            Me.EntId = entId
            Me.RowId = rowId
            Dim row = FindRow(ext, entId, rowId)
            If row IsNot Nothing Then Values = New Dictionary(Of Integer, Object)(row.Values)
        End Sub

        Private Function IsMultiSelect(colId As Integer) As Boolean
            Return TypeOf Ext.Columns.FirstOrDefault(Function(c) c.Id = colId) Is MultiSelectListColumn
        End Function

        Public Function GetObject(colId As Integer, useDefault As Boolean) As Object
            Dim value As Object = Nothing
            Values.TryGetValue(colId, value)
            If IsMultiSelect(colId) Then Return New List(Of Integer)(DirectCast(If(value, New List(Of Integer)), IEnumerable(Of Integer)))
            Return value
        End Function

        Public Sub SetObject(colId As Integer, value As Object)
            If value IsNot Nothing AndAlso IsMultiSelect(colId) Then value = New List(Of Integer)(DirectCast(value, IEnumerable(Of Integer)))
            Values(colId) = value
        End Sub

        Public Sub Flush()
            Dim row = FindRow(Ext, EntId, RowId)
            If row Is Nothing Then
                Dim rows = DataStore.All(Of ExtensionRow)()
                RowId = If(rows.Count = 0, 1, rows.Max(Function(r) r.RowId) + 1)
                row = New ExtensionRow With {.ExtensionId = Ext.Id, .EntityId = EntId, .RowId = RowId}
                DataStore.Add(row)
            End If
            row.Values = New Dictionary(Of Integer, Object)(Values)
        End Sub

        ''' <summary>The entity's rows of the extension, in the order they were added.</summary>
        Public Shared Function ListRowIDs(ext As Extension, entId As Integer) As List(Of Integer)
            Return DataStore.All(Of ExtensionRow)().
                Where(Function(r) r.ExtensionId = ext.Id AndAlso r.EntityId = entId).Select(Function(r) r.RowId).ToList()
        End Function

        Public Shared Sub Delete(ext As Extension, entId As Integer, rowId As Integer)
            Dim row = FindRow(ext, entId, rowId)
            If row IsNot Nothing Then DataStore.Remove(row)
        End Sub

        Private Shared Function FindRow(ext As Extension, entId As Integer, rowId As Integer) As ExtensionRow
            Return DataStore.All(Of ExtensionRow)().FirstOrDefault(
                Function(r) r.ExtensionId = ext.Id AndAlso r.EntityId = entId AndAlso r.RowId = rowId)
        End Function
    End Class

End Namespace
