Imports Impex.Services
Imports Impex.Services.Manage
Imports Jade.Server.Services
Imports Jade.Server.Services.Tasks
Imports Jade.Services
Imports Jade.Services.Tasks
Imports ProspectDirector.Core

''' <summary>
''' Does the host's part: loads the platform data file, opens the plug-in's services, then serves
''' one request a line from standard input ("Operation {json argument}") and prints each reply as
''' one JSON line, followed by the final status of a task that the reply holds.
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 2 when the argument count is wrong and 0 once standard input ends. The platform data
    ''' is loaded first, then the services of the ImpexServer assembly are opened by name, so both
    ''' clients below can reach a service instance before any request is served.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: ImpexHost <platform data file>")
            Return 2
        End If
        PlatformData.Load(args(0))
        ServiceHost.Open(Assembly.Load("ImpexServer"))

        Dim workbook As New WorkbookServiceClient()
        Dim manage As New ServiceClient(Of IManageService)()
        Dim line = Console.ReadLine()
        ' ReadLine gives Nothing only at the end of input, which ends the loop. Blank lines are
        ' skipped, and every other line is trimmed before it is served.
        While line IsNot Nothing
            If line.Trim().Length > 0 Then Serve(line.Trim(), workbook, manage)
            line = Console.ReadLine()
        End While
        Return 0
    End Function

    Private Sub Serve(line As String, workbook As WorkbookServiceClient, manage As ServiceClient(Of IManageService))
        ' The first space splits the operation name from its JSON argument. For example,
        ' "GetWorkbook {"EntityID":5}" gives the name "GetWorkbook". A line with no space gives a
        ' Nothing argument, which Arguments reads as "null".
        Dim space = line.IndexOf(" "c)
        Dim name = If(space < 0, line, line.Substring(0, space))
        Dim argument = If(space < 0, Nothing, line.Substring(space + 1))
        Try
            Dim reply As Object
            ' The workbook contract is looked up before the manage contract, so a name that both
            ' declare always goes to the workbook client. Manage operations run on the opened
            ' service that ServiceClient hands over.
            Dim operation = GetType(IWorkbookService).GetMethod(name)
            If operation IsNot Nothing Then
                reply = operation.Invoke(workbook, Arguments(operation, argument))
            Else
                operation = GetType(IManageService).GetMethod(name)
                If operation Is Nothing Then Throw New ArgumentException("Unknown operation: " & name)
                reply = manage.Invoke(Function(service) operation.Invoke(service, Arguments(operation, argument)))
            End If
            Print(reply)
            ' A reply whose Data property holds a TaskDTO prints a second line: the task's final
            ' status after ServiceTask.Wait polls it to completion.
            Dim task = TryCast(reply.GetType().GetProperty("Data")?.GetValue(reply), TaskDTO)
            If task IsNot Nothing Then Print(ServiceTask.Wait(task.ID))
        Catch ex As Exception
            ' Invoke wraps a service's exception in TargetInvocationException, so the inner one is
            ' reported. A failure that is not a ServiceException prints a null Code and null Tags.
            Dim failure = If(TypeOf ex Is TargetInvocationException, ex.InnerException, ex)
            Dim serviceError = TryCast(failure, ServiceException)
            Print(New With {.Code = serviceError?.Code, .Message = failure.Message, .Tags = serviceError?.Tags})
        End Try
    End Sub

    Private Function Arguments(operation As MethodInfo, json As String) As Object()
        ' Every parameter is deserialized from the same JSON text, so a one-parameter operation
        ' takes the whole argument as its request object.
        Return operation.GetParameters().Select(Function(p) JsonSerializer.Deserialize(If(json, "null"), p.ParameterType)).ToArray()
    End Function

    Private Sub Print(value As Object)
        ' Serializing by the runtime type writes every property of anonymous error objects and of
        ' generic replies.
        Console.WriteLine(JsonSerializer.Serialize(value, value.GetType()))
    End Sub

End Module
