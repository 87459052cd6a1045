Namespace Bobcat_Tag_Initialization
''' <summary>
''' Format strings of the error lines clsDBManager logs.
''' </summary>
Friend NotInheritable Class clsValidation

    ' A failed table create: {0} is the exception.
    Public Const BA_abcdefg As String = "Unable to create the database table: {0}"
    ' Follows a class name: {0} ER_abcdefg, {1} the method, {2} the error message, {3} ST_abcdefg and the exception.
    Public Const BE_abcdefg As String = ".{1} {0}: {2}{3}"
    Public Const ER_abcdefg As String = "Error"
    Public Const ST_abcdefg As String = vbCrLf & "Stack Trace: "

End Class
End Namespace
