''' <summary>
''' Selects which second-factor protocol applies, with None as zero.
''' </summary>
Public Enum TwoFactorAuthProtocols
    None
    Authy
    Google
    Email
End Enum
