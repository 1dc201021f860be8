' Codes of a previous telematic submission, as the services report them: TA a first
' submission, SE / SI a substitution.
Public Enum eCodiciTipologieInvio
    TA = 0
    SE = 1
    SI = 2
End Enum
