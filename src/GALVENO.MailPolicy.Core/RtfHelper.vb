' Appends or joins RTF content through RichTextBox selections. Placing the caret at the end of a
' box and assigning SelectedRtf inserts formatted text there.
Imports System.Windows.Forms

Public Class RtfHelper

    ''' <summary>
    ''' Selects the given range in the source, leaving that selection changed, and copies the
    ''' formatted range to the end of the destination.
    ''' </summary>
    Public Shared Sub AppendRtf(sourceRtf As RichTextBox, destRtf As RichTextBox, startIndex As Integer, length As Integer)

        '先复制相应的内容

        sourceRtf.DeselectAll()
        destRtf.DeselectAll()
        sourceRtf.SelectionStart = startIndex
        sourceRtf.SelectionLength = length
        destRtf.SelectionStart = destRtf.TextLength
        destRtf.SelectedRtf = sourceRtf.SelectedRtf
    End Sub

    Public Shared Sub AppendRtf(destRtf As RichTextBox, rtfString As String)
        destRtf.DeselectAll()
        destRtf.SelectionStart = destRtf.TextLength
        destRtf.SelectedRtf = rtfString
    End Sub


    Public Shared Function RtfConcat(rtfA As String, rtfB As String) As String
        ' A temporary box, disposed on return, appends rtfB after rtfA and returns the combined
        ' document.
        Using rtxt As New Windows.Forms.RichTextBox
            rtxt.Rtf = rtfA
            rtxt.SelectionStart = rtxt.TextLength
            rtxt.SelectedRtf = rtfB
            Return rtxt.Rtf
        End Using
    End Function

End Class
