' Stand-in for the application framework's service layer: replies, service errors, and an
' in-process host and client for a plug-in's service contracts.
Imports Jade.Core

Namespace Jade.Services

    Public Class ServiceResponse
        Public Shared ReadOnly Property OK As New ServiceResponse()
    End Class

    Public Class ServiceResponse(Of T) : Inherits ServiceResponse
        Public Property Data As T

        Public Sub New()
        End Sub

        Public Sub New(data As T)
            Me.Data = data
        End Sub
    End Class

    ''' <summary>The framework's own error codes, apart from each contract's.</summary>
    Public Enum ServiceErrors
        InvalidInput = 400
        RecordNotFound = 404
    End Enum

    Public Class ServiceException : Inherits Exception
        Public ReadOnly Property Code As Integer
        Public ReadOnly Property Tags As New Dictionary(Of String, Object)

        Public Sub New(code As Integer, msg As String, ParamArray args() As Object)
            MyBase.New(CoreException.FormatMessage(msg, args))
            Me.Code = code
        End Sub

        Public Function AddTag(name As String, value As Object) As ServiceException
            Tags(name) = value
            Return Me
        End Function
    End Class

    ''' <summary>Calls the service that the host keeps for contract T, in process.</summary>
    Public Class ServiceClient(Of T)
        Public Function Invoke(Of R)(operation As Func(Of T, R)) As R
            Return operation(DirectCast(Global.Jade.Server.Services.ServiceHost.GetService(GetType(T)), T))
        End Function
    End Class

End Namespace

Namespace Jade.Server.Services

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class ServiceOperationAttribute : Inherits Attribute
    End Class

    ''' <summary>The base of a plug-in's service: TService implements the contract TContract.</summary>
    Public MustInherit Class ServiceHost(Of TContract, TService)
    End Class

    ''' <summary>Opens a plug-in's services and keeps one instance per contract.</summary>
    Public NotInheritable Class ServiceHost
        Private Shared ReadOnly Services As New Dictionary(Of Type, Object)

        Public Shared Sub Open(plugin As Assembly)
            For Each type In plugin.GetTypes()
                Dim base = type.BaseType
                If type.IsAbstract OrElse base Is Nothing OrElse Not base.IsGenericType Then Continue For
                If base.GetGenericTypeDefinition() IsNot GetType(ServiceHost(Of ,)) Then Continue For
                SyncLock Services
                    Services(base.GetGenericArguments()(0)) = Activator.CreateInstance(type, nonPublic:=True)
                End SyncLock
            Next
        End Sub

        Public Shared Function GetService(contract As Type) As Object
            SyncLock Services
                Dim service As Object = Nothing
                If Services.TryGetValue(contract, service) Then Return service
            End SyncLock
            Throw New InvalidOperationException("No service is open for " & contract.Name & ".")
        End Function
    End Class

End Namespace
