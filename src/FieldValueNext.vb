''' <summary>
''' Holds one name paired with one string value.
''' </summary>
Public Class FieldValueNext
    Public Name As String
    Public Value As String
End Class
