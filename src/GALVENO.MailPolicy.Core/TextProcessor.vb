' Ordinal string-search helpers, plus a word filter test that either matches on any listed word or
' sums word scores against a threshold.
Imports GALVENO.MailPolicy.Core.Filters

Public Class TextProcessor
       Private Sub New()
       End Sub
       ''' <summary>
       ''' ignoreCase selects OrdinalIgnoreCase, otherwise a plain ordinal search, so culture never
       ''' affects the result.
       ''' </summary>
       Public Shared Function IndexOf(ByVal source As String, ByVal textToSearch As String, Optional ByVal startIndex As Integer = 0, Optional ByVal ignoreCase As Boolean = False) As Integer
           Return source.IndexOf(textToSearch, startIndex, IIf(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal))
       End Function
	Public Shared Function Contains(ByVal source As String, ByVal textToSearch As String, Optional ByVal ignoreCase As Boolean = False) As Boolean
		Return IndexOf(source, textToSearch, 0, ignoreCase) >= 0
       End Function


       ''' <summary>
       ''' With scoring off, the first occurrence of any item returns True. With scoring on, each
       ''' occurrence adds the item's Score, counted only once unless MultipleCount is set. The
       ''' search resumes one character later, so overlaps count: "aa" in "aaa" scores twice. The
       ''' total is then compared with WordScore, inclusive.
       ''' </summary>
       Public Shared Function WordFilterMatch(ByVal source As String, ByVal wordFilter As WordFilter) As Boolean
           Dim score As Integer = 0
           For Each item In wordFilter.Items
               Dim index = IndexOf(source, item.Word, 0, Not item.CaseSensitive)
               While index >= 0
                   If Not wordFilter.WordScoreEnabled Then
                       Return True
                   End If
				score += item.Score
                   If Not item.MultipleCount Or index >= source.Length - 1 Then
                       Exit While
                   End If
                   index = IndexOf(source, item.Word, index + 1, Not item.CaseSensitive)
               End While
           Next
           If wordFilter.WordScoreEnabled AndAlso score >= wordFilter.WordScore Then
               Return True
           End If
           Return False
       End Function

   End Class
