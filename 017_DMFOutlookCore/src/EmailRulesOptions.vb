''' <summary>
''' Values are explicit. A default of 0 means Incoming, not None.
''' </summary>
Public Enum EmailRulesOptions
    Incoming = 0
    Outgoing = 1
    None = 2
End Enum
