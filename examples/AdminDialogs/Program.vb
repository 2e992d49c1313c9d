' Opens one of the admin console's dialogs that no control of its main window opens, inside the console's application: the console starts as usual and, once its main window is up, frmConfigure_EWS or frm_Proxy is shown in the main window's configuration panel (as frmConfigure_EWS shows the proxy screen) and IUpdate as a dialog over it.
Imports System.Windows.Forms
Imports GALVENO.MailPolicy.AdministrationConsole

Public Module Program
    Private dialog As String

    ''' <summary>
    ''' AdminDialogs.exe ews|proxy|update
    ''' </summary>
    <STAThread>
    Public Function Main(args As String()) As Integer
        dialog = args.FirstOrDefault()
        If Not {"ews", "proxy", "update"}.Contains(dialog) Then
            Console.Error.WriteLine("AdminDialogs.exe ews|proxy|update")
            Return 2
        End If
        AddHandler Application.Idle, AddressOf OpenDialog
        GetType(IUpdate).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
        Return 0
    End Function

    Private Sub OpenDialog(sender As Object, e As EventArgs)
        Dim main = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MainForm" AndAlso f.Visible)
        If main Is Nothing Then Return
        RemoveHandler Application.Idle, AddressOf OpenDialog
        Select Case dialog
            Case "ews" : CallByName(main, "ShowConfigFormInPanel", CallType.Method, New frmConfigure_EWS())
            Case "proxy" : CallByName(main, "ShowConfigFormInPanel", CallType.Method, New frm_Proxy())
            Case "update" : Call New IUpdate().ShowDialog(main)
        End Select
    End Sub
End Module
