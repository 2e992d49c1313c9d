Imports System.Diagnostics.CodeAnalysis
Imports System.Text

''' <summary>
''' Resolves charset names and code pages to .NET encodings, checking a local alias table before
''' the framework.
''' </summary>
Public Class EncodingUtils
  ''' <summary>
  ''' Private so the class cannot be instantiated; all members are shared.
  ''' </summary>
  Private Sub New()

  End Sub

#Region " Private "

  ''' <summary>
  ''' Lookup is case-sensitive, since no comparer is given; other spellings fall through to
  ''' Encoding.GetEncoding. Entries are built once, when the type initializes.
  ''' </summary>
  Private Shared _encodingAliases As New Dictionary(Of String, Encoding) From {{"cp-850", Encoding.GetEncoding(850)},
                                                                                                                {"CP870", Encoding.GetEncoding("IBM870")},
                                                                                                                {"csIBM870", Encoding.GetEncoding("IBM870")},
                                                                                                                {"ebcdic-cp-roece", Encoding.GetEncoding("IBM870")},
                                                                                                                {"ebcdic-cp-yu", Encoding.GetEncoding("IBM870")}}

#End Region

#Region " Methods "

  ''' <summary>
  '''   Returns Encoding by charset.
  '''   Uses the alias table for known charset aliases, otherwise
  '''   .Net <see cref="Encoding.GetEncoding(string)"/>.
  ''' </summary>
  ''' <param name="charset"></param>
  ''' <returns></returns>
  ''' <exception cref="ArgumentException">Throw in case of encoding not found</exception>
  Public Shared Function GetEncoding(charset As String) As Encoding
    Dim result As Encoding = Nothing
    ' A null charset makes TryGetValue throw ArgumentNullException.
    If Not _encodingAliases.TryGetValue(charset, result) Then
      ' An unknown name throws ArgumentException; no fallback encoding is returned.
      result = Encoding.GetEncoding(charset)
    End If

    Return result
  End Function

  ''' <summary>
  '''   Returns Encoding by codepage.
  '''   CodePage to Encoding converson
  ''' </summary>
  ''' <param name="codepage"></param>
  ''' <returns></returns>
  ''' <exception cref="ArgumentException">Throw in case of encoding not found</exception>
  Public Shared Function GetEncoding(codepage As Integer) As Encoding
    Return Encoding.GetEncoding(codepage)
  End Function

#End Region
End Class
