Imports ServiceStack.ServiceInterface.Auth

''' <summary>
''' The API's one user: the administrator from the settings. The console sends the MD5 hash of the
''' password, which is compared with the stored hash.
''' </summary>
Public Class UsersRepository
    Implements IUserAuthRepository

    Public Function GetUserAuthByUserName(userNameOrEmail As String) As UserAuth Implements IUserAuthRepository.GetUserAuthByUserName
        If Not String.Equals(userNameOrEmail, Settings.Instance.AdminUser, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return New UserAuth With {.Id = 1, .UserName = Settings.Instance.AdminUser, .PasswordHash = Settings.Instance.AdminPasswordHash}
    End Function

    Public Function TryAuthenticate(userName As String, password As String, ByRef userAuth As UserAuth) As Boolean Implements IUserAuthRepository.TryAuthenticate
        userAuth = GetUserAuthByUserName(userName)
        Return userAuth IsNot Nothing AndAlso String.Equals(password, userAuth.PasswordHash, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
