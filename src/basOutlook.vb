' Shared client state lives here: a packet of temporary values, an optional translator behind QT,
' and Is64, which reports whether an installed Outlook is 64-bit. QT returns the text unchanged
' until Translation is assigned. Is64 reads the Outlook "Bitness" registry value for Office 14.0,
' 15.0 and 16.0.
Option Strict Off
Option Explicit On
Imports UCClient.cComponents

Module basOutlook
    Public TempVars As New UCClient.dbPacket

    Public Translation As UCClient.Translation = Nothing
    ''' <summary>
    ''' With no translator set, sText comes back as is, so callers can use QT before Translation is
    ''' assigned; otherwise the accelerator flag and both parameters are passed through.
    ''' </summary>
    Friend Function QT(sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
        If Translation Is Nothing Then
            QT = sText
        Else
            QT = Translation.Translate(sText, bAccelerator, sP1, sP2)
        End If
    End Function
    
    Public Function Is64() As String
        ' Any error is reported through Common.DealError, then Resume Next skips the failing
        ' statement, so a failed registry read just leaves sRes unchanged.
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & " @ devOutlook.Is64")
        Resume Next
L1:
        Dim sRes As String = ""
        ' Checks through the process's default registry view; matching "x64" in any case sets the
        ' result.
        If UCase(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Office\16.0\Outlook", "Bitness", "")) = "X64" Or UCase(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Office\15.0\Outlook", "Bitness", "")) = "X64" Or UCase(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Office\14.0\Outlook", "Bitness", "")) = "X64" Then
            sRes = "64"
        End If
        ' Repeats the checks through the explicit 64-bit view, since a 32-bit process would
        ' otherwise be redirected away from a 64-bit Office's keys.
        Dim K As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64).OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Outlook")
        If Not K Is Nothing Then
            If UCase(K.GetValue("Bitness", "") & "") = "X64" Then
                sRes = "64"
            End If
            K.Close()
        End If
        K = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64).OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Outlook")
        If Not K Is Nothing Then
            If UCase(K.GetValue("Bitness", "") & "") = "X64" Then
                sRes = "64"
            End If
            K.Close()
        End If
        K = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64).OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Outlook")
        If Not K Is Nothing Then
            If UCase(K.GetValue("Bitness", "") & "") = "X64" Then
                sRes = "64"
            End If
            K.Close()
        End If
        ' Gives "64" if any check matched, otherwise an empty string, never "32".
        Return sRes
    End Function
    
End Module
