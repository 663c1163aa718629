' Internet Explorer のスタンドイン(代役)です。COM も Internet Explorer もない環境で、
' getStringByIE が CreateObject("InternetExplorer.application") で作るオブジェクトの代わりをします。
' getStringByIE が使うメンバー(Navigate, Busy, document.body.innerText, quit)だけを持ち、
' Navigate はページを HTTP で実際に取得します(マシンのプロキシ設定を使います)。
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text

<ProgId("InternetExplorer.application")> _
Public Class InternetExplorerApplication

    Public Busy As Boolean = False
    Public document As New InternetExplorerDocument

    '取得できないページは例外になり、呼び出し元は次の手段に進む
    Public Sub Navigate(ByVal url As String)
        If url.IndexOf("://") < 0 Then url = "http://" + url
        Busy = True
        Dim oWebClient As New WebClient
        oWebClient.Encoding = Encoding.GetEncoding("Shift-JIS")
        document.body.innerText = oWebClient.DownloadString(url)
        Busy = False
    End Sub

    Public Sub quit()
    End Sub

End Class

Public Class InternetExplorerDocument
    Public body As New InternetExplorerBody
End Class

Public Class InternetExplorerBody
    Public innerText As String = ""
End Class
