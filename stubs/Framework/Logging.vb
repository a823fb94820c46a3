' Stand-in for the application framework's logging: every logger writes to standard error.
Namespace Jade.Logging

    Public Interface ILog
        ReadOnly Property IsDebugEnabled As Boolean
        Sub Debug(message As Object)
        Sub DebugFormat(format As String, ParamArray args() As Object)
        Sub [Error](message As Object, ex As Exception)
        Sub ErrorFormat(format As String, ParamArray args() As Object)
        Sub WarnFormat(format As String, ParamArray args() As Object)
    End Interface

    Public NotInheritable Class LogManager

        ''' <summary>Debug output is off unless the host turns it on.</summary>
        Public Shared Property DebugEnabled As Boolean

        Public Shared Function GetLogger(type As Type) As ILog
            Return New ConsoleLog(type.Name)
        End Function

        Private NotInheritable Class ConsoleLog : Implements ILog
            Private ReadOnly Name As String

            Friend Sub New(name As String)
                Me.Name = name
            End Sub

            Public ReadOnly Property IsDebugEnabled As Boolean Implements ILog.IsDebugEnabled
                Get
                    Return DebugEnabled
                End Get
            End Property

            Private Sub Write(level As String, text As String)
                Console.Error.WriteLine("{0} {1}: {2}", level, Name, text)
            End Sub

            Public Sub Debug(message As Object) Implements ILog.Debug
                If DebugEnabled Then Write("DEBUG", CStr(message))
            End Sub

            Public Sub DebugFormat(format As String, ParamArray args() As Object) Implements ILog.DebugFormat
                If DebugEnabled Then Write("DEBUG", String.Format(format, args))
            End Sub

            Public Sub [Error](message As Object, ex As Exception) Implements ILog.Error
                Write("ERROR", String.Format("{0} {1}", message, ex?.Message))
            End Sub

            Public Sub ErrorFormat(format As String, ParamArray args() As Object) Implements ILog.ErrorFormat
                Write("ERROR", String.Format(format, args))
            End Sub

            Public Sub WarnFormat(format As String, ParamArray args() As Object) Implements ILog.WarnFormat
                Write("WARN", String.Format(format, args))
            End Sub
        End Class

    End Class

End Namespace
