Imports System.ComponentModel
Imports System.Security.Cryptography
Imports Microsoft.Win32

''' <summary>
''' Class to Validate License Key Codes
''' </summary>
Friend NotInheritable Class LicenseManager

    ' ========================================================================================================================
    ' Component Variables and Constants
    ' ========================================================================================================================

    Private Const m_ActivationKeyLen As Integer = 25
    ''' <summary>
    ''' Positions refer to the finished 25-character key. The markers are inserted into the
    ''' 19-character signature in ascending order, so each insert lands at its final index, and
    ''' 19 plus 6 markers gives m_ActivationKeyLen.
    ''' </summary>
    Private Const m_ActivationKeyTypePos As Integer = 2
    Private Const m_ActivationKeyDayPos As Integer = 6
    Private Const m_ActivationKeyMonthPos As Integer = 10
    Private Const m_ActivationKeyYearPos1 As Integer = 14
    Private Const m_ActivationKeyYearPos2 As Integer = 18
    ''' <summary>
    ''' The check character comes last and covers the 24 characters before it.
    ''' </summary>
    Private Const m_ActivationKeyCheckPos As Integer = 24
    Private Const m_SigLen As Integer = 19

    ''' <summary>
    ''' This is set only after a dialog has been shown, and CheckLicense clears it again when it
    ''' fails.
    ''' </summary>
    Private Shared m_LicenseValidateCalled As Boolean = False
    Private Shared m_LicensedCompany As String = "" 'e.g. the Licensed company
    Private Shared m_LicensedUserName As String = "" 'e.g. the licensed user name
    Private Shared m_LicensedActivationKey As String = "" 'e.g. the licensed Activation key

    ''' <summary>
    ''' Each value is the index into the key alphabet of the character stored at
    ''' m_ActivationKeyTypePos, so reordering the members changes which period a key decodes to.
    ''' </summary>
    Private Enum TrialPeriod As Integer
        None = 0
        Days15 = 1
        Days30 = 2
        Days60 = 3
        Days90 = 4
        Days366 = 5
    End Enum

    ''' <summary>
    ''' The constructor is private so the class can't be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()

    End Sub

#Region "License Verification Methods"

    ''' <summary>
    ''' Builds the 19-character signature. A full licence (None) hashes company and user name,
    ''' while every trial type hashes company plus a fixed table string, so a trial key doesn't
    ''' depend on the user name.
    ''' </summary>
    Private Shared Function GenerateSig(ByVal liLicType As TrialPeriod) As String
        Dim strRes As String = ""
        Dim provider As New MD5CryptoServiceProvider
        Dim encoding As New System.Text.UnicodeEncoding
        Dim byteKey() As Byte = New Byte() {}
        Dim salted As String = ""

        Try
            GenerateSig = ""
            ' Throws instead of signing when a table entry or a licensee field is empty, so
            ' callers must have company and user loaded first.
            If StringTable.ReadString(1282).Length = 0 Then
                Throw New Exception(StringTable.ReadString(1315))
            End If
            If StringTable.ReadString(1356).Length = 0 Then
                Throw New Exception(StringTable.ReadString(1405))
            End If
            If m_LicensedCompany.Length = 0 Then
                Throw New Exception(StringTable.ReadString(1446))
            End If
            If m_LicensedUserName.Length = 0 Then
                Throw New Exception(StringTable.ReadString(1487))
            End If

            'Base the signature on the license type
            If liLicType = TrialPeriod.None Then
                salted = StringTable.ReadString(1522) & m_LicensedCompany & m_LicensedUserName
            Else
                salted = StringTable.ReadString(1522) & m_LicensedCompany & StringTable.ReadString(1603)
            End If

            'Convert the salted words to a byte array
            byteKey = encoding.GetBytes(salted)
            'Turn the byte array into a hashed byte array
            byteKey = provider.ComputeHash(byteKey)
            'Create a return string from the hashed byte array
            strRes = Convert.ToBase64String(byteKey)

            'Make sure the string is exactly m_SigLen (19) characters long
            strRes = strRes.ToUpper()
            ' MD5 yields 16 bytes, which Base64 encodes as 24 characters, so the result is cut
            ' to 19 here.
            If strRes.Length > m_SigLen Then
                strRes = strRes.Substring(0, m_SigLen)
            Else
                If strRes.Length < m_SigLen Then
                    ReDim byteKey(m_SigLen - strRes.Length - 1)
                    For K1 As Integer = byteKey.GetLowerBound(0) To byteKey.GetUpperBound(0)
                        byteKey(K1) = 88 'Pad with 'X'
                    Next
                    strRes = strRes & System.Text.Encoding.ASCII.GetString(byteKey)
                End If
            End If
            'Ensure the string has only allowed characters
            For K2 As Integer = 1 To strRes.Length
                ' Any character missing from the key alphabet (Base64 can produce '+' and '/')
                ' is replaced, so the signature is written only in key characters.
                If Not (StringTable.ReadString(1614).Contains(strRes.Substring(K2 - 1, 1))) Then
                    Mid(strRes, K2, 1) = StringTable.ReadString(1685)
                End If
            Next
            GenerateSig = strRes
        Finally
            If encoding IsNot Nothing Then
                encoding = Nothing
            End If
            If provider IsNot Nothing Then
                provider = Nothing
            End If
        End Try
        Return GenerateSig
    End Function

    ''' <summary>
    ''' Weights characters from the right alternately by 3 and 1 and returns the digit 0-9 that
    ''' brings the sum to a multiple of ten. Example: "AB" gives 66*3 + 65*1 = 263, remainder 3,
    ''' result 7.
    ''' </summary>
    Private Shared Function GetActivationKeyModulo(ByVal strAKey As String) As Integer
        Dim lngResult As Integer = 0
        Dim intModK As Integer
        Dim lngWeight As Integer
        Dim lngTmpTotal As Integer
        Dim lngAKeyLen As Integer
        'Results from 0 to 9

        intModK = 3
        lngWeight = 0
        lngAKeyLen = strAKey.Length

        While lngAKeyLen >= 1
            lngWeight += Strings.Asc(strAKey.Substring(lngAKeyLen - 1, 1)) * intModK
            lngAKeyLen -= 1
            ' Toggles the weight between 3 and 1.
            intModK = 4 - intModK
        End While

        lngTmpTotal = lngWeight Mod 10

        If lngTmpTotal = 0 Then
            lngResult = 0 'Valid
        Else
            lngResult = 10 - lngTmpTotal
        End If
        Return lngResult
    End Function

    ''' <summary>
    ''' Removes the six marker characters from a 25-character key, leaving the 19 signature
    ''' characters. A key of any other length comes back unchanged.
    ''' </summary>
    Private Shared Function GetActivationKeyData(ByVal strAKey As String) As String
        Dim strResult As String = ""
        Dim lngTmpCnt As Integer = 0 'Holder

        If strAKey.Length = m_ActivationKeyLen Then
            For lngTmpCnt = 0 To strAKey.Length - 1
                If lngTmpCnt <> m_ActivationKeyTypePos _
                  And lngTmpCnt <> m_ActivationKeyDayPos _
                  And lngTmpCnt <> m_ActivationKeyMonthPos _
                  And lngTmpCnt <> m_ActivationKeyYearPos1 _
                  And lngTmpCnt <> m_ActivationKeyYearPos2 _
                  And lngTmpCnt <> m_ActivationKeyCheckPos Then

                    strResult = strResult & strAKey.Substring(lngTmpCnt, 1)
                End If
            Next
        Else
            strResult = strAKey
        End If
        GetActivationKeyData = strResult
    End Function

    ''' <summary>
    ''' The key alphabet must hold at least 31 characters, because the day of the month indexes
    ''' it directly (day 31 uses index 30).
    ''' </summary>
    Private Shared Function GenerateActivationKey(ByVal liLicType As TrialPeriod) As String
        Dim strResult As String = ""
        Dim strDatePartX As String = ""
        strResult = GenerateSig(liLicType)

        'Insert letter based on type of license
        Select Case liLicType
            Case TrialPeriod.None
                strResult = strResult.Insert(m_ActivationKeyTypePos, StringTable.ReadString(1614).Substring(0, 1))
            Case TrialPeriod.Days15
                strResult = strResult.Insert(m_ActivationKeyTypePos, StringTable.ReadString(1614).Substring(1, 1))
            Case TrialPeriod.Days30
                strResult = strResult.Insert(m_ActivationKeyTypePos, StringTable.ReadString(1614).Substring(2, 1))
            Case TrialPeriod.Days60
                strResult = strResult.Insert(m_ActivationKeyTypePos, StringTable.ReadString(1614).Substring(3, 1))
            Case TrialPeriod.Days90
                strResult = strResult.Insert(m_ActivationKeyTypePos, StringTable.ReadString(1614).Substring(4, 1))
            Case TrialPeriod.Days366
                strResult = strResult.Insert(m_ActivationKeyTypePos, StringTable.ReadString(1614).Substring(5, 1))
        End Select

        'Insert day based on today's date
        strResult = strResult.Insert(m_ActivationKeyDayPos, StringTable.ReadString(1614).Substring(Now.Day - 1, 1))
        'Insert month based on today's date
        strResult = strResult.Insert(m_ActivationKeyMonthPos, StringTable.ReadString(1614).Substring(Now.Month - 1, 1))
        'Insert date-part year string based on today's date
        strDatePartX = ConvertYearToString(Now.Year)
        ' The two year digits are stored separately as alphabet indexes 0-9 and read back
        ' through ConvertYearStringToYear.
        strResult = strResult.Insert(m_ActivationKeyYearPos1, StringTable.ReadString(1614).Substring(CInt(Val(strDatePartX.Substring(0, 1))), 1))
        strResult = strResult.Insert(m_ActivationKeyYearPos2, StringTable.ReadString(1614).Substring(CInt(Val(strDatePartX.Substring(1, 1))), 1))
        'Now insert a modulo against the padded key
        strResult = strResult.Insert(m_ActivationKeyCheckPos, StringTable.ReadString(1614).Substring(GetActivationKeyModulo(strResult), 1))

        ' The check character was computed over the first 24 characters, the same span
        ' ValidateActivationKey checks.
        Return strResult
    End Function

    ''' <summary>
    ''' Returns True only when length, check character, type marker, date markers and signature
    ''' all agree. An expired trial key still returns True, with isFreeCopy set and the elapsed
    ''' days left in FreeCopyDaysLeft.
    ''' </summary>
    Private Shared Function ValidateActivationKey(ByVal strAKey As String, ByRef CheckLicenseType As TrialPeriod, ByRef isFreeCopy As Boolean, ByRef FreeCopyDaysLeft As Integer) As Boolean
        Dim MyValidateActivationKey As Boolean = False
        Dim testDate As DateTime = Date.MinValue
        Dim iPartOne As Integer = 0
        Dim iPartTwo As Integer = 0
        Dim iPartDate As Integer = 0
        Dim LicType As TrialPeriod = TrialPeriod.None
        Dim BadKey As Boolean = False

        ' The outputs are reset first so every early exit reports no licence.
        MyValidateActivationKey = False
        CheckLicenseType = TrialPeriod.None
        isFreeCopy = False
        FreeCopyDaysLeft = 0
        If strAKey.Length = m_ActivationKeyLen Then
            'We have enough characters
            If strAKey.Substring(m_ActivationKeyCheckPos, 1) = StringTable.ReadString(1614).Substring(GetActivationKeyModulo(strAKey.Substring(0, strAKey.Length - 1)), 1) Then
                'The modulo check passed, so analyse the activation key
                'Get the License Type
                Select Case strAKey.Substring(m_ActivationKeyTypePos, 1)
                    Case StringTable.ReadString(1614).Substring(0, 1)
                        LicType = TrialPeriod.None
                    Case StringTable.ReadString(1614).Substring(1, 1)
                        LicType = TrialPeriod.Days15
                    Case StringTable.ReadString(1614).Substring(2, 1)
                        LicType = TrialPeriod.Days30
                    Case StringTable.ReadString(1614).Substring(3, 1)
                        LicType = TrialPeriod.Days60
                    Case StringTable.ReadString(1614).Substring(4, 1)
                        LicType = TrialPeriod.Days90
                    Case StringTable.ReadString(1614).Substring(5, 1)
                        LicType = TrialPeriod.Days366
                    Case Else
                        'Ignore
                        Exit Function
                End Select
                'Get the date parts
                iPartOne = StringTable.ReadString(1614).IndexOf(strAKey.Substring(m_ActivationKeyDayPos, 1)) + 1
                ' IndexOf returns -1 for a character outside the alphabet, which makes either
                ' part 0 and fails the range checks below.
                iPartTwo = StringTable.ReadString(1614).IndexOf(strAKey.Substring(m_ActivationKeyMonthPos, 1)) + 1
                iPartDate = ConvertYearStringToYear(CStr(StringTable.ReadString(1614).IndexOf(strAKey.Substring(m_ActivationKeyYearPos1, 1))) _
                                                    & CStr(StringTable.ReadString(1614).IndexOf(strAKey.Substring(m_ActivationKeyYearPos2, 1))))
                ' Day 31 is accepted for any month, because DateSerial rolls surplus days into
                ' the next month rather than throwing.
                If iPartOne >= 1 And iPartOne <= 31 Then
                    If iPartTwo >= 1 And iPartTwo <= 12 Then
                        'Dates are valid
                        testDate = DateSerial(iPartDate, iPartTwo, iPartOne)
                        Select Case LicType
                            ' Elapsed days equal to the period still count as valid, with 0
                            ' left. Example: a 30-day key issued 10 days ago leaves 20, and at
                            ' 31 days it is expired.
                            Case TrialPeriod.Days15
                                'Expires after 15 days
                                FreeCopyDaysLeft = CInt(DateDiff(DateInterval.Day, testDate, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                                If FreeCopyDaysLeft > 15 Then
                                    'Expired
                                    BadKey = True
                                Else
                                    'Convert value to get days remaining
                                    FreeCopyDaysLeft = (15 - FreeCopyDaysLeft)
                                End If
                            Case TrialPeriod.Days30
                                'Expires after 30 days
                                FreeCopyDaysLeft = CInt(DateDiff(DateInterval.Day, testDate, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                                If FreeCopyDaysLeft > 30 Then
                                    BadKey = True
                                Else
                                    'Convert value to get days remaining
                                    FreeCopyDaysLeft = (30 - FreeCopyDaysLeft)
                                End If
                            Case TrialPeriod.Days60
                                'Expires after 60 days
                                FreeCopyDaysLeft = CInt(DateDiff(DateInterval.Day, testDate, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                                If FreeCopyDaysLeft > 60 Then
                                    BadKey = True
                                Else
                                    'Convert value to get days remaining
                                    FreeCopyDaysLeft = (60 - FreeCopyDaysLeft)
                                End If
                            Case TrialPeriod.Days90
                                'Expires after 90 days
                                FreeCopyDaysLeft = CInt(DateDiff(DateInterval.Day, testDate, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                                If FreeCopyDaysLeft > 90 Then
                                    BadKey = True
                                Else
                                    'Convert value to get days remaining
                                    FreeCopyDaysLeft = (90 - FreeCopyDaysLeft)
                                End If
                            Case TrialPeriod.Days366
                                'Expires after 366 days
                                FreeCopyDaysLeft = CInt(DateDiff(DateInterval.Day, testDate, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                                If FreeCopyDaysLeft > 366 Then
                                    BadKey = True
                                Else
                                    'Convert value to get days remaining
                                    FreeCopyDaysLeft = (366 - FreeCopyDaysLeft)
                                End If
                            ' Only TrialPeriod.None reaches here; it never expires and reports
                            ' -1 days.
                            Case Else
                                FreeCopyDaysLeft = -1
                                BadKey = False
                        End Select

                        'Checking if the signature generated matches the one given to the licensee
                        '!Check purposefully last, so evaluation keys get 'days expired' info.
                        If GenerateSig(LicType) = GetActivationKeyData(strAKey) Then
                            CheckLicenseType = LicType
                            ' isFreeCopy carries the expiry flag, and CheckLicense shows the
                            ' expired message when it is True.
                            isFreeCopy = BadKey
                            MyValidateActivationKey = True
                        Else
                            MyValidateActivationKey = False
                        End If
                    End If
                End If
            End If
        End If
        Return MyValidateActivationKey
    End Function

    ''' <summary>
    ''' Adds 2000, so a key can only encode years 2000 to 2099.
    ''' </summary>
    Private Shared Function ConvertYearStringToYear(ByVal strYear As String) As Integer
        Return CInt(Val(strYear) + 2000)
    End Function

    Private Shared Function ConvertYearToString(ByVal iYear As Integer) As String
        Dim strPadding As String
        ' Keeps the last two digits. A single digit is padded with a table string so
        ' GenerateActivationKey can always read two characters.
        strPadding = (iYear Mod 100).ToString
        If strPadding.Length = 1 Then
            strPadding = StringTable.ReadString(1688) & strPadding
        End If
        Return strPadding
    End Function

    ''' <summary>
    ''' When verifyKeyForceCheck is True and a dialog has already been shown, this returns at
    ''' once; otherwise it validates again.
    ''' </summary>
    Friend Shared Sub CheckLicense(ByVal verifyKeyForceCheck As Boolean)

        Dim lr As RegistryKey = Nothing
        Dim lic As TrialPeriod = TrialPeriod.None 'Must be set before function - supress VB Cast Warnings
        Dim FreeCopy As Boolean = False 'Must be set before function - supress VB Cast Warnings
        Dim DaysLeft As Integer = 0 'Must be set before function - supress VB Cast Warnings

        Try
            If verifyKeyForceCheck = True Then
                If m_LicenseValidateCalled = True Then Exit Sub
            End If

            'read the key from the registry - if necessary
            If m_LicensedCompany.Length = 0 And m_LicensedUserName.Length = 0 And m_LicensedActivationKey.Length = 0 Then
                ' Values are read read-only from HKEY_CURRENT_USER, and only when all three
                ' cached values are empty. A missing key or value leaves them empty.
                lr = Registry.CurrentUser.OpenSubKey(StringTable.ReadString(1691), False)
                If lr IsNot Nothing Then
                    m_LicensedCompany = lr.GetValue(StringTable.ReadString(1758), "").ToString
                    m_LicensedUserName = lr.GetValue(StringTable.ReadString(1781), "").ToString
                    m_LicensedActivationKey = lr.GetValue(StringTable.ReadString(1804), "").ToString
                End If
            End If
            ' Any one of the three values missing is treated like an invalid key.
            If m_LicensedCompany.Length = 0 Or m_LicensedUserName.Length = 0 Or m_LicensedActivationKey.Length = 0 Then
                Dim GetLicenseValidatorForm As New AboutForm
                GetLicenseValidatorForm.LabMessage.Text = StringTable.ReadString(1825)
                Dim dr As DialogResult = GetLicenseValidatorForm.ShowDialog
                m_LicenseValidateCalled = True
            Else
                If ValidateActivationKey(m_LicensedActivationKey, lic, FreeCopy, DaysLeft) Then
                    If FreeCopy Then
                        'Key was valid, but it has expired
                        Dim GetLicenseValidatorForm As New AboutForm
                        GetLicenseValidatorForm.LabMessage.Text = StringTable.ReadString(1884)
                        GetLicenseValidatorForm.ShowDialog()
                        m_LicenseValidateCalled = True
                    Else

                        ' Full and 366-day licences show no dialog and leave
                        ' m_LicenseValidateCalled unchanged, so a later forced call validates
                        ' again.
                        Select Case lic
                            Case TrialPeriod.None, TrialPeriod.Days366
                            Case Else
                                Dim GetLicenseValidatorForm As New AboutForm
                                GetLicenseValidatorForm.LabMessage.Text = StringTable.ReadString(1927) & DaysLeft.ToString() & StringTable.ReadString(1984)
                                Dim dr As DialogResult = GetLicenseValidatorForm.ShowDialog
                                m_LicenseValidateCalled = True
                        End Select
                    End If
                Else
                    Dim GetLicenseValidatorForm As New AboutForm
                    GetLicenseValidatorForm.LabMessage.Text = StringTable.ReadString(1825)
                    Dim dr As DialogResult = GetLicenseValidatorForm.ShowDialog
                    m_LicenseValidateCalled = True
                End If
            End If
        Catch ex As Exception
            ' The flag is cleared so the next forced call retries; the message is kept and the
            ' original exception becomes the inner one.
            m_LicenseValidateCalled = False
            Throw New Exception(ex.Message, ex)
        Finally
            ' This runs on every path, including exceptions, so the registry handle is always
            ' released.
            If lr IsNot Nothing Then
                lr.Close()
                lr = Nothing
            End If
        End Try

    End Sub

#End Region

#Region "Properties"

    <Description("Gets/Sets the license key for the product")>
    Private Shared Property LicensedActivationKey() As String
        Get
            Return m_LicensedActivationKey
        End Get
        Set(ByVal Value As String)
            m_LicensedActivationKey = Value
        End Set
    End Property

    <Description("Gets/Sets the license company name for the product")>
    Private Shared Property LicensedCompany() As String
        Get
            Return m_LicensedCompany
        End Get
        Set(ByVal Value As String)
            m_LicensedCompany = Value
        End Set
    End Property

    <Description("Gets/Sets the license user name (usually and email address) for the product")>
    Private Shared Property LicensedUserName() As String
        Get
            Return m_LicensedUserName
        End Get
        Set(ByVal Value As String)
            m_LicensedUserName = Value
        End Set
    End Property

#End Region

End Class
