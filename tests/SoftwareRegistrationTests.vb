'Settings files go to a temporary folder (XDG_CONFIG_HOME is Mono's application data folder);
'SSH_CONNECTION and SESSIONNAME are cleared, so that the tests run as at this machine.
Public Class SoftwareRegistrationTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own random settings
    ''' folder.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Values from before the test, restored in Dispose. A variable that was unset is held as
    ''' Nothing, and setting Nothing removes it again.
    ''' </summary>
    Private ReadOnly _Environment As New Dictionary(Of String, String)

    Public Sub New()
        For Each mstr_Name As String In {"XDG_CONFIG_HOME", "SSH_CONNECTION", "SESSIONNAME"}
            _Environment(mstr_Name) = Environment.GetEnvironmentVariable(mstr_Name)
            ' Clearing SSH_CONNECTION and SESSIONNAME makes GetTypeOfRuntimeEnvironment return
            ' Local.
            Environment.SetEnvironmentVariable(mstr_Name, Nothing)
        Next
        ' Set after the loop, so that the original value, not the temporary folder, is the one
        ' saved. On Mono, Setting.Load then builds its path under this folder.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each mkvp_Variable In _Environment
            Environment.SetEnvironmentVariable(mkvp_Variable.Key, mkvp_Variable.Value)
        Next
        ' The recursive delete removes the SellaVia folder together with its XML files.
        If Directory.Exists(_Folder) Then Directory.Delete(_Folder, True)
    End Sub

    Private Function SettingsFile(ByVal programName As String) As String
        ' Mirrors the path Setting.Load builds once the application data folder is _Folder.
        Return Path.Combine(_Folder, "SellaVia", programName & ".xml")
    End Function

    Private Shared Function NewRegistration(ByVal programID As String) As SoftwareRegistration
        Return New SoftwareRegistration With {.ProgramID = programID}
    End Function

    Private Shared Function AnswerKeyFor(ByVal reg As SoftwareRegistration, ByVal days As Integer) As String
        ' An answer key for the registration's own request key, expiring the given number of days
        ' from today. Negative days give an expired key.
        Return reg.GetAnswerKeyForeign(reg.Requestkey, Date.Today.AddDays(days))
    End Function

    <Fact>
    Public Sub RequestKeyHoldsDriveSerialAndProgramID()
        Dim reg = NewRegistration("A1B")

        ' Layout: two groups of four hex digits, the program ID and one check character, e.g.
        ' 1A2B-3C4D-A1BX.
        Assert.Matches("^[0-9A-F]{4}-[0-9A-F]{4}-A1B[0-9A-Z]$", reg.Requestkey)
        Assert.Equal("A1B", reg.ProgrammIDAusRequestKey(reg.Requestkey))
    End Sub

    <Fact>
    Public Sub CheckAnswerKeyOfThisRequestKey()
        Dim reg = NewRegistration("A1B")

        Assert.True(reg.Check(AnswerKeyFor(reg, 30)))
        Assert.False(reg.IsDemoVersion)
        ' An expiry 30 days ahead is expected to report 29 remaining days.
        Assert.Equal(29, reg.RemainingTerm)
        Assert.Equal(Date.Today.AddDays(30), reg.ExpirationDate)
    End Sub

    <Fact>
    Public Sub CheckDemoExpiredForeignAndEmptyKeys()
        Dim reg = NewRegistration("A1B")

        ' A DEMO prefix before a valid key still passes, but marks the version as demo.
        Assert.True(reg.Check("DEMO" & AnswerKeyFor(reg, 10)))
        Assert.True(reg.IsDemoVersion)

        ' An expired key keeps IsKeysOk set and fails only IsDateOk, so the two flags tell the
        ' failures apart.
        Assert.False(reg.Check(AnswerKeyFor(reg, -1)))
        Assert.True(reg.IsKeysOk)
        Assert.False(reg.IsDateOk)

        ' An answer key made for another program ID's request key fails the key check.
        Assert.False(reg.Check(AnswerKeyFor(NewRegistration("C2D"), 30)))
        Assert.False(reg.IsKeysOk)

        Assert.False(reg.Check(""))
    End Sub

    <Fact>
    Public Sub CheckTakesTheRequestKeyItIsGiven()
        Dim keys = NewRegistration("A1B")
        Dim other = NewRegistration("C2D")
        Dim reg = NewRegistration("A1B")

        ' The two-argument Check uses the request key it is given, not reg's own.
        Assert.True(reg.Check(keys.Requestkey, AnswerKeyFor(keys, 30)))
        Assert.False(reg.Check(other.Requestkey, AnswerKeyFor(other, 30)))
        Assert.False(reg.IsKeysOk)

        reg.GeneralKey = "SECRET"
        ' The general key is accepted whatever request key is passed.
        Assert.True(reg.Check(keys.Requestkey, "SECRET"))
    End Sub

    <Fact>
    Public Sub VerifyRegKeyFlags()
        Dim reg = NewRegistration("A1B")
        Dim mstr_Requestkey As String = reg.Requestkey
        Dim mstr_Answerkey As String = AnswerKeyFor(reg, 30)
        ' Keeps the first eight characters and swaps the last for one that differs from it.
        ' Verification thus gets past the length test and stops at the check character.
        Dim mstr_WrongPruefzeichen As String = mstr_Answerkey.Substring(0, 8) & If(mstr_Answerkey.EndsWith("0"), "1", "0")
        ' A request key for another drive serial. Its check character is computed the same way,
        ' over the key without dashes.
        Dim mstr_OtherDrive As String = "1234-5678-A1B" & reg.Pruefzeichen_Code("12345678A1B")

        Assert.Equal(SoftwareRegistration.RegKeyVerifikation.RegKey_OK, reg.VerifyRegKey(mstr_Requestkey, mstr_Answerkey))
        Assert.Equal(SoftwareRegistration.RegKeyVerifikation.RegKey_Falsche_Länge, reg.VerifyRegKey(mstr_Requestkey, mstr_Answerkey & "0"))
        Assert.Equal(SoftwareRegistration.RegKeyVerifikation.Regkey_Falsches_Prüfzeichen, reg.VerifyRegKey(mstr_Requestkey, mstr_WrongPruefzeichen))
        Assert.Equal(SoftwareRegistration.RegKeyVerifikation.RegKey_Falsche_Prüfsumme, reg.VerifyRegKey(mstr_Requestkey, AnswerKeyFor(NewRegistration("C2D"), 30)))
        ' Ensures the drive case below is exercised even if this machine's serial matched
        ' 1234-5678.
        Assert.NotEqual(mstr_OtherDrive.Substring(0, 9), mstr_Requestkey.Substring(0, 9))
        ' A well-formed pair from another drive is rejected for the drive, not for its checksum.
        Assert.Equal(SoftwareRegistration.RegKeyVerifikation.RegKey_Nicht_für_dieses_Laufwerk, reg.VerifyRegKey(mstr_OtherDrive, reg.GetAnswerKeyForeign(mstr_OtherDrive, Date.Today.AddDays(30))))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub GeneralKeyPlainOrAsMD5(ByVal asMD5 As Boolean)
        Dim reg = NewRegistration("A1B")
        ' The general key is either plain text or the upper-case hex MD5 of its ASCII bytes. Check
        ' must accept SECRET in both forms.
        reg.GeneralKey = If(asMD5, BitConverter.ToString(MD5.Create().ComputeHash(Encoding.ASCII.GetBytes("SECRET"))).Replace("-", ""), "SECRET")

        Assert.True(reg.Check("SECRET"))
        ' A general key is expected to grant a 365-day term.
        Assert.Equal(365, reg.RemainingTerm)
        Assert.False(reg.Check("OTHER"))
    End Sub

    <Fact>
    Public Sub NewRequestKeyGetsDemoForWaitingPeriodOnce()
        ' The first CheckFromSettings for an unknown request key succeeds and writes SoftReg.xml.
        Assert.True(NewRegistration("A1B").CheckFromSettings())
        Assert.True(File.Exists(SettingsFile("SoftReg")))

        Dim reg = NewRegistration("A1B")
        ' The demo is granted once. A later call with a longer waiting period keeps the earlier
        ' term, expected here as 3 days.
        Assert.True(reg.CheckFromSettings(10))
        Assert.True(reg.IsDemoVersion)
        Assert.Equal(3, reg.RemainingTerm)
    End Sub

    'A full key, and an expired DEMO key, which is not renewed
    <Theory>
    <InlineData("", 30, True)>
    <InlineData("DEMO", -1, False)>
    Public Sub SavedAnswerKeyIsFoundAgain(ByVal prefix As String, ByVal days As Integer, ByVal isOk As Boolean)
        Dim reg = NewRegistration("A1B")
        reg.CheckFromSettings()
        ' Check's result is not asserted, and Save runs even when Check fails, so the expired DEMO
        ' key is stored as well.
        reg.Check(prefix & AnswerKeyFor(reg, days))
        reg.Save()

        reg = NewRegistration("A1B")
        ' A fresh object reads only from the file, and the expired DEMO key is not replaced by a
        ' new demo period.
        Assert.Equal(isOk, reg.CheckFromSettings())
        Assert.Equal(prefix = "DEMO", reg.IsDemoVersion)
    End Sub

    <Fact>
    Public Sub OlderSingleAnswerKeyMovesUnderTheRequestKey()
        Dim reg = NewRegistration("A1B")
        Dim mstr_Answerkey As String = AnswerKeyFor(reg, 30)
        ' Older layout: the answer key is a Value attribute on the key element, with no
        ' request-key subkey.
        Dim mstr_OlderFile As String = "<Settings><ProductKey><AnswerKey Value=""{0}"" /></ProductKey></Settings>"
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile("SoftReg")))
        File.WriteAllText(SettingsFile("SoftReg"), String.Format(mstr_OlderFile, mstr_Answerkey))

        Assert.True(reg.CheckFromSettings())
        Assert.False(reg.IsDemoVersion)
        Dim mx_AnswerKey = XElement.Load(SettingsFile("SoftReg")).Element("ProductKey").Element("AnswerKey")
        ' After the check, the old Value attribute is gone and the key sits in a SubKey, as
        ' Setting.Delete and SetValue leave it.
        Assert.Null(mx_AnswerKey.Attribute("Value"))
        Assert.Equal(mstr_Answerkey, mx_AnswerKey.Element("SubKey").@Value)

        ' An old single key that belongs to another program ID is not taken over, so a demo is
        ' granted instead.
        File.WriteAllText(SettingsFile("SoftReg"), String.Format(mstr_OlderFile, AnswerKeyFor(NewRegistration("C2D"), 30)))
        reg = NewRegistration("A1B")
        Assert.True(reg.CheckFromSettings())
        Assert.True(reg.IsDemoVersion)
    End Sub

    <Fact>
    Public Sub ThirdPartyProgramHasItsOwnFile()
        ' The optional name selects Other.xml in place of the shared SoftReg.xml.
        Assert.True(NewRegistration("A1B").CheckFromSettings(5, "Other"))
        Assert.True(File.Exists(SettingsFile("Other")))
        Assert.False(File.Exists(SettingsFile("SoftReg")))

        Dim reg = NewRegistration("A1B")
        reg.ProgramName3rdParty = "Other"
        ' The property selects the same file as the argument did, so the first waiting period of 5
        ' stands.
        Assert.True(reg.CheckFromSettings(10))
        Assert.Equal(5, reg.RemainingTerm)
        Assert.False(File.Exists(SettingsFile("SoftReg")))
    End Sub

    <Fact>
    Public Sub AutomaticActivationAfterAFullKeyOnThisDrive()
        Dim other = NewRegistration("C2D")
        other.CheckFromSettings()
        ' Without a saved full key, automatic activation is refused.
        Assert.False(other.IsAutomaticActivationAllowed)

        Dim reg = NewRegistration("A1B")
        reg.CheckFromSettings()
        reg.Check(AnswerKeyFor(reg, 30))
        reg.Save()

        other = NewRegistration("C2D")
        other.CheckFromSettings()
        ' Once a full key for another program ID is saved on this drive, automatic activation is
        ' allowed.
        Assert.True(other.IsAutomaticActivationAllowed)

        ' The property is evaluated on each read, so a remote-session marker set afterwards turns
        ' it off on the same object.
        Environment.SetEnvironmentVariable("SSH_CONNECTION", "127.0.0.1 22 127.0.0.1 22")
        Assert.False(other.IsAutomaticActivationAllowed)
    End Sub

End Class
