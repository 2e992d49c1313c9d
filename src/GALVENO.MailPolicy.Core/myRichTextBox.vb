Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class myRichTextBox
    Inherits RichTextBox

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function LoadLibrary(ByVal lpFileName As String) As IntPtr
    End Function

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams
            cp = MyBase.CreateParams
            ' If msftedit.dll loads, the window is created with the newer RICHEDIT50W class;
            ' otherwise, and where there is no kernel32 (Mono on Linux), the base class name stays.
            Try
                If LoadLibrary("msftedit.dll") <> IntPtr.Zero Then
                    cp.ClassName = "RICHEDIT50W"
                End If
            Catch ex As Exception
            End Try
            Return cp
        End Get
    End Property

End Class
