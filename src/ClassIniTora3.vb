''' <summary>
''' Reads the "update" section of an INI file once, in the constructor, into public fields that
''' callers read afterwards.
''' </summary>
Public Class ClassIniTora3
    Inherits cIni

    Public sAppName As String
    Public sList1 As String
    Public sList2 As String
    Public sList3 As String
    Public sExecute As String
    Public sUser As String
    Public sPassword As String
    Public nTimeout As Integer
    Public nOffline As Integer
    Public sBase64ProxyUrl As String
    Public bDisplayUpdateConfirmation As Boolean

    Public Sub New(ByVal strIniFileName As String)
        MyBase.New(strIniFileName)

        sAppName = GetIniString("update", "appname", "No Name")

        sList1 = GetIniString("update", "list", "")
        sList2 = GetIniString("update", "list2", "")
        sList3 = GetIniString("update", "list3", "")

        sExecute = GetIniString("update", "exec", "")
        sUser = GetIniString("update", "user", "")
        sPassword = GetIniString("update", "pass", "")
        ' CInt throws if the stored timeout or offline text is not numeric, so a bad entry stops
        ' construction.
        nTimeout = CInt(GetIniString("update", "timeout", "20"))
        nOffline = CInt(GetIniString("update", "offline", "0"))
        sBase64ProxyUrl = GetIniString("update", "Base64Proxy", "")
        ' Only the exact text "1" turns confirmation on, so "true" or " 1" give False, while the
        ' fallback "1" turns it on.
        bDisplayUpdateConfirmation = (GetIniString("update", "DispConfirmation", "1") = "1")
    End Sub

End Class
