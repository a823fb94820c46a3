' Stand-in for the application framework's core: exceptions, enum parsing and embedded resources.
Namespace Jade.Core

    ''' <summary>An exception whose message is formatted from its arguments.</summary>
    Public Class CoreException : Inherits Exception

        Protected Sub New()
        End Sub

        Public Sub New(msg As String, ParamArray args() As Object)
            MyBase.New(FormatMessage(msg, args))
        End Sub

        Public Sub New(innerEx As Exception, msg As String, ParamArray args() As Object)
            MyBase.New(FormatMessage(msg, args), innerEx)
        End Sub

        ''' <summary>Text without arguments is taken as it is, braces included.</summary>
        Public Shared Function FormatMessage(msg As String, args() As Object) As String
            If args Is Nothing OrElse args.Length = 0 Then Return msg
            Return String.Format(msg, args)
        End Function

    End Class

End Namespace

Namespace Jade.Core.Extensions

    Public Module StringExtensions

        <Extension()>
        Public Function ToEnum(Of T As Structure)(value As String, ignoreCase As Boolean) As T
            Return [Enum].Parse(Of T)(value.Trim(), ignoreCase)
        End Function

    End Module

End Namespace

Namespace Jade.Core.Internals

    Public NotInheritable Class ResourceLoader

        ''' <summary>The resource embedded beside the given type, named after its namespace.</summary>
        Public Shared Function GetStream(type As Type, name As String) As Stream
            Dim stream = type.Assembly.GetManifestResourceStream(type.Namespace & "." & name)
            If stream Is Nothing Then Throw New FileNotFoundException("Resource not found: " & name)
            Return stream
        End Function

    End Class

End Namespace
