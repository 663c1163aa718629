''' <summary>
''' Reads the updater folder from the INI "update" section during construction, with "." as
''' fallback.
''' </summary>
Public Class ClassIniTora3Fld
    Inherits cIni

    Public sUpdaterDir As String


    Public Sub New(ByVal strIniFileName As String)
        MyBase.New(strIniFileName)

        sUpdaterDir = GetIniString("update", "updaterdir", ".")

    End Sub

End Class
