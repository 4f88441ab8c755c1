' Speaks text through two screen-reader client libraries. Leer sends a BSTR copy of the text to
' the speakText entry, then passes the plain string to the second library's say function.
Imports System.Runtime.InteropServices
Module ModuleLectores
    ''' <summary>
    ''' Say32 and Say64 bind the same entry point in differently named DLLs, and both take the
    ''' string pointer as a 64-bit integer.
    ''' </summary>
    Declare Function Say32 Lib "nvdaControllerClient32.dll" _
                                       Alias "nvdaController_speakText" (ByVal StrToSpeak As Long) As Long
    Declare Function Say64 Lib "nvdaControllerClient64.dll" _
                                   Alias "nvdaController_speakText" (ByVal StrToSpeak As Long) As Long
    Declare Function Say Lib "jfwapi32.dll" _
        Alias "JFWSayString" (ByVal lpszStrinToSpeak As String, _
        ByVal bInterrupt As Boolean) As Boolean

    Sub Leer(ByVal Texto As String)
        Dim a As IntPtr
        Dim klucz As Microsoft.Win32.RegistryKey
        a = Marshal.StringToBSTR(Texto)
        ' Reads the processor identifier and checks it for "x86".
        klucz = Microsoft.Win32.Registry.LocalMachine.OpenSubKey _
            ("Hardware\Description\System\CentralProcessor\0")
        Dim ret As String = klucz.GetValue("Identifier").ToString()
        klucz.Close()
        If ret.Contains("x86") Then
            Say32(a.ToInt64)
        Else
            Say32(a.ToInt64)
        End If
        ' The BSTR is freed only after the speak call has returned.
        Marshal.FreeBSTR(a)
        Say(Texto, False)
    End Sub

End Module
