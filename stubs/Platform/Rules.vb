' Stand-in for the host platform's rule engine. A rule set is a list of actions from the platform
' data file: raise an error or an alert, ask for a prompt (which may force a rollback), redirect,
' set a context value, or rename the target entity when the context is flushed.
Imports System.Xml.Linq
Imports Jade.Data

Namespace ProspectDirector.Core.Rules

    ''' <summary>Names the entity that the rules run on; the constructor takes the caller and
    ''' whether the entity is new or deleted, which these rules do not read.</summary>
    Public Class EntityContextArgs
        Public Property EntityID As Integer

        Public Sub New(source As Object, isNew As Boolean, isDeleted As Boolean)
        End Sub
    End Class

    Public Class EntityContext
        Private ReadOnly Args As EntityContextArgs
        Friend Prompt As Services.Rules.ScriptPrompt
        Friend Redirect As String
        Friend NewName As String

        Public Property EventName As String
        Public ReadOnly Property Values As New Dictionary(Of String, Object)
        Public ReadOnly Property Errors As New List(Of String)
        Public ReadOnly Property Alerts As New List(Of String)

        Public Sub New(args As EntityContextArgs)
            Me.Args = args
        End Sub

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return Errors.Count > 0
            End Get
        End Property

        Public ReadOnly Property HasAlerts As Boolean
            Get
                Return Alerts.Count > 0
            End Get
        End Property

        ''' <summary>The context's entity (depth 0) or one of its ancestors.</summary>
        Public Function GetTargetEntity(depth As Integer) As EntityBase
            Return New EntityCache().GetEntity(Args.EntityID, depth)
        End Function

        Public Function GetPrompt() As Services.Rules.ScriptPrompt
            Return Prompt
        End Function

        Public Function GetRedirect() As String
            Return Redirect
        End Function

        ''' <summary>Applies the changes the rules made to the entity.</summary>
        Public Sub Flush()
            If NewName IsNot Nothing Then GetTargetEntity(0).Name = NewName
        End Sub
    End Class

    Public Class RuleSet
        Public Property Id As Integer
        Public Property ScriptName As String
        Public Property EventName As String
        Public ReadOnly Property Actions As New List(Of XElement)

        Public Sub Execute(ctx As EntityContext)
            ctx.EventName = EventName
            For Each action In Actions
                Dim text = action.Value.Trim()
                Select Case action.Name.LocalName
                    Case "error" : ctx.Errors.Add(text)
                    Case "alert" : ctx.Alerts.Add(text)
                    Case "prompt" : ctx.Prompt = New Services.Rules.ScriptPrompt With {.Message = text, .Rollback = CBool(If(action.@rollback, "false"))}
                    Case "redirect" : ctx.Redirect = text
                    Case "value" : ctx.Values(action.@name) = text
                    Case "rename" : ctx.NewName = text
                    Case Else : Throw New InvalidOperationException("Unknown rule action: " & action.Name.LocalName)
                End Select
            Next
        End Sub
    End Class

    Public Class RuleSetCache
        Public Shared ReadOnly Property Instance As New RuleSetCache

        Public Function GetRuleSet(id As Integer) As RuleSet
            Dim rules = DataStore.All(Of RuleSet)().FirstOrDefault(Function(r) r.Id = id)
            If rules Is Nothing Then Throw New KeyNotFoundException(String.Format("Rule set {0} not found.", id))
            Return rules
        End Function
    End Class

    ''' <summary>The entity as it stood when made, to report what changed since.</summary>
    Public Class EntityState
        Private ReadOnly Entity As EntityBase
        Private ReadOnly Name As String

        Public Sub New(entity As EntityBase)
            Me.Entity = entity
            Name = entity.Name
        End Sub

        Public Function GetChanges() As Dictionary(Of String, Object)
            Dim changes As New Dictionary(Of String, Object)
            If Not String.Equals(Name, Entity.Name) Then changes(NameOf(Entity.Name)) = Entity.Name
            Return changes
        End Function
    End Class

End Namespace

Namespace ProspectDirector.Services.Rules

    Public Class ScriptPrompt
        Public Property Message As String
        Public Property Rollback As Boolean
    End Class

    Public Class ContextValueCollection : Inherits Dictionary(Of String, Object)
        Public Sub New(values As IDictionary(Of String, Object))
            MyBase.New(values)
        End Sub
    End Class

    Public Class ScriptErrors : Inherits List(Of String)
        Public Sub New(errors As IEnumerable(Of String))
            MyBase.New(errors)
        End Sub
    End Class

    Public Class ScriptAlerts : Inherits List(Of String)
        Public Sub New(alerts As IEnumerable(Of String))
            MyBase.New(alerts)
        End Sub
    End Class

    ''' <summary>What the rules answered, sent to the client as JSON.</summary>
    Public Class ScriptResponse
        Public Property EventName As String
        Public Property Context As ContextValueCollection
        Public Property Prompt As ScriptPrompt
        Public Property Redirect As String
        Public Property ScriptErrors As ScriptErrors
        Public Property ScriptAlerts As ScriptAlerts
        Public Property EntityChanges As Dictionary(Of String, Object)
    End Class

End Namespace
