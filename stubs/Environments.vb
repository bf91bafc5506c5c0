'Stand-in for SellaVia.Environments of the maker's other library, which can't be had here.
'"Local" when the process runs at this machine, "Remote" in a remote login.
Public Module Environments

    Public Function GetTypeOfRuntimeEnvironment() As String
        Dim mstr_SessionName As String = Environment.GetEnvironmentVariable("SESSIONNAME")

        If Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("SSH_CONNECTION")) OrElse
           (Not String.IsNullOrEmpty(mstr_SessionName) AndAlso mstr_SessionName <> "Console") Then
            Return "Remote"
        End If
        Return "Local"
    End Function

End Module
