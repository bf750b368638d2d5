<Flags>
Public Enum RulesProvider
    None = 0
    Personal = 1
    CEF = 2
    PEF = 4
    Outlook = 8
    ''' <summary>
    ''' Other names the filing code uses: personal rules (bit 1) and corporate email filing (bit 2),
    ''' whose filing tags save on send replaces in the conversation topic.
    ''' </summary>
    PersonalRules = Personal
    SaveOnSend = CEF
    Corporate = CEF
    CorporateRules = CEF
    CorporateEmailFiling = CEF
    CollaborativeEmailingFramework = CEF
    ''' <summary>
    ''' All is -1, every bit set, so HasFlag matches any provider.
    ''' </summary>
    All = -1
End Enum
