''' <summary>
''' Holds a database operation's outcome as strings: error code, message, id and extra text. The
''' parameterless constructor starts at code "1" with an internal-error message until overwritten.
''' </summary>
Public Class DbResultNext
    Public ErrorCode As String
    Public Msg As String
    Public Id As String
    Public Extra As String = ""

    Public Sub New()
        ErrorCode = "1"
        Id = ""
        Msg = "Internal error."
    End Sub

    Public Sub New(ByVal _errorCode As String, _msg As String, _id As String)
        ErrorCode = _errorCode
        Msg = _msg
        Id = _id
    End Sub


    Public Sub SetError(ByVal ErrorCodeValue As String, ByVal MsgValue As String, ByVal IdValue As String)
        ErrorCode = ErrorCodeValue
        Msg = MsgValue
        Id = IdValue
    End Sub
End Class
