Namespace Bobcat_Tag_Initialization
''' <summary>
''' Format strings of the error lines clsDBManager logs.
''' </summary>
Friend NotInheritable Class clsValidation

    ' A failed table create: {0} is the exception.
    Public Const TableCreateError As String = "Unable to create the database table: {0}"
    ' Follows a class name: {0} ErrorLabel, {1} the method, {2} the error message, {3} StackTraceLabel and the exception.
    Public Const ErrorLineFormat As String = ".{1} {0}: {2}{3}"
    Public Const ErrorLabel As String = "Error"
    Public Const StackTraceLabel As String = vbCrLf & "Stack Trace: "

End Class
End Namespace
