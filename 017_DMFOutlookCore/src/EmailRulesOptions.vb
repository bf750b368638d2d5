''' <summary>
''' Values are explicit. A default of 0 means Incoming, not None.
''' </summary>
Public Enum EmailRulesOptions
    Incoming = 0
    Outgoing = 1
    None = 2
    ''' <summary>Mails dropped on a location in the tree (024): moved there, no rules run.</summary>
    Move = 3
    ''' <summary>Rules filing (016 EmailFilingJob): incoming / outgoing rules run when CEF or PEF find the mail.</summary>
    CallRulesIfFoundInCEFAndPEF = 4
    CallOutgoingRulesIfFoundInCEFAndPEF = 5
End Enum
