Imports System.IO
Imports System.Net
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit

'プログラムの仕事ごとに一つずつ、dlForm がつなぐとおりにプログラムのコードを通す
Public Class UpdaterTests
    Implements IDisposable

    Private ReadOnly sFolder As String = NewFolder()
    'リストの中の sFolder (プログラムのフォルダからの相対パス)
    Private ReadOnly sDir As String = Path.GetFileName(sFolder) & "/"

    Public Sub Dispose() Implements IDisposable.Dispose
        DeleteFolders()
    End Sub

    '更新が必要な sPath (サーバー側 3 バイト、ローカルの b.txt は古い)のリストを用意する。sWrongSize はリストと大きさが違い、先に処理される
    Private Function OutdatedList(ByVal nSize As Integer, Optional ByVal sPath As String = "b.txt", Optional ByVal sWrongSize As String = "") As String
        ' b.txt holds "old" dated 2025, earlier than the list's 2026/01/02 03:04:05, so the list
        ' makes it due by date.
        File.WriteAllText(Path.Combine(sFolder, "b.txt"), "old")
        File.SetLastWriteTime(Path.Combine(sFolder, "b.txt"), New Date(2025, 1, 1))
        ' The served copy lives in another new folder, so the download source is not the file
        ' being replaced.
        Dim sServed As String = Path.Combine(NewFolder(), "b.txt")
        File.WriteAllText(sServed, "new")
        ' nSize is the size the list claims; the served "new" is 3 bytes, so 3 matches and other
        ' values do not.
        Dim sList As String = "[update]" & vbLf & sDir & sPath & "?" & UrlOf(sServed) & "?2026/01/02?03:04:05?" & nSize & vbLf
        ' Entries are stacked, so this one, written after the main entry, is taken off first.
        If sWrongSize <> "" Then sList = sList & sDir & sWrongSize & "?" & UrlOf(sServed) & "?2026/01/02?03:04:05?4" & vbLf
        Return WriteList(sFolder, sList)
    End Function

    <Fact>
    Public Sub StartShowsDialogAndThenAppName()
        Dim oForm As New SyvoFen.dlForm
        Assert.Equal("プログラムの自動更新", oForm.Text)
        Assert.Equal("最新のファイルがないか確認しています...", oForm.lblStatus.Text)
        ' offline=1 with an unreachable list lets DoWork finish, after which the title reads
        ' <appname>の更新.
        RunDoWork(sFolder, "appname=Upd" & vbLf & "list=" & UNREACHABLE & vbLf & "offline=1", oForm)
        Assert.Equal("Updの更新", oForm.Text)
    End Sub

    <Fact>
    Public Sub Tora3IniComesBeforeNpuIni()
        ' tora3.ini uses [Update] and spaced keys, and its values must win over npu.ini's
        ' appname=npu.
        File.WriteAllText(Path.Combine(sFolder, "tora3.ini"), "[Update]" & vbLf & "AppName = 寅" & vbLf & "list=" & UNREACHABLE & vbLf & "exec=app.exe", SJIS)
        Dim arResult As ArrayList = RunDoWork(sFolder, "appname=npu")
        Assert.Equal("寅", arResult(3))
        Assert.Equal("app.exe", arResult(1))
    End Sub

    <Fact>
    Public Sub ListFallsBackToList2AndReadsShiftJIS()
        Dim sList As String = WriteList(sFolder, "[message]" & vbLf & "最新です")
        ' The first list cannot be fetched, so list2 is read; it has only a [message] section,
        ' whose Shift-JIS text comes back as the message.
        Dim arResult As ArrayList = RunDoWork(sFolder, "list=" & UNREACHABLE & vbLf & "list2=" & sList)
        Assert.Equal("最新です", arResult(2))
    End Sub

    <Fact>
    Public Sub ListWithoutSchemeIsReadThroughInternetExplorer()
        Dim sList As String = WriteList(sFolder, "[message]" & vbLf & "最新です").Substring("http://".Length)
        Dim arResult As ArrayList = Nothing
        Assert.False(Answering("getStringByIE", "Return", Sub() arResult = RunDoWork(sFolder, "list=" & sList)))
        Assert.Equal(True, arResult(0))
        Assert.Equal("最新です", arResult(2))
    End Sub

    <Fact>
    Public Sub UnreachableListLetsStartOnlyWhenOffline()
        ' All three list addresses fail, so only the offline setting decides whether the program
        ' may start.
        Dim sLists As String = "appname=Upd" & vbLf & "list=" & UNREACHABLE & vbLf & "list2=" & UNREACHABLE & vbLf & "list3=" & UNREACHABLE & vbLf
        Dim arResult As ArrayList = RunDoWork(sFolder, sLists & "offline=1")
        Assert.Equal(True, arResult(0))
        Assert.StartsWith("更新情報の取得ができませんでした。", arResult(2))
        Assert.EndsWith("Updは起動します。", arResult(2))
        arResult = RunDoWork(sFolder, sLists & "offline=0")
        Assert.Equal(False, arResult(0))
        Assert.EndsWith("取得できるようになるまでUpdは起動できません。", arResult(2))
    End Sub

    <Fact>
    Public Sub UpdateReplacesOutdatedFileAfterYes()
        Dim oForm As New SyvoFen.dlForm
        Dim sIni As String = "appname=Upd" & vbLf & "list=" & OutdatedList(3)
        Dim arResult As ArrayList = Nothing
        ' Return answers the confirmation window, whose title starts with the app name.
        Answering("Upd", "Return", Sub() arResult = RunDoWork(sFolder, sIni, oForm))
        Assert.Equal("new", File.ReadAllText(Path.Combine(sFolder, "b.txt")))
        ' The replaced file takes the list's date and time, not the download time.
        Assert.Equal(New Date(2026, 1, 2, 3, 4, 5), File.GetLastWriteTime(Path.Combine(sFolder, "b.txt")))
        Assert.Equal("1個のファイルを更新中です", oForm.lblStatus.Text)
        Assert.Equal(True, arResult(0))
        Assert.Equal("更新が完了しました。" & vbLf & "Updを起動します。", arResult(2))
    End Sub

    <Fact>
    Public Sub FileInSubfolderIsNotFetchedAgain()
        Directory.CreateDirectory(Path.Combine(sFolder, "sub"))
        Dim sServed As String = Path.Combine(NewFolder(), "lib.dll")
        File.WriteAllText(sServed, "lib")
        Dim sList As String = "[update]" & vbLf & sDir & "sub/lib.dll?" & UrlOf(sServed) & "?2026/01/02?03:04:05?3" & vbLf
        ' DispConfirmation=0 skips the dialog, so no Answering is needed, and the message is
        ' expected to be empty.
        Dim arResult As ArrayList = RunDoWork(sFolder, "DispConfirmation=0" & vbLf & "list=" & WriteList(sFolder, sList))
        Assert.Equal("", arResult(2))
        Assert.Equal("lib", File.ReadAllText(Path.Combine(sFolder, "sub", "lib.dll")))
        Dim stFile As New Stack
        ' Rechecking the same list after the download must find the file in sub up to date by date
        ' and size.
        SyvoFen.ModuleUpdate.checkUp2Date(sList, stFile, New Stack, New Stack, New Stack, New Stack, "", False)
        Assert.Empty(stFile)
    End Sub

    <Fact>
    Public Sub DeclineStartsOnlyWhenNotCompulsory()
        ' offline= is left open and completed with 0 or 1 for each run.
        Dim sIni As String = "appname=Upd" & vbLf & "list=" & OutdatedList(3) & vbLf & "offline="
        Dim arResult As ArrayList = Nothing
        ' Tab moves focus to the second button before Return, so the update is declined.
        Answering("Upd", "Tab Return", Sub() arResult = RunDoWork(sFolder, sIni & "0"))
        Assert.Equal(False, arResult(0))
        Assert.Equal("更新しませんでした。" & vbLf & "更新が完了するまでUpdは起動できません。", arResult(2))
        Answering("Upd", "Tab Return", Sub() arResult = RunDoWork(sFolder, sIni & "1"))
        Assert.Equal(True, arResult(0))
        Assert.Equal("更新しませんでした。" & vbLf & "できるだけ早めに更新して下さい。", arResult(2))
        ' Neither decline touched the local file.
        Assert.Equal("old", File.ReadAllText(Path.Combine(sFolder, "b.txt")))
    End Sub

    <Fact>
    Public Sub DirectDownloadFailureGoesThroughBase64Proxy()
        ' The proxy runs in this process on a background thread at a free port.
        Dim nPort As Integer = FreePort()
        Dim tProxy As New Thread(Sub() Base64Proxy.Program.Main({nPort.ToString()}))
        tProxy.IsBackground = True
        tProxy.Start()
        File.WriteAllText(Path.Combine(sFolder, "proxy.ini"), "[update]" & vbLf & "Base64Proxy=http://127.0.0.1:" & nPort & "/")
        Dim sServed As String = Path.Combine(NewFolder(), "e.bin")
        ' Bytes 0 and 255 check that the Base64 route returns binary content exactly.
        File.WriteAllBytes(sServed, {0, 1, 2, 255})
        Dim oWebClient As New FailingWebClient
        ' The folder is passed with a trailing separator, as saveFile expects it.
        Dim sSaveFolder As String = sFolder & Path.DirectorySeparatorChar
        ' The arguments are ini, folder, file name, client, URL and error text; False means no
        ' error.
        Dim bError As Object = Invoke(New SyvoFen.dlForm, "saveFile", New SyvoFen.ClassIniTora3(Path.Combine(sFolder, "proxy.ini")), sSaveFolder, "e.bin", oWebClient, UrlOf(sServed), "")
        Assert.Equal(False, bError)
        Assert.Equal(New Byte() {0, 1, 2, 255}, File.ReadAllBytes(Path.Combine(sFolder, "e.bin")))
    End Sub

    '直接のダウンロードが必ず失敗する WebClient
    Private Class FailingWebClient
        Inherits WebClient
        ''' <summary>
        ''' Every request throws before connecting, which forces saveFile onto the Base64Proxy
        ''' route.
        ''' </summary>
        Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
            Throw New WebException("direct download fails")
        End Function
    End Class

    <Fact>
    Public Sub DownloadFaultsHaveTheirOwnMessage()
        'c.txt の失敗は、あとの b.txt の成功で消えない
        Dim arResult As ArrayList = RunDoWork(sFolder, "appname=Upd" & vbLf & "DispConfirmation=0" & vbLf & "list=" & OutdatedList(3, "b.txt", "c.txt"))
        ' b.txt is still replaced even though the c.txt download failed before it.
        Assert.Equal("new", File.ReadAllText(Path.Combine(sFolder, "b.txt")))
        Assert.Equal(False, arResult(0))
        Assert.StartsWith("ダウンロードに失敗しています。", arResult(2))
        Assert.EndsWith("更新が完了するまでUpdは起動できません。", arResult(2))
        ' The folder none does not exist; args is kept as an array because reflection copies the
        ' ByRef error text back into args(5).
        Dim args As Object() = {New SyvoFen.ClassIniTora3(""), Path.Combine(sFolder, "none") & Path.DirectorySeparatorChar, "b.txt", New WebClient, UNREACHABLE, ""}
        Assert.Equal(True, Invoke(New SyvoFen.dlForm, "saveFile", args))
        Assert.EndsWith("エラーの内容：このフォルダへの書き込み権限がありません", args(5))
    End Sub

    <Fact>
    Public Sub FileThatCannotBeCopiedIsLeftForRunOnce()
        ' Creating the RunOnce key up front lets the program add its values under it.
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\RunOnce").Close()
        'フォルダ f がファイルなので f/b.txt にはコピーできない
        Dim sList As String = OutdatedList(3, "f/b.txt")
        ' A plain file named f stops f/b.txt from being created, which forces the RunOnce path.
        File.WriteAllText(Path.Combine(sFolder, "f"), "")
        Dim arResult As ArrayList = RunDoWork(sFolder, "appname=Upd" & vbLf & "DispConfirmation=0" & vbLf & "offline=1" & vbLf & "list=" & sList)
        Assert.Equal(True, arResult(0))
        Assert.Equal("一部のファイルはWindowsの再起動後に更新されます。" & vbLf & "Updを起動します。", arResult(2))
        ' The download is left in the temp folder, carrying the list's timestamp.
        Dim sTemp As String = Path.Combine(Path.GetTempPath(), "b.txt")
        Assert.Equal(New Date(2026, 1, 2, 3, 4, 5), File.GetLastWriteTime(sTemp))
        File.Delete(sTemp)
        Using oKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\RunOnce", True)
            Assert.Contains(" /c copy ", oKey.GetValue("copy_b.txt"))
            Assert.Contains(" /c del ", oKey.GetValue("del_b.txt"))
            ' Removing both values keeps RunOnce clean for the next run.
            oKey.DeleteValue("copy_b.txt")
            oKey.DeleteValue("del_b.txt")
        End Using
    End Sub

    <Fact>
    Public Sub BuiltProgramStartsExecOnlyWhenItMayStart()
        ' Copying the built program into sFolder makes sFolder its program folder.
        File.Copy(GetType(SyvoFen.dlForm).Assembly.Location, Path.Combine(sFolder, "SyvoFen.exe"))
        ' app.sh writes started.txt beside itself, which is how the test sees that exec ran.
        File.WriteAllText(Path.Combine(sFolder, "app.sh"), "#!/bin/sh" & vbLf & "echo started > ""$(dirname ""$0"")/started.txt""" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(sFolder, "app.sh")).WaitForExit()
        Dim sIni As String = "[update]" & vbLf & "appname=Upd" & vbLf & "exec=app.sh" & vbLf
        Dim sUnreachable As String = "list=" & UNREACHABLE & vbLf & "list2=" & UNREACHABLE & vbLf & "list3=" & UNREACHABLE & vbLf
        '大きさが数字でないリストでは作業中に例外が起き、そのメッセージを出して起動しない
        Dim sBadList As String = "list=" & WriteList(sFolder, "[update]" & vbLf & "b.txt?h/b?2026/01/02?03:04:05?x") & vbLf
        'カレントディレクトリは一時フォルダ、exec はプログラムのフォルダのもの
        For Each oCase In {Tuple.Create(sUnreachable & "offline=0", 0), Tuple.Create(sUnreachable & "offline=1", 255), Tuple.Create(sBadList & "offline=1", 0)}
            ' Cases: offline=0 with unreachable lists exits 0 without starting, offline=1 exits
            ' 255 and starts app.sh, and a non-numeric size exits 0 despite offline=1.
            File.Delete(Path.Combine(sFolder, "started.txt"))
            File.WriteAllText(Path.Combine(sFolder, "my.ini"), sIni & oCase.Item1)
            Dim pUpdater As Process = Nothing
            Answering("Upd", "Return", Sub()
                                           ' MyConf: points the program at my.ini, and the temp
                                           ' working directory checks that exec is found from the
                                           ' program folder.
                                           pUpdater = Process.Start(New ProcessStartInfo("mono", Path.Combine(sFolder, "SyvoFen.exe") & " MyConf:" & Path.Combine(sFolder, "my.ini")) With {.UseShellExecute = False, .WorkingDirectory = Path.GetTempPath()})
                                           ' A stuck run is killed after 30 s, so the loop always
                                           ' reaches its asserts.
                                           If Not pUpdater.WaitForExit(30000) Then pUpdater.Kill()
                                           pUpdater.WaitForExit()
                                       End Sub)
            ' app.sh may still be writing after the updater exits, so the check waits half a
            ' second.
            Thread.Sleep(500)
            Assert.Equal(oCase.Item2, pUpdater.ExitCode)
            Assert.Equal(oCase.Item2 = 255, File.Exists(Path.Combine(sFolder, "started.txt")))
        Next
    End Sub

End Class
