''' <summary>
''' Groups the username, password and agent string used for a QRZ login.
''' </summary>
Public Class QrzCredentials
    Public Property Username As String
    Public Property Password As String
    Public Property Agent As String
End Class
