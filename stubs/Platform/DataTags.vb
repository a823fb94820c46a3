' Stand-in for the host platform's data tags. A tag URL names a field of an entity:
' "entity/name", "entity/id", "entity/type", or "extension/<extension>/<column>" for the stored
' value of a single-row extension column (custom ids). An unknown URL fails through the handler.
Imports ProspectDirector.Core.Extensions

Namespace ProspectDirector.Core.DataTags

    Public Class DataTagException : Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>Turns a failed tag into the text that is answered for it.</summary>
    Public MustInherit Class DataHandler
        Public MustOverride Function Convert(ex As DataTagException) As String
    End Class

    Public Class DataTagSession
        Private ReadOnly Handler As DataHandler

        Public Sub New(handler As DataHandler, culture As Object, user As Object, options As Object)
            Me.Handler = handler
        End Sub

        Public Function GetObject(url As String, entityId As Integer, revision As Integer, ByRef failed As Boolean, format As String) As Object
            Try
                failed = False
                Return Resolve(url, entityId)
            Catch ex As DataTagException
                failed = True
                Return Handler.Convert(ex)
            End Try
        End Function

        Private Shared Function Resolve(url As String, entityId As Integer) As Object
            Dim parts = If(url, String.Empty).Split("/"c)
            Dim entity = EntityBase.Load(entityId)
            If entity Is Nothing Then Throw New DataTagException("Entity not found: " & entityId)
            Select Case parts(0).ToLowerInvariant()
                Case "entity"
                    If parts.Length = 2 Then
                        Select Case parts(1).ToLowerInvariant()
                            Case "name" : Return entity.Name
                            Case "id" : Return entity.Id
                            Case "type" : Return entity.Type?.Name
                        End Select
                    End If
                Case "extension"
                    If parts.Length = 3 Then
                        Dim ext = Extension.Load(parts(1))
                        Dim col = ext?.Columns.FirstOrDefault(Function(c) String.Equals(c.CustomId, parts(2), StringComparison.OrdinalIgnoreCase))
                        If col IsNot Nothing AndAlso Not ext.IsList Then Return New ExtensionDAL(entityId).GetDAO(ext).GetObject(col.Id, False)
                    End If
            End Select
            Throw New DataTagException("Unknown data tag: " & url)
        End Function
    End Class

End Namespace
