Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Unpacks a downloaded update archive.
''' </summary>
Public Class ZipHelper
    Public Shared Sub UnZip(zipFile As String, password As String, targetDirectory As String, keepZipFile As Boolean)
        Dim zip As New FastZip With {.Password = If(String.IsNullOrEmpty(password), Nothing, password)}
        zip.ExtractZip(zipFile, targetDirectory, Nothing)
        If Not keepZipFile Then IO.File.Delete(zipFile)
    End Sub
End Class

''' <summary>
''' The sevZIP library the older update path (IUpdate.Zip_Unzip, not called) unpacked with; Windows only.
''' </summary>
Module modSevZip
    Declare Function sevZIP_SetLanguage Lib "sevZIP.dll" (ByVal language As Integer) As Integer
    Declare Function sevZIP_CheckZipFile Lib "sevZIP.dll" (ByVal zipFile As String, ByVal filters As String) As Integer
    Declare Function sevZIP_UnzipEx Lib "sevZIP.dll" (ByVal zipFile As String, ByVal targetDir As String, ByVal filters As String, ByVal check As Integer, ByVal password As String, ByVal mode As Integer, ByVal hwnd As Integer) As Integer
End Module
