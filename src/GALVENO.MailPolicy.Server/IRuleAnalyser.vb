' Decides from a start request whether message processing should be skipped.
Imports GALVENO.MailPolicy.Core

Public Interface IRuleAnalyser
    Function NeedSkipProcess(ByVal request As StartMessageProcessRequest) As Boolean
End Interface
