' Stand-in for the application framework's data layer: session and transaction scopes over the
' platform's in-memory store, and the base classes of its stored records.
Imports System.Threading

Namespace Jade.Data

    ''' <summary>The in-memory store: one table of records per type.</summary>
    Public NotInheritable Class DataStore
        Friend Shared ReadOnly SyncRoot As New Object
        Private Shared ReadOnly Tables As New Dictionary(Of Type, IList)

        Public Shared Sub Clear()
            SyncLock SyncRoot
                Tables.Clear()
            End SyncLock
        End Sub

        Public Shared Sub Add(Of T)(item As T)
            SyncLock SyncRoot
                Table(Of T)().Add(item)
            End SyncLock
        End Sub

        Public Shared Sub Remove(Of T)(item As T)
            SyncLock SyncRoot
                Table(Of T)().Remove(item)
            End SyncLock
        End Sub

        ''' <summary>A copy of the table, in the order the records were added.</summary>
        Public Shared Function All(Of T)() As List(Of T)
            SyncLock SyncRoot
                Return New List(Of T)(Table(Of T)())
            End SyncLock
        End Function

        Private Shared Function Table(Of T)() As List(Of T)
            Dim list As IList = Nothing
            If Not Tables.TryGetValue(GetType(T), list) Then
                list = New List(Of T)
                Tables(GetType(T)) = list
            End If
            Return DirectCast(list, List(Of T))
        End Function
    End Class

    ''' <summary>A unit of work on the current thread; it keeps per-session state such as the
    ''' extension session.</summary>
    Public NotInheritable Class CoreSession : Implements IDisposable
        <ThreadStatic> Private Shared _current As CoreSession
        Private ReadOnly Outer As CoreSession
        Public ReadOnly Property Items As New Dictionary(Of String, Object)

        Public Sub New()
            Outer = _current
            _current = Me
        End Sub

        Public Shared ReadOnly Property Current As CoreSession
            Get
                If _current Is Nothing Then Throw New InvalidOperationException("No session is open.")
                Return _current
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _current = Outer
        End Sub
    End Class

    ''' <summary>Holds the store for the calling thread until it is disposed. Changes are kept as
    ''' they are made; nothing is rolled back.</summary>
    Public NotInheritable Class CoreTransaction : Implements IDisposable
        Public Sub New()
            Monitor.Enter(DataStore.SyncRoot)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Monitor.Exit(DataStore.SyncRoot)
        End Sub
    End Class

End Namespace

Namespace Jade.Data.Entities

    Public Enum EntityStatus
        Display
        Deleted
    End Enum

    ''' <summary>A stored record with an id; T is the table it is kept in.</summary>
    Public MustInherit Class PersistableBase(Of T As PersistableBase(Of T, K), K)
        Public Property Id As K

        Public Shared Function Load(id As K) As T
            Return DataStore.All(Of T)().FirstOrDefault(Function(x) x.Id.Equals(id))
        End Function

        Public Sub Insert()
            DataStore.Add(Of T)(DirectCast(Me, T))
        End Sub
    End Class

    ''' <summary>A stored record that is also found by its custom id, ignoring case.</summary>
    Public MustInherit Class ElementWithCustomId(Of T As ElementWithCustomId(Of T, K), K)
        Inherits PersistableBase(Of T, K)
        Public Property CustomId As String
        Public Property Name As String

        Public Overloads Shared Function Load(customId As String) As T
            Return DataStore.All(Of T)().FirstOrDefault(
                Function(x) String.Equals(x.CustomId, customId, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
