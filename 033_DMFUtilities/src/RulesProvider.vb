<Flags>
Public Enum RulesProvider
    None = 0
    Personal = 1
    CEF = 2
    PEF = 4
    ''' <summary>
    ''' All is -1, every bit set, so HasFlag matches any provider.
    ''' </summary>
    All = -1
End Enum
