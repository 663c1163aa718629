Imports System.IO
Imports System.Text

''' <summary>
''' Each call reopens and rescans the whole file, so later edits to it are seen without making a new
''' instance.
''' </summary>
Public Class cIni

    Private ReadOnly sIniFileName As String

    Public Sub New(ByVal strIniFileName As String)
        sIniFileName = strIniFileName
    End Sub

    'Windowsのプライベートプロファイル文字列と同じ読み方で値を返す
    '(ファイル・セクション・キーがなければ既定値)
    Public Function GetIniString(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
        If Not File.Exists(sIniFileName) Then Return sDefault
        Dim bInSection As Boolean = False
        For Each sLine As String In File.ReadAllLines(sIniFileName, Encoding.GetEncoding("Shift-JIS"))
            sLine = sLine.Trim()
            ' Every header line sets or clears bInSection, so only keys up to the next header
            ' count; " [UPDATE] " trims to "[UPDATE]" and its inner "UPDATE" matches "update".
            If sLine.StartsWith("[") AndAlso sLine.EndsWith("]") Then
                bInSection = String.Equals(sLine.Substring(1, sLine.Length - 2).Trim(), sSection, StringComparison.OrdinalIgnoreCase)
            ElseIf bInSection AndAlso sLine.IndexOf("=") > 0 AndAlso _
                   String.Equals(sLine.Substring(0, sLine.IndexOf("=")).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then
                ' The first matching key in the section wins, and an empty value gives "" rather
                ' than sDefault; "APPNAME =  名前 " yields "名前".
                Return sLine.Substring(sLine.IndexOf("=") + 1).Trim()
            End If
        Next
        Return sDefault
    End Function

End Class
