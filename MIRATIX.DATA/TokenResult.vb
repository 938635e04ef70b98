''' <summary>
''' OAuth token reply of the GRE API.
''' </summary>
Public Class TokenResult
    Public Property access_token As String
    Public Property token_type As String
    Public Property expires_in As Integer
End Class
