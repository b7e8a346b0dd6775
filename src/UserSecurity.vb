''' <summary>
''' Holds the in-memory table of users and business units that the security aspect reads; Users
''' stays Nothing until PopulateUserSecurity replaces it with a new list of two fixed entries.
''' </summary>
Public Class UserSecurity

    Public Shared Users As List(Of UserSecurityInfo)

    Public Shared Sub PopulateUserSecurity()
        Users = New List(Of UserSecurityInfo)

        Users.Add(New UserSecurityInfo With {.UserName = "Tom.Talker", .BusinessUnit = "Sales"})
        Users.Add(New UserSecurityInfo With {.UserName = "Allan.Accountant", .BusinessUnit = "Accounting"})
    End Sub

End Class

Public Class UserSecurityInfo
    Public Property UserName As String
    Public Property BusinessUnit As String
End Class
