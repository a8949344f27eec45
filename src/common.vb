Imports System.Windows.Forms
Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Cryptography.MD5CryptoServiceProvider
Imports System.Security.Cryptography.RijndaelManaged
Imports UCClient.UCDatabase
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports UCClient

Module Common

    Public gAppDisplayName As String = "Unified Communications"
    Public gAppName As String = ""

    Private Const sLegacyNote As String = "ino]}LyzABab<.>/IKV@pMN[{'J89gh£$%cCDEF0!""defGH^&*()rstOPQ7WXY#~\|,?Z12jklm3-_RSTUq456=+uvwx"

    Public xMachineSettings As New UCClient.dbPacket
    Public xUserSettings As New UCClient.dbPacket
    Public xCombinedSettings As New UCClient.dbPacket    ' in-process only

    Public gMachineFile As String
    Public gUserFile As String

    Public gErrors As Integer = 0

    Private fName As String = ""
    Private iName As Integer = 1
    Private pid As String = ""
    Private mrDebug As New Object

    Public Sub DealError(ByVal errl As String)
        On Error Resume Next

        gErrors += 1
        If Not EventLog.SourceExists(My.Application.Info.AssemblyName) Then EventLog.CreateEventSource(My.Application.Info.AssemblyName, "Telephony Events")
        If gErrors = 100 Then
            EventLog.WriteEntry(My.Application.Info.AssemblyName, "Max number of warnings: 100", EventLogEntryType.Error)
        ElseIf gErrors > 100 Then

        Else
            EventLog.WriteEntry(My.Application.Info.AssemblyName, errl, EventLogEntryType.Warning)
        End If
    End Sub

    Public Sub HandleError(ByVal sModule As String, ByVal oErr As ErrObject)
        ' used to record errors being properly caught

        On Error Resume Next
        gErrors += 1
        sModule = oErr.Description & " @ " & oErr.Source & "." & sModule
        DiagnosticsOutput(sModule)
        If Not EventLog.SourceExists("Telephony") Then EventLog.CreateEventSource("Telephony", "Telephony")
        If gErrors = 100 Then
            EventLog.WriteEntry("Telephony", "Max number of warnings: 100", EventLogEntryType.Error)
        ElseIf gErrors > 100 Then

        Else
            EventLog.WriteEntry("Telephony", sModule, EventLogEntryType.Warning, oErr.Number)
        End If
    End Sub

    Friend Sub DiagnosticsOutput(ByVal sText1 As String, Optional ByVal sText2 As String = "", Optional ByVal sText3 As String = "", Optional ByVal sText4 As String = "")
        'R This Sub is used to write a line of diagnostic text to a log file in the temp folder.

        On Error Resume Next
        Dim fWriter As System.IO.StreamWriter = Nothing
        If Len(fName) = 0 Then
            Dim dCheck As DateTime
            pid = "-" & Process.GetCurrentProcess().Id
            dCheck = Now
            For i As Integer = 1 To 99
                fName = Assembly.GetCallingAssembly.FullName
                fName = My.Computer.FileSystem.SpecialDirectories.Temp & "\ucdiag-" & Left(fName, InStr(fName & ",", ",") - 1) & pid & "-" & i & ".log"
                If System.IO.File.Exists(fName) = True Then
                    If System.IO.File.GetLastWriteTime(fName) < dCheck Then
                        dCheck = System.IO.File.GetLastWriteTime(fName)
                        iName = i
                    End If
                Else
                    iName = i
                    Exit For
                End If
            Next
            fName = Assembly.GetCallingAssembly.FullName
            fName = My.Computer.FileSystem.SpecialDirectories.Temp & "\ucdiag-" & Left(fName, InStr(fName & ",", ",") - 1) & pid & "-" & iName & ".log"
            If Exist(fName) Then Kill(fName)
        End If

        Static oIdentity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
        SyncLock mrDebug

            If Len(sText2) > 0 Then sText1 &= vbTab & sText2
            If Len(sText3) > 0 Then sText1 &= vbTab & sText3
            If Len(sText4) > 0 Then sText1 &= vbTab & sText4
            If fWriter Is Nothing Then
                fWriter = New System.IO.StreamWriter(fName, True)
                If fWriter Is Nothing Then
                    fName = My.Computer.FileSystem.SpecialDirectories.Temp & "\ucdiag.log"
                    fWriter = New System.IO.StreamWriter(fName, True)
                End If
            End If
            If fWriter Is Nothing Then Exit Sub
            fWriter.WriteLine(Now & "  " & sText1)
            fWriter.Close()

            ' The next file is chosen under the same lock, so every thread writes to the same one.
            If System.IO.File.Exists(fName) = True Then
                If FileLen(fName) > 10000000 Then
                    iName += 1
                    fName = Assembly.GetCallingAssembly.FullName
                    fName = My.Computer.FileSystem.SpecialDirectories.Temp & "\ucdiag-" & Left(fName, InStr(fName & ",", ",") - 1) & pid & "-" & iName & ".log"
                    If Exist(fName) Then Kill(fName)
                End If
            End If
        End SyncLock
    End Sub

    Friend Function GetGuid(Optional ByVal bRaw As Boolean = False) As String
        'R This function is used to create a guid. These unique numbers are used for tagging general database entries.

        On Error GoTo errorGetGuid

        If bRaw Then
            GetGuid = Replace(System.Guid.NewGuid.ToString.ToLower, "-", "") 'R The guid is returned as a string of characters.
        Else
            GetGuid = System.Guid.NewGuid.ToString.ToLower 'R The guid is returned as a string of characters.
        End If
        Exit Function 'R If no errors occur then return the guid.
errorGetGuid:
        'R In case of an error return a null string.
        DealError(Err.Description & "  @  Common.GetGuid")
        Resume Next
    End Function

    Public Function IsTrue(ByVal txt As String) As Boolean
        On Error GoTo errorIsTrue

        'R This Function is used to determine if a string is a code meaning true. Standard codes can be used to form the test.

        Select Case UCase(txt)
            Case "1", "YES", "TRUE", "ON", "Y"
                Return True
        End Select
        'R Test the string for standard true values as listed.
        Return Val(txt) <> 0
        'R If todest string is a string of 1, YES, TRUE, ON or Y then return true.
        'R Or if the string has a value of non-zero. (Weird or what!)
        'R  @ If an error occurs during the test of the string for a true the return value is false.
        Exit Function
errorIsTrue:
        DealError(Err.Description & "  @  Common.IsTrue")
        Resume Next
    End Function

    Public Function IsFalse(ByVal txt As String) As Boolean
        On Error GoTo errorIsFalse

        'R This Function is used to determine if a string is a code meaning false. Standard codes can be used to form the test.

        Select Case UCase(txt)
            Case "1", "YES", "TRUE", "ON", "Y"
                Return False
        End Select
        'R Test the string for standard true values as listed.
        Return Val(txt) = 0
        'R If todest string is a string of 1, YES, TRUE, ON or Y then return false.
        'R Or if the string has a value of zero. (Weird or what!)
        'R  @ If an error occurs during the test of the string for a true the return value is false.
        Exit Function
errorIsFalse:
        DealError(Err.Description & "  @  Common.IsFalse")
        Resume Next
    End Function


    Public Function EncodeHash(ByVal sText As String) As String
        On Error GoTo EncodeHashError

        If Len(sText) = 0 Then Return ""

        Dim enc As Encoder
        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim lBytes() As Byte
        Dim i As Integer
        enc = System.Text.Encoding.Unicode.GetEncoder

        ReDim lBytes(sText.Length * 2 - 1)
        enc.GetBytes(sText.ToCharArray, 0, sText.Length, lBytes, 0, True)

        Dim h() As Byte = md5.ComputeHash(lBytes)
        Dim s As New Text.StringBuilder
        For i = 0 To h.Length - 1
            s.Append(h(i).ToString("X2"))
        Next
        Return s.ToString
        Exit Function
EncodeHashError:
        DealError(Err.Description & "  @  Common.EncodeHash")
        Resume Next
    End Function

    Public Function EncodeHashAscii(ByVal sText As String) As String
        ' this routine matches the original humble code.
        ' now we know why!

        On Error GoTo EncodeHashError

        If Len(sText) = 0 Then Return ""

        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim h() As Byte = md5.ComputeHash(System.Text.Encoding.Default.GetBytes(sText))
        Dim s As New Text.StringBuilder
        For i = 0 To h.Length - 1
            s.Append(h(i).ToString("X2"))
        Next
        Return s.ToString
        Exit Function
EncodeHashError:
        DealError(Err.Description & "  @  Common.EncodeHashAscii")
        Resume Next
    End Function

    Public Function EncodeText(ByVal sText As String) As String
        On Error GoTo errorEncodeText
        Return EncodeTextAes(sText, "UC")
        Exit Function
errorEncodeText:
        DealError(Err.Description & "  @  Common.EncodeText")
        Resume Next
    End Function

    Public Function DecodeText(ByVal sText As String) As String
        ' must decode all algorithms :-(
        On Error GoTo errorDecodeText

        ' depends on how it was first encoded

        If Left(sText, 2) = "::" Then Return DecodeTextAesAscii(sText, "UC")
        If Left(sText, 2) = ":2" Then Return DecodeTextAes(sText, "UC")

        Dim sRes As String = ""
        Dim n As Integer
        Const sLen As String = sLegacyNote & sLegacyNote
        While Len(sText) > 0
            n = InStr(sLegacyNote, Left(sText, 1))
            If n > 0 Then
                sRes &= Mid(sLen, n + Len(sLegacyNote) - 14, 1)
            Else
                sRes &= Left(sText, 1)
            End If
            sText = Mid(sText, 2)
        End While
        Return sRes

        Exit Function
errorDecodeText:
        DealError(Err.Description & "  @  Common.DecodeText")
        Resume Next
    End Function


    Public Function EncodeTextAes(sText As String, sPassword As String) As String
        On Error GoTo errorEncodeTextAes

        Dim Aes As New System.Security.Cryptography.RijndaelManaged
        If Aes Is Nothing Then Return EncodeTextAes2(sText, sPassword)

        Dim Md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim sReturn As String = ""

        Dim iArray(0 To 31) As Byte
        Dim iPassword() As Byte
        iPassword = Md5.ComputeHash(System.Text.Encoding.Unicode.GetBytes(sPassword))
        Array.Copy(iPassword, 0, iArray, 0, 16)
        Array.Copy(iPassword, 0, iArray, 15, 16)
        Aes.Key = iArray
        Aes.Mode = Security.Cryptography.CipherMode.ECB
        Dim Iencryptor As System.Security.Cryptography.ICryptoTransform = Aes.CreateEncryptor
        Dim iBuffer() As Byte = System.Text.Encoding.Unicode.GetBytes(sText)
        sReturn = System.Convert.ToBase64String(Iencryptor.TransformFinalBlock(iBuffer, 0, iBuffer.Length))
        Return ":2" & sReturn
        Exit Function
errorEncodeTextAes:
        DealError(Err.Description & "  @  Common.EncodeTextAes")
        Resume Next
    End Function

    Public Function DecodeTextAesAscii(sText As String, sPassword As String) As String
        ' there is a Unicode mix-up here
        On Error GoTo errorDecodeTextAes

        Dim Aes As New System.Security.Cryptography.RijndaelManaged
        If Aes Is Nothing Then Return DecodeTextAes2(sText, sPassword)

        sText = Mid(sText, 3)
        Dim Md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim sReturn As String = ""

        Dim iArray(0 To 31) As Byte
        Dim iPassword() As Byte
        iPassword = Md5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(sPassword))
        Array.Copy(iPassword, 0, iArray, 0, 16)
        Array.Copy(iPassword, 0, iArray, 15, 16)
        Aes.Key = iArray
        Aes.Mode = Security.Cryptography.CipherMode.ECB
        Dim Idecryptor As System.Security.Cryptography.ICryptoTransform = Aes.CreateDecryptor
        Dim iBuffer() As Byte = System.Convert.FromBase64String(sText)
        sReturn = System.Text.Encoding.ASCII.GetString(Idecryptor.TransformFinalBlock(iBuffer, 0, iBuffer.Length))
        Return sReturn
        Exit Function
errorDecodeTextAes:
        DealError(Err.Description & "  @  Common.DecodeTextAesAscii")
        Resume Next
    End Function


    Public Function DecodeTextAes(sText As String, sPassword As String) As String
        On Error GoTo errorDecodeTextAes

        Dim Aes As New System.Security.Cryptography.RijndaelManaged
        If Aes Is Nothing Then Return DecodeTextAes2(sText, sPassword)

        sText = Mid(sText, 3)
        Dim Md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim sReturn As String = ""

        Dim iArray(0 To 31) As Byte
        Dim iPassword() As Byte
        iPassword = Md5.ComputeHash(System.Text.Encoding.Unicode.GetBytes(sPassword))
        Array.Copy(iPassword, 0, iArray, 0, 16)
        Array.Copy(iPassword, 0, iArray, 15, 16)
        Aes.Key = iArray
        Aes.Mode = Security.Cryptography.CipherMode.ECB
        Dim Idecryptor As System.Security.Cryptography.ICryptoTransform = Aes.CreateDecryptor
        Dim iBuffer() As Byte = System.Convert.FromBase64String(sText)
        sReturn = System.Text.Encoding.Unicode.GetString(Idecryptor.TransformFinalBlock(iBuffer, 0, iBuffer.Length))
        Return sReturn
        Exit Function
errorDecodeTextAes:
        DealError(Err.Description & "  @  Common.DecodeTextAes")
        Resume Next
    End Function

    Public Function EncodeTextAes2(sText As String, sPassword As String) As String
        ' 2007-07-05
        ' in later versions of .net the specifications for MD5 oddly changed?
        ' decided to add a 'new' Aes in 2007 to test this theory
        On Error GoTo errorEncodeTextAes

        Dim Aes As New System.Security.Cryptography.AesCryptoServiceProvider
        Dim Sha256 As New System.Security.Cryptography.SHA256CryptoServiceProvider
        Dim sReturn As String = ""

        Dim iArray(0 To 31) As Byte
        Dim iPassword() As Byte
        iPassword = Sha256.ComputeHash(System.Text.Encoding.Unicode.GetBytes(sPassword))
        Array.Copy(iPassword, 0, iArray, 0, 16)
        Array.Copy(iPassword, 0, iArray, 15, 16)
        Aes.Key = iArray
        Aes.Mode = Security.Cryptography.CipherMode.ECB
        Dim Iencryptor As System.Security.Cryptography.ICryptoTransform = Aes.CreateEncryptor
        Dim iBuffer() As Byte = System.Text.Encoding.Unicode.GetBytes(sText)
        sReturn = System.Convert.ToBase64String(Iencryptor.TransformFinalBlock(iBuffer, 0, iBuffer.Length))
        Return "::" & sReturn

        Exit Function
errorEncodeTextAes:
        DealError(Err.Description & "  @  Common.EncodeTextAes")
        Resume Next
    End Function

    Public Function DecodeTextAes2(sText As String, sPassword As String) As String
        On Error GoTo errorDecodeTextAes
        sText = Mid(sText, 3)

        Dim Aes As New System.Security.Cryptography.AesCryptoServiceProvider
        Dim Sha256 As New System.Security.Cryptography.SHA256CryptoServiceProvider
        Dim sReturn As String = ""

        Dim iArray(0 To 31) As Byte
        Dim iPassword() As Byte
        iPassword = Sha256.ComputeHash(System.Text.Encoding.Unicode.GetBytes(sPassword))
        Array.Copy(iPassword, 0, iArray, 0, 16)
        Array.Copy(iPassword, 0, iArray, 15, 16)
        Aes.Key = iArray
        Aes.Mode = Security.Cryptography.CipherMode.ECB
        Dim Idecryptor As System.Security.Cryptography.ICryptoTransform = Aes.CreateDecryptor
        Dim iBuffer() As Byte = System.Convert.FromBase64String(sText)
        sReturn = System.Text.Encoding.Unicode.GetString(Idecryptor.TransformFinalBlock(iBuffer, 0, iBuffer.Length))
        Return sReturn
        Exit Function
errorDecodeTextAes:
        DealError(Err.Description & "  @  Common.DecodeTextAes2")
        Resume Next
    End Function

    Friend Function Proper(ByVal st As String, Optional ByVal SentencesOnly As Boolean = False) As String

        On Error GoTo error_Proper
        If InStr(st, "|") > 0 Then st = Mid(st, InStr(st, "|") + 1)
        Dim sPre As String = ""
        Dim su As String
        Dim i As Integer

        For i = 1 To Len(st)
            su = Mid(st, i, 1)
            If InStr(IIf(SentencesOnly, "", " -") & ".{", Right("." & sPre, 1)) Then
                sPre &= UCase(su)
            Else
                sPre &= LCase(su)
            End If
        Next
        Return sPre

        Exit Function
error_Proper:
        DealError(Err.Description & "  @  Common.Proper")
        Resume Next
    End Function

    Public Function Occur(ByVal sString1 As String, ByVal sString2 As String) As Integer
        On Error GoTo errorOccur
        Return Regex.Matches(sString1, sString2).Count
        Exit Function
errorOccur:
        DealError(Err.Description & "  @  Common.Occur")
        Resume Next
    End Function

    Public Function FileType(ByVal FName As String) As String

        On Error GoTo error_FileType

        Dim sPost As String = ""
        Dim su As String
        Dim i As Integer

        'R This function is designed to copy the characters starting at the end of a string.
        'R It is used to copy a file typically, that is, to copy the extension.
        For i = 1 To Len(FName)
            su = Mid(FName, Len(FName) - i + 1, 1)
            If su = "." Then Exit For
            sPost = su & sPost
        Next i
        FileType = sPost
        'R The method of operation is to copy each character to a new string and add the new character
        'R to the beginning of the new string so that the correct order is maintained.
        'R  @ If an error occurs during the conversion then the return string is null.
        Exit Function

error_FileType:
        'R Handle errors and resume the ongoing process.
        DealError(Err.Description & "  @  Common.FileType")
        Resume Next
    End Function 'EndFunction FileType


    Public Function FileEnd(ByVal FName As String) As String
        'R This function is designed to copy the characters starting at the end of a string.
        'R It is used to copy a file typically, that is, to copy the extension of the file path and name given.

        On Error GoTo error_FileEnd

        Dim sPost As String = ""
        Dim su As String
        Dim i As Integer

        ' go from the end
        For i = 1 To Len(FName)
            su = Mid(FName, Len(FName) - i + 1, 1)
            If su = "\" Or su = "/" Then Exit For
            sPost = su & sPost
        Next i
        Return sPost
        'R The method of operation is to copy each character to a new string and add the new character
        'R to the beginning of the new string so that the correct order is maintained.
        'R  @ The return string is null if an error occurs.
        Exit Function

error_FileEnd:
        'R Handle errors and resume the ongoing process.
        DealError(Err.Description & "  @  Common.FileEnd")
        Resume Next
    End Function 'EndFunction FileEnd

    Public Function FilePath(ByVal FName As String) As String
        ' This is a nice one as well!

        'R This function is designed to copy the characters to just before the last path separator.

        On Error GoTo error_FilePath

        FilePath = ""
        Dim i As Integer

        If Len(Trim(FName)) = 0 Then Exit Function

        ' go from the end
        For i = Len(FName) To 1 Step -1
            If Mid$(FName, i, 1) = "\" Then Exit For
        Next i
        FilePath = Left(FName, i - 1)
        'R  @ The return string is null if an error occurs.
        Exit Function

error_FilePath:
        'R Handle errors and resume the ongoing process.
        DealError(Err.Description & "  @  Common.FilePath")
        Resume Next
    End Function 'EndFunction FilePath

    Friend Sub LoadSettingsFile(ByVal sAppName As String)
        Dim sCmd As String

        On Error GoTo errorLoadSettingsFile

        sCmd = Command()
        If InStr(Command(), "-delaystart", CompareMethod.Text) Then
            Static bFirstTime As Boolean = True
            If bFirstTime Then
                System.Threading.Thread.Sleep(5000)
            End If
            bFirstTime = False
        End If


        If Len(sAppName) = 0 Then sAppName = My.Application.Info.AssemblyName

        gAppDisplayName = sAppName
        gAppName = Replace(sAppName, " ", "")
        gMachineFile = Trim(Mid(sCmd, InStr(sCmd & "-machinesettings=", "-machinesettings=", CompareMethod.Text) + 17))
        gMachineFile = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\UC", "MachineSettings", gMachineFile) & ""
        gMachineFile = Environment.ExpandEnvironmentVariables(gMachineFile)
        If Len(gMachineFile) > 0 Then
            If Left(gMachineFile, 1) = """" Then
                gMachineFile = Mid(gMachineFile, 2, InStr(2, gMachineFile & """", """") - 2)
            Else
                gMachineFile = Left(gMachineFile, InStr(gMachineFile & " ", " ") - 1)
            End If
        End If
        If Len(gMachineFile) = 0 Then gMachineFile = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & gAppName & "\Settings.xml"
        gUserFile = Trim(Mid(sCmd, InStr(sCmd & "-usersettings=", "-usersettings=", CompareMethod.Text) + 14))
        gUserFile = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\UC", "UserSettings", gUserFile) & ""
        gUserFile = Environment.ExpandEnvironmentVariables(gUserFile)
        If Len(gUserFile) > 0 Then
            If Left(gUserFile, 1) = """" Then
                gUserFile = Mid(gUserFile, 2, InStr(2, gUserFile & """", """") - 2)
            Else
                gUserFile = Left(gUserFile, InStr(gUserFile & " ", " ") - 1)
            End If
        End If
        If Len(gUserFile) = 0 Then gUserFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & gAppName & "\Settings.xml"

        Exit Sub
errorLoadSettingsFile:
        DealError(Err.Description & " @ modConfiguration.LoadSettingsFile")
        Resume Next
    End Sub

    Public Sub LoadSettings(ByVal sAppName As String, Optional ByVal sPrevious As String = "")

        On Error GoTo errorLoadSettings

        sPrevious = Replace("" & sPrevious, " ", "")
        LoadSettingsFile(sAppName)

        Dim sXml As String
        If System.IO.File.Exists(gMachineFile) Then
            sXml = My.Computer.FileSystem.ReadAllText(gMachineFile)
            xMachineSettings = UCDatabase.StringToPacket(sXml)
        Else
            System.IO.Directory.CreateDirectory(FilePath(gMachineFile))
            Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\\" & sPrevious & "\\Settings.xml"
            If System.IO.File.Exists(sFile) Then
                sXml = My.Computer.FileSystem.ReadAllText(sFile)
                xMachineSettings = UCDatabase.StringToPacket(sXml)
            End If
        End If
        If xMachineSettings.Count = 0 Then xMachineSettings = New dbPacket("Machine")

        If System.IO.File.Exists(gUserFile) Then
            sXml = ""
            sXml = My.Computer.FileSystem.ReadAllText(gUserFile)
            xUserSettings = UCDatabase.StringToPacket(sXml)
        Else
            System.IO.Directory.CreateDirectory(FilePath(gUserFile))
            Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\\" & sPrevious & "\\Settings.xml"
            If System.IO.File.Exists(sFile) Then
                sXml = ""
                sXml = My.Computer.FileSystem.ReadAllText(sFile)
                xUserSettings = UCDatabase.StringToPacket(sXml)
            End If
        End If
        If xUserSettings.Count = 0 Then xUserSettings = New dbPacket("User")

        xCombinedSettings = New dbPacket("Settings")
        xCombinedSettings.SubPacket("Machine", True) = xMachineSettings
        xCombinedSettings.SubPacket("User", True) = xUserSettings

        xMachineSettings = xCombinedSettings.SubPacket("Machine", True)
        xUserSettings = xCombinedSettings.SubPacket("User", True)

        Exit Sub
errorLoadSettings:
        DealError(Err.Description & " @ modConfiguration.LoadSettings")
        Resume Next
    End Sub

    Public Sub LoadLegacySettings(ByVal sAppName As String)

        On Error GoTo errorLoadLegacySettings

        If Len(sAppName) = 0 Then Exit Sub
        sAppName = Replace(sAppName, " ", "")

        Dim sXml As String
        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & sAppName & "\Settings.xml"
        If System.IO.File.Exists(sFile) Then
            sXml = My.Computer.FileSystem.ReadAllText(sFile)
            xMachineSettings = UCDatabase.StringToPacket(sXml)
        End If
        If xMachineSettings.Count = 0 Then xMachineSettings = New dbPacket("Machine")

        sFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & sAppName & "\Settings.xml"
        If System.IO.File.Exists(sFile) Then
            sXml = ""
            sXml = My.Computer.FileSystem.ReadAllText(sFile)
            xUserSettings = UCDatabase.StringToPacket(sXml)
        End If
        If xUserSettings.Count = 0 Then xUserSettings = New dbPacket("User")

        xCombinedSettings = New dbPacket("Settings")
        xCombinedSettings.SubPacket("Machine", True) = xMachineSettings
        xCombinedSettings.SubPacket("User", True) = xUserSettings

        xMachineSettings = xCombinedSettings.SubPacket("Machine", True)
        xUserSettings = xCombinedSettings.SubPacket("User", True)

        Exit Sub
errorLoadLegacySettings:
        DealError(Err.Description & " @ modConfiguration.LoadLegacySettings")
        Resume Next
    End Sub

    Friend Function GetSetting(ByVal sName As String, Optional oDefault As Object = "") As Object
        'R This routine is used to return the value from a previously saved setting.

        On Error GoTo errorGetSetting


        If Left(sName, 1) = "\" Then sName = Mid(sName, 2)

        If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
            sName = Mid(sName, InStr(sName & "\", "\") + 1)
            GetSetting = xUserSettings.Value(sName, oDefault)
        ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
            sName = Mid(sName, InStr(sName & "\", "\") + 1)
            GetSetting = xMachineSettings.Value(sName, oDefault)
        Else
            GetSetting = xUserSettings.Value(sName, oDefault)
        End If
        Exit Function
errorGetSetting:
        DealError(Err.Description & "  @  Common.GetSetting")
        Resume Next
    End Function

    Friend Function GetSettingPacket(ByVal sName As String, Optional bCanCreate As Boolean = False) As dbPacket
        'R This routine is used to return the value from a previously saved setting packet.

        On Error GoTo errorGetSettingPacket

        If Left(sName, 1) = "\" Then sName = Mid(sName, 2)

        If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
            sName = Mid(sName, InStr(sName & "\", "\") + 1)
            GetSettingPacket = xUserSettings.SubPacket(sName, bCanCreate)
        ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
            sName = Mid(sName, InStr(sName & "\", "\") + 1)
            GetSettingPacket = xMachineSettings.SubPacket(sName, bCanCreate)
        Else
            GetSettingPacket = xUserSettings.SubPacket(sName, bCanCreate)
        End If
        Exit Function
errorGetSettingPacket:
        DealError(Err.Description & "  @  Common.GetSettingPacket")
        Resume Next
    End Function

    Public Sub SaveSetting(ByVal sName As String, ByVal oValue As Object)
        'R This routine is used to save a setting to the settings file.

        On Error GoTo errorSaveSetting

        If Left(sName, 1) = "\" Then sName = Mid(sName, 2)
        If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
            sName = Mid(sName, InStr(sName & "\", "\") + 1)
            xUserSettings.Value(sName, True) = oValue
            If Len(gUserFile) > 0 Then My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXML, False)
        ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
            sName = Mid(sName, InStr(sName & "\", "\") + 1)
            xMachineSettings.Value(sName, True) = oValue
            If Len(gMachineFile) > 0 Then
                My.Computer.FileSystem.WriteAllText(gMachineFile, xMachineSettings.OuterXML, False)
                On Error Resume Next ' don't stop on this error

                Dim fSec As FileSecurity = System.IO.File.GetAccessControl(gMachineFile)
                fSec.AddAccessRule(New FileSystemAccessRule("Users", FileSystemRights.Read, AccessControlType.Allow))
                System.IO.File.SetAccessControl(gMachineFile, fSec)
                On Error GoTo errorSaveSetting
            End If
        Else
            xUserSettings.Value(sName, True) = oValue
            If Len(gUserFile) > 0 Then My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXML, False)
        End If

        Exit Sub
errorSaveSetting:
        DealError(Err.Description & "  @  Common.SaveSetting")
        Resume Next
    End Sub 'SaveSetting

    Public Sub RemoveSetting(ByVal sName As String)
        'R This routine is used to delete a setting previously saved in the settings file.

        On Error GoTo errorRemoveSetting

        If Left(sName, 1) = "\" Then sName = Mid(sName, 2)

        If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
            sName = Mid(sName, InStr(sName & "\", "\") + 1)
            xUserSettings.Remove(sName)
            My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXML, False)
        ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
            sName = Mid(sName, InStr(sName & "\", "\") + 1)
            xMachineSettings.Remove(sName)
            My.Computer.FileSystem.WriteAllText(gMachineFile, xMachineSettings.OuterXML, False)
        Else
            xUserSettings.Remove(sName)
            My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXML, False)
        End If


        Exit Sub
errorRemoveSetting:
        DealError(Err.Description & "  @  Common.RemoveSetting")
        Resume Next
    End Sub

    Public Sub MergeSettings(ByVal sName As String, ByVal Packet As UCClient.dbPacket)
        'R This routine is used to merge a packet into the settings and save them to the settings file.

        On Error GoTo errorMergeSettings

        Dim xSet As dbPacket = Nothing
        Dim bUser As Boolean = False
        sName = sName & "\" & Packet.Name
        If Left(sName, 1) = "\" Then sName = Mid(sName, 2)
        If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
            xSet = xUserSettings
            bUser = True
            sName = Mid(sName, InStr(sName & "\", "\") + 1)
        ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
            xSet = xMachineSettings
            sName = Mid(sName, InStr(sName & "\", "\") + 1)
        Else
            xSet = xUserSettings
            bUser = True
        End If
        If Len(sName) Then xSet = xSet.SubPacket(sName, True)
        If Not (xSet Is Nothing) Then xSet.Merge(Packet, False)
        If bUser Then
            My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXML, False)
        Else
            My.Computer.FileSystem.WriteAllText(gMachineFile, xMachineSettings.OuterXML, False)
        End If

        Exit Sub
errorMergeSettings:
        DealError(Err.Description & "  @  Common.MergeSettings")
        Resume Next
    End Sub

    Public Function GetHex(ByVal h As String) As String
        On Error GoTo GetHexError
        Dim i As Integer
        Dim sHex As New Text.StringBuilder
        For i = 1 To Len(h)
            sHex.Append(Right("0" & Hex(AscW(Mid(h, i, 1))), 2) & " ")
        Next i
        Return LCase(sHex.ToString)
        Exit Function
GetHexError:
        DealError(Err.Description & "  @  Common.GetHex")
        Resume Next
    End Function

    Friend Function GetHex(ByVal Bytes() As Byte, Optional ByVal iStart As Integer = 0, Optional iLength As Integer = 0) As String
        On Error GoTo GetHexError
        Dim i As Integer
        Dim sHex As String = ""
        If iLength = 0 Then iLength = UBound(Bytes) + 1 - iStart
        For i = iStart To iStart + iLength - 1
            sHex &= Right("0" & Hex(Bytes(i)), 2) & " "
        Next i
        Return sHex
        Exit Function
GetHexError:
        DealError(Err.Description & "  @  Common.GetHex")
        Resume Next
    End Function
    Friend Function GetHex(ByVal ints() As Integer, Optional ByVal iStart As Integer = 0, Optional iLength As Integer = 0) As String
        On Error GoTo GetHexError
        Dim i As Integer
        Dim sHex As String = ""
        If iLength = 0 Then iLength = UBound(ints) + 1 - iStart
        For i = iStart To iStart + iLength - 1
            sHex &= Right("00000000" & Hex(ints(i)), 8) & " "
        Next i
        Return sHex
        Exit Function
GetHexError:
        DealError(Err.Description & "  @  Common.GetHex")
        Resume Next
    End Function

    Public Function SetHex(ByVal h As String) As Byte()
        On Error GoTo SetHexError

        Dim Lng As Integer = (Len(h) + 1) / 3 - 1
        Dim Bytes(Lng) As Byte
        Dim i As Integer
        For i = 0 To Bytes.Length - 1
            Bytes(i) = Val("&h" & Mid(h, i * 3 + 1, 2))
        Next i
        Return Bytes
        Exit Function
SetHexError:
        DealError(Err.Description & "  @  Common.SetHex")
        Resume Next
    End Function

    Public Function Exist(ByVal fn As String) As Boolean
        On Error GoTo errorExist
        Exist = False
        Dim bNoError As Boolean = True

        On Error GoTo errorExistHandler

        If Len(fn) = 0 Then Exit Function


        If Len(Dir(fn)) = 0 Then Exit Function
        Exist = bNoError
        Exit Function

errorExistHandler:
        bNoError = False
        Resume Next

errorExist:
        DealError(Err.Description & "  @  Common.Exist")
        Resume Next
    End Function

    Friend Function NiceDateTime(ByVal dDate As Object, Optional ByVal bDateOnly As Boolean = False) As String
        ' handles DateTime and TimeSpan

        On Error GoTo NiceDateTimeError

        Dim d As Date
        If TypeOf (dDate) Is Date Then
            d = dDate
        ElseIf TypeOf (dDate) Is TimeSpan Then
            Return dDate.ToString
        Else
            If Len(dDate & "") = 0 Then Return ""
            d = CDate(dDate)
        End If
        If d.Date = Date.Today Then
            If bDateOnly Then
                Return "Today"
            End If
            Return Format(d, "t")
        ElseIf d.Date = DateAdd(DateInterval.Day, -1, Date.Today) Then
            Return "Yesterday"
        ElseIf d.Date = DateAdd(DateInterval.Day, 1, Date.Today) Then
            Return "Tomorrow"
        ElseIf d >= DateAdd(DateInterval.Day, -7, Date.Today) And
               d <= DateAdd(DateInterval.Day, -2, Date.Today) Then
            Return Format(d, "dddd")
        ElseIf d >= DateAdd(DateInterval.Day, 2, Date.Today) And
               d <= DateAdd(DateInterval.Day, 7, Date.Today) Then
            Return Format(d, "dddd")
        ElseIf Year(d) = Year(Now) And Month(d) = Month(Now) Then
            Return Format(d, "ddd dd")
        ElseIf Year(d) = Year(Now) Then
            Return Format(d, "dd MMM")
        End If
        Return Format(d, "d")
        Exit Function
NiceDateTimeError:
        DealError(Err.Description & "  @  Common.NiceDateTime")
        Resume Next
    End Function

    Friend Function NiceDateTimeRange(ByVal dFromOrig As Date, ByVal dToOrig As Date, ByVal bLocalize As Boolean) As String
        ' multiple lines!

        On Error GoTo NiceDateTimeRangeError

        Dim dFrom As Date = dFromOrig
        Dim dTo As Date = dToOrig

        If bLocalize Then
            dFrom = dFrom.ToLocalTime
            dTo = dTo.ToLocalTime
        End If

        Dim s As String = ""
        If dFromOrig <> #12:00:00 AM# Then
            s = NiceDateTime(dFrom, True) & ","
            s &= " " & Format(dFrom, "t")
        End If

        If dFromOrig <> #12:00:00 AM# Or dToOrig <> #12:00:00 AM# Then s &= " ->"

        If dToOrig <> #12:00:00 AM# And dToOrig.Year <= 2999 Then
            If dTo.Hour = 0 And dTo.Minute = 0 Then
                dTo = DateAdd(DateInterval.Second, -1, dTo)
            End If
            If dFrom.Date <> dTo.Date Then
                s &= " " & NiceDateTime(dTo, True) & ","
            End If
            s &= " " & Format(dTo, "t")
        End If
        Return s
        Exit Function
NiceDateTimeRangeError:
        DealError(Err.Description & "  @  Common.NiceDateTimeRange")
        Resume Next
    End Function

    Friend Function NiceDuration(ByVal iDuration As Integer, Optional ByVal iPlaces As Integer = 2, Optional ByVal bAbbreviated As Boolean = False) As String
        'R This function is used to calculate a number of seconds into a nice to read string.

        On Error GoTo errorNiceDuration
        Dim s As String = ""
        Dim i As Integer

        If iDuration >= 3600 Then
            i = IIf(iPlaces = 1, Math.Round(iDuration / 3600), Int(iDuration / 3600))
            If bAbbreviated Then
                s = i & "h "
            Else
                s = IIf(i = 1, "1 hour, ", i & " hours, ")
            End If
            iDuration = iDuration Mod 3600
            iPlaces -= 1
        End If
        If iDuration >= 60 And iPlaces > 0 Then
            i = IIf(iPlaces = 1, Math.Round(iDuration / 60), Int(iDuration / 60))
            If bAbbreviated Then
                s &= i & "m "
            Else
                s &= IIf(i = 1, "1 min, ", i & " mins, ")
            End If
            iDuration = iDuration Mod 60
            iPlaces -= 1
        End If
        If iPlaces > 0 Then
            If bAbbreviated Then
                s &= iDuration & "s "
            Else
                s &= IIf(iDuration = 1, "1 sec, ", iDuration & " secs, ")
            End If
        End If
        If bAbbreviated Then
            Return Left(s, Len(s) - 1)
        End If
        Return Left(s, Len(s) - 2)

        Exit Function
errorNiceDuration:
        DealError(Err.Description & "  @  Common.NiceDuration")
        Resume Next
    End Function

    Public Function ZTrim(ByVal sText As String) As String
        On Error GoTo error_ZTrim

        Return Trim(Left(sText, InStr(sText & Chr(0), Chr(0)) - 1))

        Exit Function
error_ZTrim:
        DealError(Err.Description & "  @  Common.ZTrim")
        Resume Next
    End Function

    Public Function CreateNetObject(ByVal sAssembly As String, ByVal sClass As String) As Object
        On Error GoTo error_CreateNetObject

        Dim a As System.Reflection.Assembly = Assembly.Load(sAssembly)
        Return a.CreateInstance(sClass, True)

        Exit Function
error_CreateNetObject:
        DealError(Err.Description & "  @  Common.CreateNetObject")
        Resume Next
    End Function

    Public Function CreateNetObjectFrom(ByVal sAssembly As String, ByVal sClass As String) As Object
        On Error GoTo error_CreateNetObjectFrom

        If Not System.IO.File.Exists(sAssembly) Then Return Nothing
        Dim a As System.Reflection.Assembly = Assembly.LoadFile(sAssembly)
        On Error Resume Next
        Return a.CreateInstance(sClass, True)

        Exit Function
error_CreateNetObjectFrom:
        DealError(Err.Description & "  @  Common.CreateNetObjectFrom")
        Resume Next
    End Function

    Friend Function DigitsOnly(ByVal txt As String, Optional ByVal AllowSpace As Boolean = False) As String

        'R This Function copies only numbers from a string. A test is apllied to test whether a character
        'R is a number before it is copied.

        'R This Function is used to copy only the numeric characters to a string.
        On Error GoTo errorNumericOnly

        Dim sProper As String = ""
        Dim sChar As String
        While Len(txt) > 0
            ' this allows a limited reply to be accepted
            sChar = Left(txt, 1)
            If AscW(sChar) = 13 Then Exit While ' stop here!
            If InStr("0123456789*#", sChar) > 0 Then
                sProper &= sChar
            End If
            If AllowSpace And InStr(".()+-;:", sChar) > 0 And InStr("0123456789", Left(Trim(Mid(txt, 2, 10)) & "x", 1)) > 0 Then
                sProper &= sChar
            End If
            If AllowSpace And sChar = " " And Right(" " & sProper, 1) <> " " Then
                sProper &= " "
            End If
            txt = Mid(txt, 2)
        End While
        Return sProper

        Exit Function
errorNumericOnly:
        DealError(Err.Description & " @ Common.DigitsOnly")
        Resume Next
    End Function

    Friend Function AlphaNumericOnly(ByVal txt As String, Optional ByVal AllowSpace As Boolean = False) As String
        'R This Function copies only letters and numbers from a string. A test is apllied to test whether a character
        'R is a letter or a number before it is copied.

        'R This Function is used to copy only the alphanumeric characters to a string.
        On Error GoTo errorNumericOnly

        Dim sProper As String = ""
        Dim sChar As String
        While Len(txt) > 0
            ' this allows a limited reply to be accepted
            sChar = Left(txt, 1)
            If AscW(sChar) = 13 Then Exit While ' stop here!
            If InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789*#", sChar, CompareMethod.Text) > 0 Then
                sProper &= sChar
            End If
            If AllowSpace And InStr(".()+-;:", sChar) > 0 And InStr("0123456789", Left(Trim(Mid(txt, 2, 10)) & "x", 1)) > 0 Then
                sProper &= sChar
            End If
            If AllowSpace And sChar = " " And Right(" " & sProper, 1) <> " " Then
                sProper &= " "
            End If
            txt = Mid(txt, 2)
        End While
        Return sProper

        Exit Function
errorNumericOnly:
        DealError(Err.Description & " @ Common.AlphanumericOnly")
        Resume Next
    End Function

    Public Function WordsOnly(ByVal txt As String, Optional ByVal bForceUpper As Boolean = True) As String

        On Error GoTo errorWordsOnly

        Dim sProper As String = ""
        If bForceUpper Then txt = UCase(txt)
        Dim bReset As Boolean = True
        While Len(txt) > 0
            ' this allows a limited reply to be accepted
            If Char.IsLetterOrDigit(Left(txt, 1)) Then
                If Not bReset Then sProper &= ","
                sProper &= Left(txt, 1)
                bReset = True
            Else
                bReset = False
                ' normal for this to happen. Do we care what's gone by?
            End If
            txt = Mid(txt, 2)
        End While
        Return sProper

        Exit Function
errorWordsOnly:
        DealError(Err.Description & " @ Common.WordsOnly")
        Resume Next
    End Function

    Public Sub SetComboText(ByVal cmb As ComboBox, ByVal sText As String)
        'R This function is used to find a ComboBox item that matches a string.

        On Error GoTo errorSetComboText

        Dim i As Integer
        'R The items in the combo box are searched for an item that is equal to the string.
        For i = 0 To cmb.Items.Count - 1
            If UCase(Left(cmb.Items(i).ToString, Len(sText))) = UCase(sText) Then 'R If a match is found it is made the selected item.
                cmb.SelectedIndex = i
                Exit Sub 'R No errors are returned.
            End If
        Next i
        'R If the item cannot be found then the string is set as the text of the combo box.
        'R  @ No value is returned. An error return has no value.
        cmb.Text = sText

        Exit Sub
errorSetComboText:
        DealError(Err.Description & " @ basCommon.SetComboText")
        Resume Next
    End Sub 'EndSub SetComboText


    Public Sub SetComboId(ByVal cmb As ComboBox, ByVal sId As String)
        'R This function is used to find a ComboBox item that matches an Id . Ids are strings.

        On Error GoTo errorSetComboId

        Dim i As Integer

        'R The items in the combo box are searched for an item that is equal to the string.
        For i = 0 To cmb.Items.Count - 1
            If UCase(cmb.Items(i).Id) = UCase(sId) Then
                cmb.SelectedIndex = i 'R If a match is found it is made the selected item. No error is returned.
                Exit Sub

            End If
        Next

        If sId = "*" Then
            cmb.SelectedIndex = Math.Min(0, cmb.Items.Count - 1)
        Else
            cmb.SelectedIndex = -1
        End If

        'R  @ No value is returned. An error return has no value.
        Exit Sub
errorSetComboId:
        DealError(Err.Description & " @ basCommon.SetComboId")
        Resume Next
    End Sub 'EndSub SetComboId

    Public Function GetComboId(ByVal cmb As System.Windows.Forms.ComboBox) As String
        'R Retrieve the selected Id from a combo box.

        On Error Resume Next
        'R  @2 If there is no selected item then "" is returned.
        If cmb.SelectedItem Is Nothing Then Return ""
        Dim sId As String = ""
        sId = cmb.SelectedItem.Id

        'R  @1 If the Id can be found then the Id of the selected item is returned.
        Return sId

    End Function

    Public Function UncompressFile(ByVal sFilename As String) As String
        ' reads a file compressed and makes it available in memory
        On Error GoTo errorhandler

        Dim fs As FileStream
        Dim sLen As Integer

        Dim decompress As System.IO.Compression.GZipStream
        Dim bufferWrite(0) As Byte
        fs = New FileStream(sFilename, FileMode.Open, FileAccess.Read, FileShare.Read)
        decompress = New System.IO.Compression.GZipStream(fs, System.IO.Compression.CompressionMode.Decompress, False)

        sLen = 1
        If System.IO.File.Exists(sFilename & ".tmp") Then Kill(sFilename & ".tmp")
        Do While sLen > 0
            ReDim bufferWrite(100000)
            sLen = 0
            sLen = decompress.Read(bufferWrite, 0, bufferWrite.Length - 100)
            ReDim Preserve bufferWrite(sLen - 1)
            My.Computer.FileSystem.WriteAllBytes(sFilename & ".tmp", bufferWrite, True)
        Loop

        decompress.Close()
        fs.Close()

        UncompressFile = My.Computer.FileSystem.ReadAllText(sFilename & ".tmp")
        Kill(sFilename & ".tmp")
        Exit Function
errorhandler:
        DealError(Err.Description & " @ basCommon.UncompressFile")
        Resume Next
    End Function

    <Obsolete("This can't be used as it relies too heavily on UK")>
    Public Function CleanTelNo_Deprecated(sTel As String) As String
        On Error GoTo error_CleanTelNo
        Dim s As String
        CleanTelNo_Deprecated = sTel
        sTel = Trim(sTel)
        If Left(sTel, 1) = "+" Then
            sTel = "00" & Mid(sTel, 2)
        End If
        s = DigitsOnly(sTel)
        If Len(s) = 0 Then Return ""
        If Left(s, 4) = "0044" Then
            s = "0" & Mid(s, 5)
            If Left(s, 2) = "00" Then s = Mid(s, 2)
            sTel = s
        ElseIf Left(s, 2) = "44" And Len(s) > 10 Then
            s = "0" & Mid(s, 3)
            If Left(s, 2) = "00" Then s = Mid(s, 2)
            sTel = s
        End If
        CleanTelNo_Deprecated = sTel
        Exit Function
error_CleanTelNo:
        DealError(Err.Description & " @ basCommon.CleanTelNo")
        Resume Next
    End Function

    Public Sub FileUpdate(ByVal fName As String, ByVal byt() As Byte)

        On Error GoTo errorDeal
        If Exist(fName) Then
            If FileLen(fName) = byt.Length Then Exit Sub
        End If
        Dim fWrite As New System.IO.FileStream(fName, IO.FileMode.Create)
        fWrite.Write(byt, 0, byt.Length)
        fWrite.Close()
        Exit Sub

errorDeal:
        DealError(Err.Description & " @ Common.FileUpdate")
        Resume Next
    End Sub

    Public Sub ReplaceBytes(ByVal src() As Byte, ByVal sSearch As String, ByVal sReplace As String)
        On Error GoTo errorDeal
        Dim searchBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(sSearch)
        Dim replaceBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(sReplace)

        Dim searchPos As Integer = 0

        For i As Integer = 0 To src.Length - 1

            If src(i) = searchBytes(searchPos) Then
                If (searchPos = searchBytes.Length - 1) Then

                    System.Buffer.BlockCopy(replaceBytes, 0, src, i - searchPos, replaceBytes.Length)
                    searchPos = 0
                Else
                    searchPos += 1
                End If
            Else
                ' A partial match ends here: the search goes on from the byte after its start.
                i -= searchPos
                searchPos = 0
            End If
        Next
        Exit Sub
errorDeal:
        DealError(Err.Description & " @ Common.ReplaceBytes")
        Resume Next
    End Sub

    Public Function RemoveBrackets(ByVal sText As String) As String
        ' removes brackets from a string "(" ")" "[" "]" "{" "}"
        On Error GoTo error_RemoveBrackets
        Return Replace(Replace(Replace(Replace(Replace(Replace(sText, "(", ""), ")", ""), "[", ""), "]", ""), "{", ""), "}", "")
        Exit Function
error_RemoveBrackets:
        DealError(Err.Description & " @ Common.RemoveBrackets")
        Resume Next
    End Function

End Module
