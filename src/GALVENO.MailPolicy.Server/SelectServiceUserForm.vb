' Dialog for choosing an account: either the system account, held as an empty user, or a domain
' user with a password. The OK button rewrites the user as DOMAIN\name and checks the credentials
' by asking Active Directory for the domain's Exchange servers.
Imports GALVENO.MailPolicy.Core

Public Class SelectServiceUserForm

    Public Property User() As String
        Get
            If rbSystem.Checked Then
                Return String.Empty
            End If
            Return tbUser.Text
        End Get
        Set(ByVal value As String)
            ' Null, empty, or any value ending in "\System" in any case, such as "NT
            ' AUTHORITY\SYSTEM", selects the system option and leaves the text box unchanged.
            If String.IsNullOrEmpty(value) OrElse value.EndsWith("\System", StringComparison.InvariantCultureIgnoreCase) Then
                rbSystem.Checked = True
            Else
                tbUser.Text = value
            End If
        End Set
    End Property

    Public Property Pass() As String
        Get
            Return tbPass.Text
        End Get
        Set(ByVal value As String)
            tbPass.Text = value
        End Set
    End Property

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Try
            If String.IsNullOrEmpty(User) Then
                Me.DialogResult = DialogResult.OK
                Return
            End If
            ' With no backslash, the name is taken as belonging to the current user's domain.
            Dim userDomain As String = Environment.UserDomainName
            Dim userName As String = User
            If User.Contains("\") Then
                ' Only the first two parts are used, so "A\b\c" gives domain "A" and name "b".
                Dim parts = User.Split(New String() {"\"}, StringSplitOptions.None)
                userDomain = parts(0)
                userName = parts(1)
            End If
            User = String.Format("{0}\{1}", userDomain, userName)

            ' Fetching the Exchange servers acts as the credential test; any exception shows "Bad
            ' credentials" and leaves DialogResult unset.
            Dim _adController As ActiveDirectory.ADController = ActiveDirectory.ADController.GetAdController(userDomain, userName, Pass, Nothing)
            _adController.GetDomainExchangeServers()
            Me.DialogResult = DialogResult.OK
        Catch ex As Exception
            MessageBox.Show("Bad credentials", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Clicking the user box switches the choice to a named user.
    ''' </summary>
    Private Sub tbUser_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tbUser.Click
        rbUser.Checked = True
    End Sub
End Class
