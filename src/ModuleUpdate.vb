Imports System.Windows.Forms 'フォームの取得に必要
Imports System.IO 'クラスの扱いに必要
Imports System.Net 'インターネット関連
Imports System.Text
Imports System.Web
Module ModuleUpdate

    ''' <summary>
    ''' Reads the list text section by section. Lines under [update] describe files, lines under
    ''' [message] are added to sMessage, and lines under [others] are ignored. Each file that is
    ''' missing or out of date is pushed onto all five stacks together, so items at the same depth
    ''' in the stacks belong to one file.
    ''' </summary>
    Public Sub checkUp2Date(ByVal sBuffer As String, ByRef stFile As Stack, ByRef stFileNoPath As Stack, ByRef stURL As Stack, ByRef stSize As Stack, _
                            ByVal stTimestamp As Stack, ByRef sMessage As String, ByRef bMustUpdate As Boolean)
        Dim bDiff As Boolean
        Dim fiUpdate As FileInfo
        Dim nSection As Integer = 0
        Dim sFile As String
        Dim sURL As String
        Dim sDate As String
        Dim sTime As String
        Dim sFileNoPath As String
        Dim arInfo() As String
        Dim nSize As Integer

        ' The text is split on LF alone. getStringByIE turns CRLF into LF before it returns, so
        ' text fetched that way splits into clean lines.
        For Each sLine As String In sBuffer.Split(vbLf)
            bDiff = False

            ' A header line switches the section and then falls through to the section handling
            ' below. Under [update], the header splits into fewer than five fields and is skipped.
            Select Case sLine.ToLower
                Case "[update]"
                    nSection = 1
                Case "[message]"
                    nSection = 2
                Case "[others]"
                    nSection = 3
            End Select

            Select Case nSection
                Case 1
                    'sLine(ファイルのパス?ダウンロードするURL?更新日付?更新時間?ファイルサイズ)
                    'arInfo(0~4)

                    arInfo = sLine.Split("?")

                    ' Lines with fewer than five "?" fields are not file entries. If the first
                    ' field is "$$needed$$", bMustUpdate is switched on; blank lines are simply
                    ' skipped.
                    If arInfo.GetLength(0) < 5 Then
                        If arInfo(0) = "$$needed$$" Then bMustUpdate = True
                        Continue For
                    End If

                    'arInfo(0) のフォルダ区切りをこの環境のものにする
                    sFile = arInfo(0).Replace("/", Path.DirectorySeparatorChar)
                    ' For "sub/a.dll", sFile becomes "sub\a.dll" on Windows and sFileNoPath
                    ' becomes "a.dll". A name with no separator gives -1 + 1 = 0, so the whole
                    ' name is kept.
                    sFileNoPath = sFile.Substring(sFile.LastIndexOf(Path.DirectorySeparatorChar) + 1)
                    ' Entries whose path resolves outside the application folder are dropped
                    ' before anything is pushed.
                    If Not isInsideBase(sFile) Then Continue For
                    sURL = arInfo(1)
                    If sURL.IndexOf("http://") < 0 And sURL.IndexOf("https://") < 0 Then
                        sURL = "http://" + sURL
                    End If
                    '日付,時刻,サイズ
                    sDate = arInfo(2)
                    sTime = arInfo(3)
                    ' If the size field is not an integer, CType throws outside the Try below, and
                    ' the exception reaches the caller.
                    nSize = CType(arInfo(4), Integer)

                    Try
                        fiUpdate = New FileInfo(Path.Combine(Application.StartupPath, sFile))
                        ' The date and time text is joined with a space and converted to a date.
                        ' The file counts as changed if the local copy is older, or if the times
                        ' are equal but the lengths differ. A missing file reports a very early
                        ' last-write time, so the first test is true and OrElse never reads its
                        ' Length.
                        If fiUpdate.LastWriteTime < sDate + " " + sTime OrElse (fiUpdate.LastWriteTime = sDate + " " + sTime AndAlso fiUpdate.Length <> nSize) Then
                            bDiff = True
                        End If

                    Catch exError As Exception
                        ' Any other exception, such as date text that cannot be converted, also
                        ' marks the file as changed.
                        bDiff = True
                    End Try

                    If bDiff = True Then
                        stURL.Push(sURL)
                        stFile.Push(sFile)
                        stFileNoPath.Push(sFileNoPath)
                        stSize.Push(nSize)
                        stTimestamp.Push(sDate + " " + sTime)
                    End If
                    Continue For
                Case 2

                Case Else
                    Continue For
            End Select
            ' The [message] header line reaches this branch too, so it is filtered out here. Every
            ' other line in that section is appended with CRLF.
            If sLine.ToLower <> "[message]" Then
                sMessage = sMessage + sLine + vbCrLf
            End If
        Next

        ' Removes the trailing line breaks left by the last appended line.
        sMessage = sMessage.TrimEnd(vbCr, vbLf)

        ' nSection stays 0 only when no header was ever seen. In that case a "not found" notice
        ' replaces any text.
        If nSection = 0 Then
            sMessage = "更新情報が見つかりませんでした。"
        End If

    End Sub

    ''' <summary>
    ''' Rooted paths are refused. Otherwise the base folder is normalised to end in exactly one
    ''' separator, and the combined path must start with it (ignoring case) and be longer than it.
    ''' With base "C:\App\", "..\x.dll" resolves to "C:\x.dll" and is refused. Any exception, such
    ''' as invalid path characters, also gives False.
    ''' </summary>
    Private Function isInsideBase(ByVal sRelative As String) As Boolean
        'アプリケーションのフォルダ内を指す相対パスのみ受け付ける
        Try
            If Path.IsPathRooted(sRelative) Then Return False
            Dim sBase As String = Path.GetFullPath(Application.StartupPath).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar
            Dim sFull As String = Path.GetFullPath(Path.Combine(sBase, sRelative))
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) AndAlso sFull.Length > sBase.Length
        Catch exPath As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tries the three list URLs through WebClient, decoding each as Shift-JIS, and then the same
    ''' three through getStringByIE. The first success wins. Only when all six fail is
    ''' bExecApplication set to False and the message of the first WebClient error returned;
    ''' otherwise the result stays "".
    ''' </summary>
    Public Function getUpdateInfo(ByVal sUser As String, ByVal sPassword As String, _
                                    ByVal sList1 As String, ByVal sList2 As String, ByVal sList3 As String, ByVal nOffline As Integer, _
                                    ByRef sBuffer As String, ByRef bExecApplication As Boolean) As String

        'Listファイルから最新のファイルの保存位置などの情報の読み込み
        'データを取得するとき，メッセージに取得エラーを返す
        Dim oWebClient As New WebClient

        getUpdateInfo = ""

        '認証対応
        Try
            ' A failure to set credentials is ignored, and the downloads go ahead without them.
            oWebClient.Credentials = New NetworkCredential(sUser, sPassword)
        Catch exCredential As Exception
        End Try

        'Listファイルをダウンロードする処理
        Try
            sBuffer = Encoding.GetEncoding("Shift-JIS").GetString(oWebClient.DownloadData(sList1))
        Catch exList1 As Exception
            Try
                sBuffer = Encoding.GetEncoding("Shift-JIS").GetString(oWebClient.DownloadData(sList2))
            Catch exList2 As Exception
                Try
                    sBuffer = Encoding.GetEncoding("Shift-JIS").GetString(oWebClient.DownloadData(sList3))
                Catch exList3 As Exception
                    Try
                        sBuffer = getStringByIE(sList1)
                    Catch exIE1 As Exception
                        Try
                            sBuffer = getStringByIE(sList2)
                        Catch exIE2 As Exception
                            Try
                                sBuffer = getStringByIE(sList3)
                            Catch exIE3 As Exception
                                'Listファイルの取得(取込)に失敗しました。
                                bExecApplication = False

                                getUpdateInfo = exList1.Message

                            End Try
                        End Try
                    End Try

                End Try
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Starts the browser through late-bound COM and navigates to the URL. It pumps messages while
    ''' the browser is busy, then returns the page body's innerText with CRLF turned into LF. An
    ''' empty URL returns "" without starting the browser.
    ''' </summary>
    Public Function getStringByIE(ByVal url As String) As String
        'IEオブジェクト作成とナビゲートの完了待ち
        If url <> "" Then
            Dim objIE = CreateObject("InternetExplorer.application")
            objIE.Navigate(url)

            ' Waiting stops after about 10 seconds, and the text is then read in whatever state
            ' the page is in.
            Dim dtimeout As DateTime = DateAdd("s", 10, Now)
            While objIE.Busy = True
                Application.DoEvents()
                If dtimeout < Now Then
                    Exit While
                End If
            End While

            'テキスト取得処理
            Try
                ' Finally quits the browser even when reading the text throws. The exception still
                ' propagates, so getUpdateInfo moves on to its next source.
                getStringByIE = CStr(objIE.document.body.innerText).Replace(vbCrLf, vbLf)
            Finally
                '後始末'objを破棄
                objIE.quit()
                objIE = Nothing
            End Try
            Debug.Print(getStringByIE)
        Else
            getStringByIE = ""

        End If
    End Function

End Module
