Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
''' <summary>
''' Check reads and writes the same fields, and so do the Requestkey getter and GenerateRequestKey.
''' ProgramID must be set before any request key is generated, because the three-character program
''' ID is part of the key and of its check character.
''' </summary>
Public Class SoftwareRegistration

    Implements IHDSoftReg
    Implements IHDSoftReg3rdParty

#Region "Declaration"
    Const m_int_Const_DriveSerial As Integer = 8
    ''' <summary>
    ''' Radix passed to Convert calls that read or write hexadecimal text.
    ''' </summary>
    Const m_int_Const_Hexadezimal As Integer = 16

    Private _Answerkey As String = String.Empty
    Private _Requestkey As String = String.Empty
    ''' <summary>
    ''' Check resets this field to the current time before reading the real expiration date from a
    ''' valid key.
    ''' </summary>
    Private _ExpirationDate As Date = DateTime.Now
    Private _GeneralKey As String = String.Empty

    Private _IsOk As Boolean = False
    Private _IsKeysOk As Boolean = False
    Private _IsDateOk As Boolean = False
    Private _ProgramID As String = String.Empty
    ''' <summary>
    ''' Days left on the current key. Check resets it to zero and sets it only when the keys verify.
    ''' </summary>
    Private _RemainingTerm As Integer = 0

    Private _Drive As String = String.Empty
    Private _Serial_Festplatte As String
    ''' <summary>
    ''' Weights applied per character position in Pruefsumme_Code. Input longer than twelve
    ''' characters after dashes are removed runs past the array and throws.
    ''' </summary>
    Private _Gewichtung() As Integer = {3, 5, 7, 11, 13, 17, 19, 23, 29, 31, 37, 41}

    Private _ProgramName3rdParty As String = String.Empty
    ''' <summary>
    ''' Day zero for the day counts stored in answer keys.
    ''' </summary>
    Private m_StartDatum As Date = #1/1/1970#
    Private m_MaxDatum As Date = #12/31/2015#
    Private m_IsDemoVersion As Boolean
    'LW_Info
    Private Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (
 ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String,
 ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer,
 ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer,
 ByVal lpFileSystemNameBuffer As String,
 ByVal nFileSystemNameSize As Integer) As Integer
    Private _exitCode As Int32


    ''' <summary>
    ''' Works out which drive the assembly was loaded from, because that drive's volume serial feeds
    ''' the request key. CodeBase is a URI, and a '#' in the path ends up in Fragment rather than
    ''' LocalPath, so the fragment is added back as path text.
    ''' </summary>
    Public Sub New()
        Dim mUri As New Uri(GetType(SoftwareRegistration).Assembly.CodeBase)
        Dim mstr_Path As String = mUri.LocalPath

        If Not String.IsNullOrEmpty(mUri.Fragment) AndAlso mUri.AbsoluteUri.Contains("file:///") Then
            mstr_Path += mUri.Fragment.Replace("/", "\")
        End If

        Dim mFileInfo As New FileInfo(mstr_Path)
        ' Keeps the root, such as "D:\" from "D:\Apps\Bin".
        _Drive = mFileInfo.DirectoryName.Substring(0, 3)

        ' A path without a drive letter, such as a "\\server" share, has no ":\" at index 1, so
        ' the serial is read from C:\ instead.
        If _Drive.IndexOf(":\") <> 1 Then
            _Drive = "C:\"
        End If
    End Sub

#End Region

#Region "Property"
    ''' <summary>
    ''' Only stored here; nothing in this class reads it.
    ''' </summary>
    Public Property ExitCode As Integer Implements IHDSoftReg3rdParty.ExitCode
        Get
            Return _exitCode
        End Get
        Set(value As Integer)
            _exitCode = value
        End Set
    End Property
    ''' <summary>
    ''' The failure values are separate bits, so VerifyRegKey can OR several together. For example,
    ''' a wrong checksum on another drive gives 2 Or 8 = 10. Only zero means success.
    ''' </summary>
    Public Enum RegKeyVerifikation

        RegKey_OK = 0
        RegKey_Falsche_Länge = 1
        RegKey_Falsche_Prüfsumme = 2
        Regkey_Falsches_Prüfzeichen = 4
        RegKey_Nicht_für_dieses_Laufwerk = 8
        RegKey_GeneralError = 16
    End Enum

    Public ReadOnly Property IsDemoVersion As Boolean Implements IHDSoftReg.IsDemoVersion
        Get
            Return m_IsDemoVersion
        End Get
    End Property

    Public Property Answerkey As String Implements IHDSoftReg.Answerkey
        Get
            Return _Answerkey
        End Get
        Set(value As String)
            _Answerkey = value
        End Set
    End Property

    Public ReadOnly Property ExpirationDate As Date Implements IHDSoftReg.ExpirationDate
        Get
            Return _ExpirationDate
        End Get
    End Property

    Public Property GeneralKey As String Implements IHDSoftReg.GeneralKey
        Get
            Return _GeneralKey
        End Get
        Set(value As String)
            _GeneralKey = value
        End Set
    End Property

    Public ReadOnly Property IsOk As Boolean Implements IHDSoftReg.IsOk
        Get
            Return _IsOk
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the runtime environment is "Local", stored answer keys exist, and
    ''' some stored entry's name contains the first nine characters of the last request key with a
    ''' value that does not contain "DEMO". Those nine characters are the "XXXX-XXXX" volume-serial
    ''' part, so a full key for any program ID on the same volume qualifies. If no request key has
    ''' been generated yet, _Requestkey is empty and the result is False.
    ''' </summary>
    Public ReadOnly Property IsAutomaticActivationAllowed As Boolean Implements IHDSoftReg.IsAutomaticActivationAllowed
        Get
            Dim mdic_ProductKeys As Dictionary(Of String, String)

            If SellaVia.Environments.GetTypeOfRuntimeEnvironment().Equals("Local") = False Then
                Return False
            End If

            mdic_ProductKeys = SellaVia.SoftReg.Function.Internal.Setting.GetValues("ProductKey", "AnswerKey")

            If mdic_ProductKeys Is Nothing OrElse mdic_ProductKeys.Count = 0 Then
                Return False
            End If

            If _Requestkey Is Nothing OrElse _Requestkey.Length < 9 Then
                Return False
            End If
            Dim mstr_Prefix As String = _Requestkey.Substring(0, 9)

            For Each mstr_key As String In mdic_ProductKeys.Keys
                If mstr_key.Contains(mstr_Prefix) Then
                    If Not mdic_ProductKeys(mstr_key).Contains("DEMO") Then
                        Return True
                    End If

                End If
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property IsKeysOk As Boolean Implements IHDSoftReg.IsKeysOk
        Get
            Return _IsKeysOk
        End Get
    End Property

    Public ReadOnly Property IsDateOk As Boolean Implements IHDSoftReg.IsDateOk
        Get
            Return _IsDateOk
        End Get
    End Property

    Public Property ProgramID As String Implements IHDSoftReg.ProgramID
        Get
            Return _ProgramID
        End Get
        Set(value As String)
            _ProgramID = value
        End Set
    End Property

    Public ReadOnly Property RemainingTerm() As Integer Implements IHDSoftReg.RemainingTerm
        Get
            Return _RemainingTerm
        End Get
    End Property

    ''' <summary>
    ''' Every read regenerates the key from the current volume serial and ProgramID and overwrites
    ''' the stored request key.
    ''' </summary>
    Public ReadOnly Property Requestkey As String Implements IHDSoftReg.Requestkey
        Get
            _Requestkey = GenerateRequestKey()
            Return _Requestkey
        End Get
    End Property

#End Region

#Region "3rdParty"

    Public Property ProgramName3rdParty As String Implements IHDSoftReg3rdParty.ProgramName3rdParty
        Get
            Return _ProgramName3rdParty
        End Get
        Set(value As String)
            _ProgramName3rdParty = value
        End Set
    End Property
#End Region


#Region "Sub"

    ''' <summary>
    ''' Issues a demo key for the current request key, stores it in the settings and checks it.
    ''' Example: with waitingPeriod 3 on day D, the target is midnight of D+4. GetAnswerKeyForeign
    ''' encodes one day less and AblaufDatumAusAnswerKey adds it back, so the expiry is D+4
    ''' midnight. During D the remaining term is 3 days.
    ''' </summary>
    Private Sub SetWaitingPeriod(ByVal waitingPeriod As Integer)

        Dim StartDatum As Date = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day)

        Dim temp_Date As DateTime = StartDatum.AddDays(waitingPeriod + 1)
        Dim newProductAnswerKey As String

        newProductAnswerKey = String.Format("DEMO{0}", GetAnswerKeyForeign(_Requestkey, temp_Date))

        SellaVia.SoftReg.Function.Internal.Setting.SetValue("ProductKey", "AnswerKey", _Requestkey, newProductAnswerKey)

        ' This goes through Check(answerKey), which also sets _Answerkey to the demo key, so a
        ' later Save writes the demo key.
        Check(newProductAnswerKey)
    End Sub

#End Region

#Region "Function"


    ''' <summary>
    ''' Uses the stored answer key against a freshly generated request key.
    ''' </summary>
    Public Function Check() As Boolean Implements IHDSoftReg.Check
        _Requestkey = GenerateRequestKey()

        Return Check(_Requestkey, _Answerkey)
    End Function

    Public Function Check(answerKey As String) As Boolean Implements IHDSoftReg.Check
        _Answerkey = answerKey
        _Requestkey = GenerateRequestKey()

        Return Check(_Requestkey, _Answerkey)
    End Function

    ''' <summary>
    ''' All result fields are cleared first, so a failed check never leaves values from an earlier
    ''' success.
    ''' </summary>
    Public Function Check(requestKey As String, answerKey As String) As Boolean Implements IHDSoftReg.Check
        _Requestkey = requestKey
        _Answerkey = answerKey
        _IsOk = False
        _IsDateOk = False
        _IsKeysOk = False
        _RemainingTerm = Nothing
        _ExpirationDate = DateTime.Now

        Dim answerKeyClean As String = answerKey

        ' The marker is detected anywhere in the key, but the first four characters are the ones
        ' removed. The rest of the code assumes "DEMO" is a prefix.
        If answerKeyClean.Contains("DEMO") Then

            m_IsDemoVersion = True
            answerKeyClean = answerKeyClean.Remove(0, 4)
        Else

            m_IsDemoVersion = False

        End If

        ' Only the exact value zero counts; any combination of failure bits leaves the keys
        ' invalid.
        _IsKeysOk = VerifyRegKey(_Requestkey, answerKeyClean) = RegKeyVerifikation.RegKey_OK

        If _IsKeysOk Then

            _RemainingTerm = TageRestlaufzeit(answerKeyClean)
            ' A key whose expiry is less than one full day away gives 0 days and fails the date
            ' test.
            _IsDateOk = (_RemainingTerm > 0)

            _ExpirationDate = AblaufDatumAusAnswerKey(answerKeyClean)

            ' The date results are computed before this program-ID test. IsDateOk can therefore be
            ' True while IsKeysOk ends False, and IsOk is still False.
            If ProgrammIDAusRequestKey(_Requestkey) <> _ProgramID Then _IsKeysOk = False
        End If

        _IsOk = _IsDateOk And _IsKeysOk

        Return _IsOk
    End Function

    Public Function CheckFromSettings() As Boolean Implements IHDSoftReg.CheckFromSettings
        ' Defaults to a three-day demo period.
        Return CheckFromSettings(3)
    End Function

    Public Function CheckFromSettings(ByVal waitingPeriod As Integer) As Boolean Implements IHDSoftReg.CheckFromSettings
        _Requestkey = GenerateRequestKey()

        ' With no program name set, the default settings are loaded.
        If String.IsNullOrEmpty(ProgramName3rdParty) Then
            SellaVia.SoftReg.Function.Internal.Setting.Load("")
        Else
            SellaVia.SoftReg.Function.Internal.Setting.Load(ProgramName3rdParty)
        End If
        CheckFromSettings_Partial(waitingPeriod)
        Return IsOk
    End Function


    ''' <summary>
    ''' The settings named by the argument are loaded, even when it is empty. Saving still depends
    ''' on the ProgramName3rdParty property, not on this argument.
    ''' </summary>
    Public Function CheckFromSettings(ByVal waitingPeriod As Integer, Optional ByVal ProgramName3rdParty As String = "") As Boolean Implements IHDSoftReg3rdParty.CheckFromSettings

        _Requestkey = GenerateRequestKey()

        SellaVia.SoftReg.Function.Internal.Setting.Load(ProgramName3rdParty)

        CheckFromSettings_Partial(waitingPeriod)

        Return IsOk
    End Function

    Private Sub CheckFromSettings_Partial(ByVal waitingPeriod As Integer)
        'Zuerst prüfen ob es für den aktuellen Request-Key eine gültige Datei gibt.

        Dim valueFromSection As String

        ' First looks for an answer key stored under an entry named by the current request key.
        valueFromSection = SellaVia.SoftReg.Function.Internal.Setting.GetValue("ProductKey", "AnswerKey", _Requestkey, String.Empty)

        If valueFromSection.Length > 0 Then
            Check(valueFromSection)
        Else
            ' With no entry for this request key, a value is read with the shorter lookup
            ' overload.
            valueFromSection = SellaVia.SoftReg.Function.Internal.Setting.GetValue("ProductKey", "AnswerKey", String.Empty)

            If valueFromSection.Length > 0 Then
                ' A value found that way is removed and stored again under the current request key
                ' before it is checked.
                SellaVia.SoftReg.Function.Internal.Setting.Delete("ProductKey", "AnswerKey")
                SellaVia.SoftReg.Function.Internal.Setting.SetValue("ProductKey", "AnswerKey", _Requestkey, valueFromSection)
                Check(valueFromSection)
                ' A demo key replaces the found value only when the keys themselves fail. If the
                ' keys verify and only the date has run out, no new demo period is issued.
                If Not IsOk AndAlso Not IsKeysOk Then
                    SetWaitingPeriod(waitingPeriod)
                End If
            Else
                ' Ups, ein neuer Request-Key
                SetWaitingPeriod(waitingPeriod)
            End If
        End If
        ' Both branches write the current answer key under the request key. With a program name
        ' set, the save goes to the file name held by the settings module.
        If String.IsNullOrEmpty(ProgramName3rdParty) Then
            Save()
        Else
            Save(SellaVia.SoftReg.Function.Internal.Setting.m_FileName)
        End If
    End Sub

#End Region


#Region "StandartKeys"

    ''' <summary>
    ''' Builds "AAAA-BBBB-PPPC": the eight-digit volume serial split in two, the program ID and one
    ''' check character. With a three-character ID this gives the 14 characters that VerifyRegKey
    ''' and ProgrammIDAusRequestKey require. Example: serial "1A2B3C4D" and ID "123" give
    ''' "1A2B-3C4D-123" followed by the check character of "1A2B3C4D123".
    ''' </summary>
    Private Function GenerateRequestKey() As String

        Dim mstr_Pruefzeichen As String
        Dim mstr_RegistrierungsCode As String

        _Serial_Festplatte = LocalHarddriveSerial()
        mstr_Pruefzeichen = Pruefzeichen_Code(_Serial_Festplatte & _ProgramID)
        mstr_RegistrierungsCode = String.Format("{0}-{1}-{2}{3}", Left(_Serial_Festplatte, 4), Right(_Serial_Festplatte, 4), _ProgramID, mstr_Pruefzeichen)

        Return mstr_RegistrierungsCode
    End Function


    Private Function LocalHarddriveSerial() As String
        Dim lng_SerialNo As Integer
        Dim str_HexVal As String
        Dim str_VolName As String
        Dim i As Integer

        str_VolName = String.Empty

        LaufwerksInfo(Left(_Drive, 2), lng_SerialNo, str_VolName)
        ' Hex of a negative Integer gives all eight digits of its two's-complement form, so
        ' padding is needed only for small values. For example, &H1F becomes "0000001F".
        str_HexVal = Hex(lng_SerialNo)

        For i = 1 To 8 - Len(str_HexVal)
            str_HexVal = "0" & str_HexVal
        Next

        LocalHarddriveSerial = str_HexVal

    End Function

    ''' <summary>
    ''' Accepts "C", "C:" or "C:\" and normalises each to "C:\" for the API call. The 255-space
    ''' buffers give the API room to write, and the volume name is cut at its first null character.
    ''' </summary>
    Public Sub LaufwerksInfo(Drive As String, ByRef SerialNo As Integer, ByRef VolName As String)
        Dim strDrive As String
        Dim strBuffer As String

        strBuffer = Space(255)
        VolName = Space(255)

        If Len(Drive) < 2 Then
            Drive = Drive & ":"
        End If

        If Len(Drive) < 3 Then
            Drive = Drive & "\"
        End If

        strDrive = Left(Drive, 3)

        Call GetVolumeInformation(strDrive, VolName,
                             Len(VolName), SerialNo, 0,
                             0, strBuffer, Len(strBuffer))

        If (InStr(VolName, vbNullChar) > 0) Then VolName = Left(VolName, InStr(VolName, vbNullChar) - 1)

    End Sub


    ''' <summary>
    ''' Reduces the weighted sum modulo 36 to one character, 0–9 or A–Z (10 + 55 = 65 = "A").
    ''' Example: "12" gives 3*1 + 5*2 = 13, which becomes 68 = "D". A sum of -1 from invalid input
    ''' stays -1 after Mod and is returned as "-1".
    ''' </summary>
    Public Function Pruefzeichen_Code(ByVal Code As String) As String
        Dim Kontrollsumme As Integer

        Kontrollsumme = Pruefsumme_Code(Code) Mod 36
        If Kontrollsumme <= 9 Then
            Pruefzeichen_Code = Kontrollsumme
        Else
            Kontrollsumme = Kontrollsumme + 55
            Pruefzeichen_Code = Chr(Kontrollsumme)
        End If
    End Function


    ''' <summary>
    ''' Weighted sum over the characters with dashes removed. A digit counts its value and a letter
    ''' A–F (either case) counts 10–15. Any other character makes the whole result -1.
    ''' </summary>
    Public Function Pruefsumme_Code(ByVal Code As String) As Integer
        Dim Pruefsumme As Integer
        Dim i As Integer
        Dim ctrlsum As Integer
        Dim Val_To_Wert As Integer

        Code = Replace(Code, "-", "", 1, -1, vbTextCompare)
        Pruefsumme = 0
        ctrlsum = 0

        For i = 0 To Len(Code) - 1

            If IsNumeric(Code.Substring(i, 1)) Then
                ctrlsum = ctrlsum + (_Gewichtung(i) * Val(Code.Substring(i, 1)))
            Else
                'Buchstabe Gross/Klein
                Val_To_Wert = Convert.ToInt32(Convert.ToChar(Code.Substring(i, 1).ToUpper))
                If Val_To_Wert < 65 Or Val_To_Wert > 70 Then
                    Return (-1)
                End If
                'Hex. vom Buchstaben: A=10, F=15
                Val_To_Wert = Convert.ToInt32(Convert.ToUInt32(Code.Substring(i, 1), m_int_Const_Hexadezimal))
                ctrlsum = ctrlsum + (_Gewichtung(i) * Val_To_Wert)
            End If
        Next

        Pruefsumme_Code = ctrlsum
    End Function


#End Region

#Region "VerifyRegKey"

    ''' <summary>
    ''' Returns zero or an OR of failure flags. A matching general key skips every other test.
    ''' </summary>
    Public Function VerifyRegKey(ByVal Request_Key As String, ByVal Answer_Key As String) As RegKeyVerifikation

        Dim result As RegKeyVerifikation
        Dim ExactAnswerKey As String
        Dim ExactRequestKey As String
        Dim Provided_Pruef As String
        Dim Calculated_Pruef As String
        Dim Checksum As Integer

        Try
            'First check if the answerkey equal to the generalkey (if defined)
            If IsEqualGeneralKey(Answer_Key) Then
                Return RegKeyVerifikation.RegKey_OK
            End If


            result = 0

            ' Both keys are checked by length with dashes included: 14 for the request key and 9
            ' for the answer key.
            If Request_Key.Length <> 14 Or Answer_Key.Length <> 9 Then
                result = RegKeyVerifikation.RegKey_Falsche_Länge
                Return (result)
            End If

            'Verify Answer_Key
            ExactAnswerKey = Replace(Answer_Key, "-", "", 1, -1, vbBinaryCompare)
            ' The last character of the answer key, with the dash removed, must be the check
            ' character of the seven characters before it.
            Provided_Pruef = Right(ExactAnswerKey, 1)
            ExactAnswerKey = Left(ExactAnswerKey, Len(ExactAnswerKey) - 1)
            Calculated_Pruef = Pruefzeichen_Code(ExactAnswerKey)
            If Provided_Pruef <> Calculated_Pruef Then
                result = result Or RegKeyVerifikation.Regkey_Falsches_Prüfzeichen
            End If

            'Verify Request_Key
            ExactRequestKey = Replace(Request_Key, "-", "", 1, -1, vbBinaryCompare)
            ' After dash removal the request key has 12 characters. Position 12 is its check
            ' character, which is then dropped before the checksum is computed.
            Provided_Pruef = Mid(ExactRequestKey, 13 - 1, 1)
            ExactRequestKey = Left(ExactRequestKey, Len(ExactRequestKey) - 1)
            Checksum = Pruefsumme_Code(ExactRequestKey)

            Try
                ' The first three answer-key characters must give the request checksum in hex, for
                ' example 1234 as "4D2". Eleven characters weighted 3 through 37 sum to at most
                ' 195 * 15 = 2925 (&HB6D), so three digits suffice. Text that cannot be parsed
                ' counts as a checksum mismatch.
                If Checksum - CInt("&H" & Mid(Answer_Key, 1, 3)) <> 0 Then
                    result = result Or RegKeyVerifikation.RegKey_Falsche_Prüfsumme
                End If
            Catch
                result = result Or RegKeyVerifikation.RegKey_Falsche_Prüfsumme
            End Try

            Calculated_Pruef = Pruefzeichen_Code(ExactRequestKey)

            If Provided_Pruef <> Calculated_Pruef Then
                result = result Or RegKeyVerifikation.Regkey_Falsches_Prüfzeichen
            End If
            ' The first eight characters must match the serial of the current volume, which ties
            ' the key to that drive.
            If Mid(ExactRequestKey, 1, 8) <> LocalHarddriveSerial() Then
                result = result Or RegKeyVerifikation.RegKey_Nicht_für_dieses_Laufwerk
            End If

            Return result
        Catch ex As Exception
            Return (RegKeyVerifikation.RegKey_GeneralError)
        End Try

    End Function

#End Region


#Region "generieren_der_Answerkey"
    ''' <summary>
    ''' Returns 365 for a general key, but only when the stored answer key is non-empty, has no demo
    ''' prefix and no dash. Otherwise it returns whole days until the encoded expiry; TimeSpan.Days
    ''' drops the partial day.
    ''' </summary>
    Public Function TageRestlaufzeit(ByVal AnswerKey As String) As Integer

        If Not String.IsNullOrEmpty(_Answerkey) AndAlso Not _Answerkey.StartsWith("DEMO") AndAlso Not _Answerkey.Contains("-") AndAlso IsEqualGeneralKey(AnswerKey) Then
            Return 365
        Else
            Return AblaufDatumAusAnswerKey(AnswerKey).Subtract(DateTime.Now).Days
        End If
    End Function


    Public Function AblaufDatumAusAnswerKey(ByVal Answer_Key As String) As Date

        If IsEqualGeneralKey(Answerkey) Then
            Return DateTime.Now.AddDays(365) 'Intervallbestimmung bei Key_Reihe
        Else
            ' Index 4 holds the dash, so characters 3 and 5–7 are the four hex digits of the day
            ' count. For example, "4E20" is 20000, and the date is day zero plus 20001 days. The
            ' added day undoes the day subtracted in GetAnswerKeyForeign.
            Return m_StartDatum.AddDays(Convert.ToInt32(String.Concat(Answer_Key.Substring(3, 1), Answer_Key.Substring(5, 3)), m_int_Const_Hexadezimal) + 1)
        End If
    End Function
#End Region


    ''' <summary>
    ''' Takes the three characters before the check character, so "1A2B-3C4D-123X" gives "123". Any
    ''' other length gives an empty string.
    ''' </summary>
    Public Function ProgrammIDAusRequestKey(ByVal RequestKey As String) As String
        If (RequestKey.Length <> 14) Then
            Return ("")
        End If

        Return (Left(Right(RequestKey, 4), 3))
    End Function


    ''' <summary>
    ''' An empty general key never matches. A general key without a dash is compared directly with
    ''' the stored answer key. A hex general key must decode to exactly 16 bytes, the length of an
    ''' MD5 hash, and equal the MD5 of the ASCII answer key byte for byte.
    ''' </summary>
    Private Function IsEqualGeneralKey(ByVal Answer_Key As String) As Boolean

        If _GeneralKey.Length = 0 Then Return False
        'Has GeneralKey been passed as Answerkey?
        If _GeneralKey = Answerkey AndAlso Not (IsHexValue(_GeneralKey)) Then Return True
        If _GeneralKey.Length Mod 2 <> 0 Then
            Return False
        Else
            ' Get the bytes of the AnswerKey
            Dim substitutionKeyBytes As Byte() = Encoding.ASCII.GetBytes(Answer_Key)
            ' Encode AnswerKey
            Dim Md5Trans As New MD5CryptoServiceProvider
            Dim answerKeyPassword As Byte() = Md5Trans.ComputeHash(substitutionKeyBytes)
            Dim code() As Byte

            ' The odd-length case has already returned, so the division is exact. A 32-character
            ' key gives indices 0–15.
            ReDim code((_GeneralKey.Length / 2) - 1)
            ' The key must be the same size as the enrypted password.
            If code.Length <> answerKeyPassword.Length Then
                Return False
            End If
            For i As Integer = 0 To code.Length - 1
                code(i) = Convert.ToByte(_GeneralKey.Substring(i * 2, 2), m_int_Const_Hexadezimal)
            Next

            Dim Same_KeyWerte As Integer = 0
            While (Same_KeyWerte < code.Length) AndAlso (code(Same_KeyWerte) = answerKeyPassword(Same_KeyWerte))
                Same_KeyWerte += 1
            End While

            'check GeneralKey
            If (Same_KeyWerte = code.Length) Then
                Return True
            Else
                Return False
            End If
        End If

    End Function


    ''' <summary>
    ''' True only for non-empty, even-length text that contains a dash and whose two-character pairs
    ''' all parse as hex bytes.
    ''' </summary>
    Private Function IsHexValue(ByVal value As String) As Boolean
        If String.IsNullOrEmpty(value) OrElse Not value.Contains("-") Then
            Return False
        End If
        If value.Length Mod 2 <> 0 Then
            Return False
        Else
            Dim byteArray As Byte() = New Byte((value.Length / 2) - 1) {}
            For i As Integer = 0 To value.Length - 1 Step 2
                Try
                    byteArray(i / 2) = CType(Convert.ToInt32(value.Substring(i, 2), m_int_Const_Hexadezimal), Byte)
                Catch ex As FormatException
                    Return False
                Catch ex As OverflowException
                    Return False
                Catch e As Exception
                    Return False
                End Try
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds "CCCD-DDDK": the hex request checksum, the hex day count of the day before the expiry
    ''' date, and a check character over those seven characters. The dash is inserted after the
    ''' fourth character. The checksum is taken over the request key without its dashes and its
    ''' final check character.
    ''' </summary>
    Public Function GetAnswerKeyForeign(ByVal foreignRequestKey As String, ByVal expirationDate As Date) As String

        foreignRequestKey = Replace(foreignRequestKey, "-", "", 1, -1, vbTextCompare)

        Dim mint_RequestChecksum As Integer = Pruefsumme_Code(foreignRequestKey.Substring(0, foreignRequestKey.Length - 1))
        Dim ts As TimeSpan = expirationDate.AddDays(-1) - m_StartDatum 'User darf auch noch am Ablaufdatum starten

        Dim mstr_Answerkey As String = Convert.ToString(mint_RequestChecksum, m_int_Const_Hexadezimal).ToUpper()
        mstr_Answerkey += Convert.ToString(ts.Days, m_int_Const_Hexadezimal).ToUpper()
        mstr_Answerkey += Pruefzeichen_Code(mstr_Answerkey)

        Return mstr_Answerkey.Insert(4, "-")
    End Function

    ''' <summary>
    ''' Stores the current answer key under the current request key, then writes the default
    ''' settings file.
    ''' </summary>
    Public Sub Save() Implements IHDSoftReg.Save
        SellaVia.SoftReg.Function.Internal.Setting.SetValue("ProductKey", "AnswerKey", _Requestkey, Answerkey)

        SellaVia.SoftReg.Function.Internal.Setting.Save("")
    End Sub

    Public Sub Save(FileName As String) Implements IHDSoftReg3rdParty.Save

        ' The file name is set on the settings module before saving, so later saves from
        ' CheckFromSettings_Partial reuse it.
        SellaVia.SoftReg.Function.Internal.Setting.m_FileName = FileName

        SellaVia.SoftReg.Function.Internal.Setting.SetValue("ProductKey", "AnswerKey", _Requestkey, Answerkey)

        SellaVia.SoftReg.Function.Internal.Setting.Save(FileName)
    End Sub

End Class
