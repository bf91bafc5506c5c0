'Example.exe <ProgramID> [AnswerKey]: checks the licence of a program as a program that uses the library does.
Module Example

    Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            Console.WriteLine("Example.exe <ProgramID> [AnswerKey]")
            Return
        End If

        Dim mobj_SoftReg As New SoftwareRegistration With {.ProgramID = args(0)}
        ' Loads the stored state before any key is checked. The tests show that a request key not
        ' seen before is granted a demo here and the settings file is written.
        mobj_SoftReg.CheckFromSettings()

        ' AndAlso keeps args(1) from being read when only the program ID is given. A key is saved
        ' only when Check accepts it.
        If args.Length > 1 AndAlso mobj_SoftReg.Check(args(1)) Then
            mobj_SoftReg.Save()
        End If

        Console.WriteLine("Requestkey: {0}", mobj_SoftReg.Requestkey)
        Console.WriteLine("IsOk: {0}", mobj_SoftReg.IsOk)
        Console.WriteLine("IsKeysOk: {0}", mobj_SoftReg.IsKeysOk)
        Console.WriteLine("IsDateOk: {0}", mobj_SoftReg.IsDateOk)
        Console.WriteLine("IsDemoVersion: {0}", mobj_SoftReg.IsDemoVersion)
        Console.WriteLine("RemainingTerm: {0}", mobj_SoftReg.RemainingTerm)
        ' The d format prints the date alone, in the current culture's short date pattern.
        Console.WriteLine("ExpirationDate: {0:d}", mobj_SoftReg.ExpirationDate)
        Console.WriteLine("IsAutomaticActivationAllowed: {0}", mobj_SoftReg.IsAutomaticActivationAllowed)
    End Sub

End Module
