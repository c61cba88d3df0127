' Loads an encrypted license file and checks its contents. The constructor reads the file at once:
' it decrypts the text with a fixed AES key, splits it into key=value lines and copies each
' recognized key into a property. CheckLicense is called afterwards and validates the parsed
' properties in a fixed order. A missing file, a malformed line or a failed check each end in an
' exception whose message carries the name of an enum member.
Imports AUTS_SeviceControler.UTSModule.License
Imports UTS_Core.UTSModule
Imports UTS_Core.DebugLog
Namespace UTSModule.License

    Public Class License
        ''' <summary>
        ''' Compared case-insensitively with the license's Signature field.
        ''' </summary>
        ReadOnly _standardSignature As String = "this is a valid license data"
        ''' <summary>
        ''' Passed to Aes128.DecryptStr; a license file must have been produced with the same key to
        ''' decrypt.
        ''' </summary>
        ReadOnly _licenseAesKey As String = "YOUR_LICENSE_AES_KEY"

        Private Enum LicenseKeyEnum
            VendorName
            AuthorizationDate
            ExpirationDate
            DefaultUser
            DefaultPassword
            MysqlServer
            MysqlPort
            MysqlUserID
            MysqlPassword
            MysqlDatabase
            PublicDb
            SqliteDir
            SqliteName
            SqlitePassword
            MAC
            Remark
            UtsVersion
            Signature
        End Enum

        ''' <summary>
        ''' Used only in messages thrown while reading; EnLicenseCheckCode labels failures found by
        ''' CheckLicense.
        ''' </summary>
        Public Enum LicenseCheckCodeEnum
            NoLicense
            CantOpenLicense
            InvalidLicense
            CheckPass
        End Enum

        Public Enum EnLicenseCheckCode
            CheckPass = 0
            InvalidCustomer = 1
            InvalidAuthorizationDate = 2
            InvalidExpirationDate = 3
            InvalidDefaultUser = 4
            InvalidDefaultPassword = 5
            InvalidMac = 6
            InvalidUtsVersion = 7
            InvalidSignature = 8
            InvalidDatabaseServer = 9
            InvalidDatabaseName = 10
            InvalidDatabaseUserID = 11
            InvalidDatabaseUserPassword = 12
            InvalidDatabaseUserPort = 13
            InvalidDatabaseFileName = 14
            InvalidDatabaseDirName = 15
        End Enum
        ''' <summary>
        ''' Reading happens here, so a missing or malformed file makes New throw.
        ''' </summary>
        Sub New(licensePath As String)
            ReadLicenseFile(licensePath)
        End Sub
        Public Property VendorName As String

        Public Property AuthorizationDate As String

        Public Property ExpirationDate As String

        Public Property DefaultUser As String

        Public Property DefaultPassword As String

        Public Property MysqlServer As String

        Public Property MysqlPort As String
        Public Property MysqlUserID As String
        Public Property MysqlPassword As String
        Public Property MysqlDatabase As String
        Public Property PublicDb As String
        Public Property SqliteDir As String
        Public Property SqliteName As String

        Public Property SqlitePassword As String

        Public Property Mac As String

        Public Property Remark As String
        Public Property UtsVersion As String

        Public Property Signature As String
        Function DealLicenseString(strLicense As String) As Boolean
            strLicense = strLicense.Replace(vbLf, String.Empty)
            ' Line feeds are removed first and the text is split on carriage returns, so lines
            ' must be separated by CR or CRLF.
            Dim sfields As String() = strLicense.Split(Chr(13))
            For Each li In sfields
                Dim p = li.Split("="c)
                ' Each element must hold exactly one '=', so an empty element or a value
                ' containing '=' throws. An element left after a trailing line break counts too.
                If p.Length = 2 Then
                    p(0) = p(0).Trim()
                    p(1) = p(1).Trim()
                    InitLicenseField(p(0), p(1))
                Else
                    Throw New Exception($"ReadLicense Error:{LicenseCheckCodeEnum.InvalidLicense}")
                End If

            Next
            Return True
        End Function

        Private Sub InitLicenseField(key As String, value As String)
            Dim code As LicenseKeyEnum

            ' TryParse here is case-sensitive and also accepts numeric text: key "3" sets
            ' DefaultUser, while "99" parses and reaches Case Else. An unknown name is logged, not
            ' thrown. A repeated key leaves the last value.
            If Not System.Enum.TryParse(key, code) Then
                UTS_Core.DebugLog.ApplicationLog.WriteLog(UTS_Core.DebugLog.ApplicationLog.LogTypes.Error, $"Error LicenseField,Key:{key},Value:{value}")
            Else
                Select Case code
                    Case LicenseKeyEnum.AuthorizationDate
                        AuthorizationDate = value
                    Case LicenseKeyEnum.DefaultPassword
                        DefaultPassword = value
                    Case LicenseKeyEnum.DefaultUser
                        DefaultUser = value
                    Case LicenseKeyEnum.ExpirationDate
                        ExpirationDate = value
                    Case LicenseKeyEnum.MAC
                        Mac = value
                    Case LicenseKeyEnum.Remark
                        Remark = value
                    Case LicenseKeyEnum.Signature
                        Signature = value
                    Case LicenseKeyEnum.UtsVersion
                        UtsVersion = value
                    Case LicenseKeyEnum.VendorName
                        VendorName = value
                    Case LicenseKeyEnum.MysqlServer
                        MysqlServer = value
                    Case LicenseKeyEnum.MysqlPort
                        MysqlPort = value
                    Case LicenseKeyEnum.MysqlUserID
                        MysqlUserID = value
                    Case LicenseKeyEnum.MysqlPassword
                        MysqlPassword = value
                    Case LicenseKeyEnum.MysqlDatabase
                        MysqlDatabase = value
                    Case LicenseKeyEnum.PublicDb
                        PublicDb = value
                    Case LicenseKeyEnum.SqliteDir
                        SqliteDir = value
                    Case LicenseKeyEnum.SqliteName
                        SqliteName = value
                    Case LicenseKeyEnum.SqlitePassword
                        SqlitePassword = value
                    ' Every named member has a case, so only undefined numeric keys arrive here.
                    Case Else
                        UTS_Core.DebugLog.ApplicationLog.WriteLog(UTS_Core.DebugLog.ApplicationLog.LogTypes.Warning, $"Untreated,Key:{key},Value:{value}")
                End Select
            End If
        End Sub

        Public Sub ReadLicenseFile(licensePath As String)

            If Not IO.File.Exists(licensePath) Then

                Throw New Exception($"ReadLicense Error:{LicenseCheckCodeEnum.NoLicense}")
            End If
            Dim strLicense = IO.File.ReadAllText(licensePath)

            ' The decrypted text goes straight to the parser; any failure in decryption is left to
            ' Aes128.
            Dim strDecrypt = UTS_Core.Security.Aes128.DecryptStr(strLicense, _licenseAesKey)

            DealLicenseString(strDecrypt)

        End Sub

        Public Function CheckLicense() As Boolean
            ' Builds a "yyyy-MM-dd HH:mm:ss" string, and the dates are compared to it as ordinal
            ' text, so license dates need the same zero-padded layout.
            Dim NowTime As String = Format(Now().Date, "yyyy-MM-dd") & " " & Format(TimeOfDay, "HH:mm:ss")

            ' A missing AuthorizationDate passes, because any string compares greater than
            ' Nothing.
            If String.Compare(NowTime, AuthorizationDate, StringComparison.OrdinalIgnoreCase) < 0 Then
                Throw New Exception($"CheckLicense Error:{EnLicenseCheckCode.InvalidAuthorizationDate}")
            ElseIf String.Compare(NowTime, ExpirationDate, StringComparison.OrdinalIgnoreCase) > 0 Then
                Throw New Exception($"CheckLicense Error:{EnLicenseCheckCode.InvalidExpirationDate}")
            ElseIf String.IsNullOrWhiteSpace(DefaultUser) Then
                Throw New Exception($"CheckLicense Error:{EnLicenseCheckCode.InvalidDefaultUser}")
            ElseIf String.IsNullOrWhiteSpace(DefaultPassword) Then
                Throw New Exception($"CheckLicense Error:{EnLicenseCheckCode.InvalidDefaultPassword}")
            ElseIf String.Compare(Signature, _standardSignature, ignoreCase:=True) <> 0 Then
                Throw New Exception($"CheckLicense Error:{EnLicenseCheckCode.InvalidSignature}")
            ElseIf String.IsNullOrEmpty(MysqlServer) Then
                Throw New Exception($"CheckLicense Error:{EnLicenseCheckCode.InvalidDatabaseServer}")
            ElseIf String.IsNullOrEmpty(MysqlDatabase) Then
                Throw New Exception($"CheckLicense Error:{EnLicenseCheckCode.InvalidDatabaseName}")
            ElseIf String.IsNullOrEmpty(MysqlPort) Then
                Throw New Exception($"CheckLicense Error:{EnLicenseCheckCode.InvalidDatabaseUserPort}")
            ElseIf String.IsNullOrEmpty(MysqlUserID) Then
                Throw New Exception($"CheckLicense Error:{EnLicenseCheckCode.InvalidDatabaseUserID}")
            ElseIf String.IsNullOrEmpty(MysqlPassword) Then
                Throw New Exception($"CheckLicense Error:{EnLicenseCheckCode.InvalidDatabaseUserPassword}")
            ElseIf String.IsNullOrEmpty(SqliteDir) Then
                Throw New Exception($"CheckLicense Error:{EnLicenseCheckCode.InvalidDatabaseDirName}")
            ElseIf String.IsNullOrEmpty(SqliteName) Then
                Throw New Exception($"CheckLicense Error:{EnLicenseCheckCode.InvalidDatabaseFileName}")
            Else
                ' Only the first failing check is reported. VendorName, Mac, UtsVersion, PublicDb,
                ' SqlitePassword and Remark are not checked, and the function never returns False.
                Return True
            End If
        End Function
    End Class
End Namespace
