''' <summary>
''' Raised when a import/export mapping fails
''' </summary>
Public Class MappingException
    Inherits Jade.Core.CoreException

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' msg is a format string and args fill its placeholders, as in "Failed to get cell: {0}".
    ''' </summary>
    Public Sub New(ByVal msg As String, ByVal ParamArray args() As Object)
        MyBase.New(msg, args)
    End Sub

    Public Sub New(ByVal innerEx As Exception, ByVal msg As String, ByVal ParamArray args() As Object)
        MyBase.New(innerEx, msg, args)
    End Sub

End Class
