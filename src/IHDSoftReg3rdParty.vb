''' <summary>
''' Extra members for a third-party program, which keeps its settings in a file of its own.
''' </summary>
Public Interface IHDSoftReg3rdParty

    Property ExitCode As Integer
    Property ProgramName3rdParty As String

    Function CheckFromSettings(ByVal waitingPeriod As Integer, Optional ByVal ProgramName3rdParty As String = "") As Boolean
    Sub Save(FileName As String)

End Interface
