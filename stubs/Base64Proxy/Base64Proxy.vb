' Base64 プロキシのスタンドイン(代役)です。saveFile が直接のダウンロードに失敗したときに
' <Base64Proxy>?file=<URLエンコードしたURL> で呼ぶサーバー側スクリプトの代わりに、
' 127.0.0.1 の引数のポートで待ち受け、file の URL を取得してその内容を Base64 テキストで返します。
' 使い方: mono Base64Proxy.exe 8001 (Base64Proxy=http://127.0.0.1:8001/)
Imports System.Net
Imports System.Text

Module Program

    Sub Main(ByVal args As String())
        Dim oListener As New HttpListener
        oListener.Prefixes.Add("http://127.0.0.1:" + args(0) + "/")
        oListener.Start()
        While True
            Dim oContext As HttpListenerContext = oListener.GetContext()
            Dim arBody As Byte()
            Try
                arBody = Encoding.ASCII.GetBytes(Convert.ToBase64String(New WebClient().DownloadData(oContext.Request.QueryString("file"))))
            Catch exError As Exception
                oContext.Response.StatusCode = 502
                arBody = Encoding.UTF8.GetBytes(exError.Message)
            End Try
            oContext.Response.ContentType = "text/plain"
            oContext.Response.OutputStream.Write(arBody, 0, arBody.Length)
            oContext.Response.Close()
        End While
    End Sub

End Module
