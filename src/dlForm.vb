Imports System.IO 'クラスの扱いに必要
Imports System.Net 'インターネット関連
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Web

''' <summary>
''' The form only shows progress. All update work runs in bwUpdate's DoWork, and RunWorkerCompleted
''' acts on the result and ends the process.
''' </summary>
Public Class dlForm

    <System.Diagnostics.DebuggerNonUserCode()> _
    Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    <STAThread()> _
    Public Shared Sub Main()
        ' The form never closes itself; the process ends through Environment.Exit in
        ' RunWorkerCompleted.
        Application.Run(My.Forms.dlForm)
    End Sub

    Private Sub dlForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The ReportProgress calls in DoWork need WorkerReportsProgress to be enabled on bwUpdate;
        ' otherwise they throw.
        bwUpdate.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Picks the folder ini and the updater folder, then the list ini, which a command-line
    ''' argument can override. It fetches and compares the list, optionally runs the update, and
    ''' packs four results in a fixed order for RunWorkerCompleted.
    ''' </summary>
    Private Sub bwUpdate_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwUpdate.DoWork
        Dim sBuffer As String = ""
        Dim bExecApplication As Boolean = True
        Dim sMessage As String = ""
        Dim stFile As New Stack
        Dim stFileNoPath As New Stack
        Dim stURL As New Stack
        Dim stSize As New Stack
        Dim stTimestamp As New Stack
        Dim bMustUpdate As Boolean = False
        Dim cIniFld As ClassIniTora3Fld
        Dim sListini As String
        Dim cIniTora3 As ClassIniTora3
        Dim sPathUpdater As String
        ' upd_fld.ini is preferred when it exists; otherwise npu_fld.ini is used.
        If File.Exists(Application.StartupPath + "\upd_fld.ini") Then
            cIniFld = New ClassIniTora3Fld(Application.StartupPath + "\upd_fld.ini")
        Else
            cIniFld = New ClassIniTora3Fld(Application.StartupPath + "\npu_fld.ini")
        End If
        sPathUpdater = Application.StartupPath + "\" + cIniFld.sUpdaterDir
        bwUpdate.ReportProgress(5)

        'iniファイルから情報を取得
        If File.Exists(sPathUpdater + "\tora3.ini") Then
            sListini = sPathUpdater + "\tora3.ini"
        Else
            sListini = sPathUpdater + "\npu.ini"
        End If

        For Each arg As String In My.Application.CommandLineArgs
            ' For "MyConf:D:\conf\my.ini", Substring(7) strips the seven-character prefix. The
            ' path is used only if that file exists, and when several arguments qualify, the last
            ' one wins.
            If arg.IndexOf("MyConf:") = 0 AndAlso File.Exists(arg.Substring(7)) Then
                sListini = arg.Substring(7)
            End If
        Next

        cIniTora3 = New ClassIniTora3(sListini)
        ' A String user state sets the window title in ProgressChanged.
        bwUpdate.ReportProgress(10, cIniTora3.sAppName + "の更新")

        'Listファイルから最新のファイルの保存位置などの情報の読み込み

        With cIniTora3
            ' The returned text is "" on success or the first fetch error. bExecApplication turns
            ' False only when every source fails.
            sMessage = getUpdateInfo(.sUser, .sPassword, .sList1, .sList2, .sList3, .nOffline, sBuffer, bExecApplication)
        End With

        'データを取得するとき，メッセージに取得エラーを返す

        bwUpdate.ReportProgress(15)

        If bExecApplication = False Then
            ' When the fetch fails, nOffline = 1 still lets the application start. Any other value
            ' blocks it, and the error text is shown in brackets.
            If cIniTora3.nOffline = 1 Then
                bExecApplication = True
                sMessage = "更新情報の取得ができませんでした。" + vbLf + "しばらく経ってからお試し下さい。" + vbLf & _
                            "（" + sMessage + "）" + vbLf + vbLf + cIniTora3.sAppName + "は起動します。"
            Else
                sMessage = "更新情報の取得ができませんでした。" + vbLf + "しばらく経ってからお試し下さい。" + vbLf & _
                            "（" + sMessage + "）" + vbLf + vbLf & _
                            "取得できるようになるまで" + cIniTora3.sAppName + "は起動できません。"
            End If

        Else
            ' Clears the fetch text so that only the list's [message] section fills sMessage. The
            ' update is mandatory from the start only when nOffline is 0; otherwise a "$$needed$$"
            ' line can make it mandatory.
            sMessage = ""
            bMustUpdate = (cIniTora3.nOffline = 0)
            Call checkUp2Date(sBuffer, stFile, stFileNoPath, stURL, stSize, stTimestamp, sMessage, bMustUpdate)

            ' When no file differs, doUpdate is skipped and bExecApplication stays True. Any list
            ' message or "not found" notice is then simply shown.
            If stFile.Count > 0 Then
                ' A message supplied by the list takes the place of the built-in prompts.
                If sMessage = "" Then
                    If bMustUpdate = True Then
                        sMessage = "更新が必要なファイルが見つかりました。" + vbCrLf + "更新しないとアプリケーションを起動できません。" + vbCrLf + "更新しますか?"
                    Else
                        sMessage = "更新可能なファイルが見つかりました。" + vbCrLf + "更新しますか?"
                    End If
                End If
                ' An Integer user state becomes the file count in the status label.
                bwUpdate.ReportProgress(20, stFile.Count)
                sMessage = doUpdate(cIniTora3, sPathUpdater, stFile, stFileNoPath, stURL, stSize, stTimestamp, sMessage, bMustUpdate, bExecApplication)
            End If

        End If

        ' RunWorkerCompleted reads these items by index 0 to 3, so their order must not change.
        Dim arInfo As New ArrayList
        arInfo.Add(bExecApplication)
        arInfo.Add(cIniTora3.sExecute)
        arInfo.Add(sMessage)
        arInfo.Add(cIniTora3.sAppName)


        e.Result = arInfo
    End Sub

    ''' <summary>
    ''' Optionally asks for confirmation, then pops one entry from each stack per loop. Each file is
    ''' downloaded to the temp folder, its size checked, copied into the application folder and
    ''' stamped with the list time. Copies that fail are deferred through RunOnce. Finally the start
    ''' permission and the summary message are worked out and returned.
    ''' </summary>
    Private Function doUpdate(ByVal cIniTora3 As ClassIniTora3, ByVal sPathUpdater As String, ByVal stFile As Stack, ByVal stFileNoPath As Stack, ByVal stURL As Stack, ByVal stSize As Stack, ByVal stTimestamp As Stack, ByVal sMessage As String, ByVal bMustUpdate As Boolean, ByRef bExecApplication As Boolean) As String
        Dim oWebClient As New WebClient
        Dim bFileSizeError As Boolean = False
        Dim bError As Boolean = False
        Dim bFileCopyError As Boolean = False
        Dim sFile As String
        Dim sFileNoPath As String
        Dim sSaveFolder As String = Path.GetTempPath + "\"
        oWebClient.Credentials = New NetworkCredential(cIniTora3.sUser, cIniTora3.sPassword)
        doUpdate = ""

        ' The caller only calls this when files are pending, so this test holds on that path.
        If stURL.Count > 0 Then
            If cIniTora3.bDisplayUpdateConfirmation = True Then
                ' Any answer other than Yes jumps to cancel_update.
                If MessageBox.Show(sMessage, cIniTora3.sAppName + "の更新", MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly) <> Windows.Forms.DialogResult.Yes Then GoTo cancel_update
            End If
            'コピーできなかったファイルはRunOnceのレジストリにコピーするコマンドを追加
            While stURL.Count <> 0
                ' All five stacks were pushed together, so these pops belong to the same file.
                ' Files are handled in reverse list order.
                Dim sURL As String = stURL.Pop
                sFile = stFile.Pop
                sFileNoPath = stFileNoPath.Pop
                Dim nSize As Integer = stSize.Pop
                Dim sTimestamp As String = stTimestamp.Pop
                Dim bSaveError As Boolean
                If Directory.Exists(sSaveFolder) Then
                    bSaveError = saveFile(cIniTora3, sSaveFolder, sFileNoPath, oWebClient, sURL, sMessage)
                Else
                    bSaveError = True
                    sMessage = "保存先ファイル名：" & sSaveFolder & sFileNoPath & vbLf & vbLf & "エラーの内容：フォルダがありません"
                End If
                ' A save error skips the size check and copy. bError is set but bFileSizeError is
                ' not, so the summary reports a storage failure.
                If bSaveError = True Then
                    bError = True
                    GoTo skip
                End If

                'ファイルをコピー
                'ファイルを消す
                Dim fiDownloaded As New FileInfo(sSaveFolder & sFileNoPath)
                ' The download must match the listed size exactly. On a mismatch the temp file
                ' stays where it is, and the failure counts as a download error.
                If fiDownloaded.Length = nSize Then
                    Try
                        File.Copy(sSaveFolder & sFileNoPath, Path.Combine(Application.StartupPath, sFile), True)
                        fiDownloaded = New FileInfo(Path.Combine(Application.StartupPath, sFile))
                        ' Stamping the list time means the next checkUp2Date sees equal times and
                        ' the same length, so it finds no difference.
                        fiDownloaded.LastWriteTime = sTimestamp
                        File.Delete(sSaveFolder & sFileNoPath)
                    Catch exError As Exception

                        ' The copy failed. The temp file is kept and stamped, and RunOnce entries
                        ' will copy and then delete it at the next logon. The entry names use
                        ' sFileNoPath with backslashes replaced.
                        bFileCopyError = True

                        fiDownloaded = New FileInfo(sSaveFolder & sFileNoPath)
                        fiDownloaded.LastWriteTime = sTimestamp

                        setRunOnce("copy_" + sFileNoPath.Replace("\", "-"), Environment.GetEnvironmentVariable("ComSpec") + " /c copy """ & sSaveFolder & sFileNoPath & """ """ & Application.StartupPath & "\" & sFile & """")
                        setRunOnce("del_" + sFileNoPath.Replace("\", "-"), Environment.GetEnvironmentVariable("ComSpec") + " /c del """ & sSaveFolder & sFileNoPath & """")
                    End Try
                Else
                    bFileSizeError = True
                    bError = True
                End If
skip:
                ' With three files, the remaining counts 2, 1 and 0 give 15 + 80/3 ≈ 41.7 (rounded
                ' to 42), 55 and 95.
                bwUpdate.ReportProgress(15 + 80 / (stURL.Count + 1))
            End While

            ' Not binds tighter than And, and And binds tighter than Or. So an optional update
            ' always allows the start, and a mandatory one allows it only with no error and no
            ' deferred copy.
            bExecApplication = Not bError And Not bFileCopyError And bMustUpdate Or Not bMustUpdate
            If bExecApplication = True Then
                If bError = True Then
                    If bFileSizeError = True Then
                        sMessage = "ダウンロードに失敗しています。" + vbLf + "この状態が何度も続くようでしたらアプリケーションの開発元にお問い合わせ下さい。" & vbLf & _
                                   cIniTora3.sAppName + "を起動します。"
                    Else
                        sMessage = "ファイルの保存に失敗しています。" + vbLf + "ファイルの書き込み権限やディスクの空き容量が十分にあるかをご確認下さい。" & vbLf & _
                                   cIniTora3.sAppName + "を起動します。"
                    End If
                ElseIf bFileCopyError = True Then
                    sMessage = "一部のファイルはWindowsの再起動後に更新されます。" + vbLf + cIniTora3.sAppName + "を起動します。"
                Else
                    ' Success is announced only when confirmation was asked. Otherwise the empty
                    ' message means no dialog is shown.
                    If cIniTora3.bDisplayUpdateConfirmation = True Then
                        sMessage = "更新が完了しました。" & vbLf & cIniTora3.sAppName & "を起動します。"
                    Else
                        sMessage = ""
                    End If
                End If
            Else
                If bError = True Then
                    If bFileSizeError = True Then
                        sMessage = "ダウンロードに失敗しています。" + vbLf + "この状態が何度も続くようでしたらアプリケーションの開発元にお問い合わせ下さい。" & vbLf & _
                                   "更新が完了するまで" + cIniTora3.sAppName + "は起動できません。"
                    Else
                        sMessage = "ファイルの保存に失敗しています。" + vbLf + "ファイルの書き込み権限やディスクの空き容量が十分にあるかをご確認下さい。" & vbLf & _
                                   "更新が完了するまで" + cIniTora3.sAppName + "は起動できません。"
                    End If
                Else
                    ' This branch is reached only for a mandatory update that had deferred copies
                    ' and no other error.
                    sMessage = "一部のファイルはWindowsの再起動後に更新されます。" & vbLf & _
                               "更新が完了するまで" + cIniTora3.sAppName + "は起動できません。"
                End If
            End If
            ' Skips the cancel handling once the loop has run.
            GoTo completed

            '更新しなかったときの処理
cancel_update:
            ' After a refusal, the application may start only when the update was optional.
            bExecApplication = Not bMustUpdate
            If bExecApplication = True Then
                sMessage = "更新しませんでした。" + vbLf + "できるだけ早めに更新して下さい。"
            Else
                sMessage = "更新しませんでした。" + vbLf + "更新が完了するまで" + cIniTora3.sAppName + "は起動できません。"
            End If
        End If
completed:

        doUpdate = sMessage

    End Function

    ''' <summary>
    ''' Returns True on failure and False (the default) on success, writing the error text into
    ''' sMessage. It first checks that the folder can be written to by creating and deleting
    ''' try.txt. It then downloads with WebClient, and if that fails, fetches Base64 text through
    ''' getStringByIE from sBase64ProxyUrl with the URL-encoded address.
    ''' </summary>
    Private Function saveFile(ByVal cIniTora3 As ClassIniTora3, ByVal sSaveFolder As String, ByVal sFileNoPath As String, ByVal oWebClient As System.Net.WebClient, ByVal sURL As String, ByRef sMessage As String) As Boolean
        Try
            '存在しないフォルダに保存したりした場合にエラーが発生する
            '書き込み権限の無いフォルダに保存した場合にエラーが発生する
            Dim fsDownloaded As New FileStream(sSaveFolder + "try.txt", FileMode.Create)
            fsDownloaded.Close()
            File.Delete(sSaveFolder + "try.txt")
            Try
                oWebClient.DownloadFile(sURL, sSaveFolder + sFileNoPath)
            Catch exError As Exception
                Try
                    Dim sFileBase64 As String = getStringByIE(cIniTora3.sBase64ProxyUrl + "?file=" + HttpUtility.UrlEncode(sURL))
                    ' Text that is not valid Base64 throws here and is reported as a download
                    ' failure by the handler below.
                    Dim arFileBytes As Byte() = Convert.FromBase64String(sFileBase64)

                    fsDownloaded = New FileStream(sSaveFolder + sFileNoPath, FileMode.Create, FileAccess.Write)
                    Try
                        fsDownloaded.Write(arFileBytes, 0, arFileBytes.Length)
                    Finally
                        fsDownloaded.Close()
                    End Try

                Catch exException As Exception
                    'ダウンロードエラー
                    saveFile = True
                    sMessage = "保存先ファイル名：" + sSaveFolder + sFileNoPath + vbLf + vbLf + "エラーの内容：ダウンロードもしくはダウンロード後の保存に失敗しました"
                End Try

            End Try

        Catch exError As Exception

            '書き込み権限が無いフォルダに保存しようとしている
            saveFile = True
            sMessage = "保存先ファイル名：" + sSaveFolder + sFileNoPath + vbLf + vbLf + "エラーの内容：このフォルダへの書き込み権限がありません"

        End Try
    End Function

    ''' <summary>
    ''' Writes a command under the current user's RunOnce key, which Windows runs once at the next
    ''' logon and then removes.
    ''' </summary>
    Private Sub setRunOnce(ByVal sName As String, ByVal sValue As String)
        Dim rkRunOnce As RegistryKey = Microsoft.Win32.Registry.CurrentUser. _
            OpenSubKey("Software\Microsoft\Windows\CurrentVersion\RunOnce", True)
        rkRunOnce.SetValue(sName, sValue)

        rkRunOnce.Close()
    End Sub

    Private Sub bwUpdate_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bwUpdate.ProgressChanged
        Try
            ' A value outside the bar's range throws, and the bar is then filled to 100.
            pbUpdate.Value = e.ProgressPercentage
        Catch exError As Exception
            pbUpdate.Value = 100
        End Try

        If TypeOf e.UserState Is String Then
            Me.Text = e.UserState
        ElseIf TypeOf e.UserState Is Integer Then
            Me.lblStatus.Text = CInt(e.UserState).ToString + "個のファイルを更新中です"
        End If

    End Sub

    Private Sub bwUpdate_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwUpdate.RunWorkerCompleted
        ' A DoWork exception is shown, and the process exits with code 0, since False converts to
        ' 0.
        If e.Error IsNot Nothing Then
            MessageBox.Show(e.Error.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            Environment.Exit(False)
        End If
        ' These indices match the order in which DoWork filled the list.
        Dim bExecApplication As Boolean = CType(e.Result, ArrayList)(0)
        Dim sExecute As String = CType(e.Result, ArrayList)(1)
        Dim sMessage As String = CType(e.Result, ArrayList)(2)
        Dim sAppName As String = CType(e.Result, ArrayList)(3)

        If sMessage <> "" Then
            MessageBox.Show(sMessage, sAppName + "の更新", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
        End If
        If bExecApplication = True AndAlso sExecute <> "" Then
            Process.Start(Path.Combine(Application.StartupPath, sExecute))
        End If
        ' True converts to -1 in VB, so the exit code is -1 when the application may run and 0
        ' when it may not.
        Environment.Exit(bExecApplication)

    End Sub
End Class
