''' <summary>
''' Contract of a licence check. A program sets ProgramID, then checks an answer key (or a general
''' key) against the request key, or checks from the stored settings. It saves an accepted key and
''' reads the validity, demo and remaining-term properties.
''' </summary>
Public Interface IHDSoftReg

    ReadOnly Property IsDemoVersion As Boolean
    Property Answerkey As String
    ReadOnly Property ExpirationDate As Date
    Property GeneralKey As String
    ReadOnly Property IsOk As Boolean
    ReadOnly Property IsAutomaticActivationAllowed As Boolean
    ReadOnly Property IsKeysOk As Boolean
    ReadOnly Property IsDateOk As Boolean
    Property ProgramID As String
    ReadOnly Property RemainingTerm As Integer
    ReadOnly Property Requestkey As String

    Function Check() As Boolean
    Function Check(answerKey As String) As Boolean
    Function Check(requestKey As String, answerKey As String) As Boolean
    Function CheckFromSettings() As Boolean
    Function CheckFromSettings(ByVal waitingPeriod As Integer) As Boolean
    Sub Save()

End Interface
