Imports GALVENO.MailPolicy.Core.Logging

Namespace Exchange
    ''' <summary>
    ''' Internal addresses are those of the SMTP domains in Exchange's e-mail address policies.
    ''' </summary>
    Public Class ExchangeInternalMailsProvider
        Implements IInternalMailsProvider

        Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("Exchange")
        Private _masks As List(Of String)

        ''' <summary>
        ''' One mask per SMTP template, e.g. "SMTP:%g.%s@corp.example" gives "*@corp.example". Read
        ''' once; a failed read gives an empty list and is tried again on the next call.
        ''' </summary>
        Public Function GetInternalMailMasks() As List(Of String) Implements IInternalMailsProvider.GetInternalMailMasks
            If _masks IsNot Nothing Then Return _masks
            Dim masks As New List(Of String)
            Try
                For Each policy In Powershell.GetEmailAddressPolicy()
                    For Each name In {"EnabledEmailAddressTemplates", "EnabledPrimarySMTPAddressTemplate"}
                        Dim value = policy.Properties(name)?.Value
                        Dim templates As IEnumerable = If(TypeOf value Is IEnumerable AndAlso TypeOf value IsNot String, CType(value, IEnumerable), {value})
                        For Each template In templates
                            Dim text = Convert.ToString(template)
                            If text.StartsWith("smtp:", StringComparison.OrdinalIgnoreCase) AndAlso text.Contains("@") Then
                                Dim mask = "*" & text.Substring(text.LastIndexOf("@"c))
                                If Not masks.Contains(mask, StringComparer.OrdinalIgnoreCase) Then masks.Add(mask)
                            End If
                        Next
                    Next
                Next
                _masks = masks
                Log.Debug("Internal mail masks: {0}", String.Join(", ", masks))
            Catch ex As Exception
                Log.Warn(ex, "Failed to read the e-mail address policies")
            End Try
            Return masks
        End Function
    End Class
End Namespace
