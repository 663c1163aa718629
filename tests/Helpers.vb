Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

'テストは同じ upd_fld.ini と RunOnce キーを使うので順に実行する
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Helpers

    Public ReadOnly SJIS As Encoding = Encoding.GetEncoding("Shift-JIS")
    ''' <summary>
    ''' Port 1 on loopback serves as a list address that the tests expect to fail to fetch.
    ''' </summary>
    Public Const UNREACHABLE As String = "http://127.0.0.1:1/list.txt"
    Private ReadOnly oServer As New HttpListener
    ''' <summary>
    ''' Module fields initialize in declaration order, so oServer must stay above this line, because
    ''' Serve adds its prefix to oServer and starts it.
    ''' </summary>
    Public ReadOnly ServerUrl As String = Serve()

    Public Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    'このマシンのファイルを ServerUrl & <絶対パス> で配信する
    Private Function Serve() As String
        Serve = "http://127.0.0.1:" & FreePort() & "/"
        oServer.Prefixes.Add(Serve)
        oServer.Start()
        Dim tServer As New Thread(AddressOf ServeFiles) With {.IsBackground = True}
        tServer.Start()
    End Function

    Private Sub ServeFiles()
        While True
            Dim oContext As HttpListenerContext = oServer.GetContext()
            ' The URL path is taken as a local absolute path, so ServerUrl & "tmp/x/list.txt"
            ' returns /tmp/x/list.txt, and a path with no file gets 404.
            Dim sFile As String = oContext.Request.Url.AbsolutePath
            If File.Exists(sFile) Then
                Dim arBody As Byte() = File.ReadAllBytes(sFile)
                oContext.Response.OutputStream.Write(arBody, 0, arBody.Length)
            Else
                oContext.Response.StatusCode = 404
            End If
            oContext.Response.Close()
        End While
    End Sub

    Public Function UrlOf(ByVal sFile As String) As String
        Return ServerUrl & sFile.TrimStart("/"c)
    End Function

    'プログラムのフォルダ(テストでは Application.StartupPath)の中の一時フォルダ
    Public Function NewFolder() As String
        ' A GUID keeps each folder unique, and the syvofen- prefix is what DeleteFolders matches.
        NewFolder = Path.Combine(Application.StartupPath, "syvofen-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(NewFolder)
    End Function

    Public Sub DeleteFolders()
        ' This removes every such folder, including ones another test made, so it relies on tests
        ' not overlapping.
        For Each sFolder As String In Directory.GetDirectories(Application.StartupPath, "syvofen-*")
            Directory.Delete(sFolder, True)
        Next
    End Sub

    Public Function WriteList(ByVal sFolder As String, ByVal sList As String) As String
        File.WriteAllText(Path.Combine(sFolder, "list.txt"), sList, SJIS)
        Return UrlOf(Path.Combine(sFolder, "list.txt"))
    End Function

    'sFolder を更新ツールのフォルダとして npu.ini を書き、DoWork の e.Result を返す。カレントディレクトリはプログラムのフォルダではない
    Public Function RunDoWork(ByVal sFolder As String, ByVal sIni As String, Optional ByVal oForm As SyvoFen.dlForm = Nothing) As ArrayList
        Dim sFld As String = Path.Combine(Application.StartupPath, "upd_fld.ini")
        File.WriteAllText(Path.Combine(sFolder, "npu.ini"), "[update]" & vbLf & sIni, SJIS)
        ' upd_fld.ini sits in the program folder and names the updater folder by its bare name,
        ' which works because sFolder is directly under Application.StartupPath.
        File.WriteAllText(sFld, "[update]" & vbLf & "updaterdir=" & Path.GetFileName(sFolder))
        ' DoWork runs on this thread through reflection, not through a BackgroundWorker; tests
        ' read from e.Result (0) whether the program may start, (1) exec, (2) the message and (3)
        ' the app name.
        Dim e As New System.ComponentModel.DoWorkEventArgs(Nothing)
        Try
            Invoke(If(oForm, New SyvoFen.dlForm), "bwUpdate_DoWork", Nothing, e)
        Finally
            ' Deleted even when DoWork throws, so the next test never sees this test's folder
            ' name.
            File.Delete(sFld)
        End Try
        Return e.Result
    End Function

    Public Function Invoke(ByVal oForm As SyvoFen.dlForm, ByVal sMethod As String, ByVal ParamArray args As Object()) As Object
        ' Only non-public instance methods are found, and exceptions from the method arrive
        ' wrapped in TargetInvocationException.
        Return GetType(SyvoFen.dlForm).GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(oForm, args)
    End Function

    'タイトルが sTitle で始まるウィンドウが見えるたびに xdotool でキーを押しながら action を実行し、押したかどうかを返す
    Public Function Answering(ByVal sTitle As String, ByVal sKeys As String, ByVal action As Action) As Boolean
        Dim bDone As Boolean = False, bAnswered As Boolean = False
        Dim tAnswer As New Thread(Sub()
                                      While Not bDone
                                          ' xdotool search exits 0 when a visible window title
                                          ' matches the regex ^sTitle; the keys then go 0.3 s
                                          ' later and 200 ms apart, so "Tab Return" moves focus
                                          ' once and then presses.
                                          If Xdotool("search --onlyvisible --name ^" & sTitle) = 0 Then
                                              Xdotool("sleep 0.3 key --delay 200 " & sKeys)
                                              bAnswered = True
                                          End If
                                          Thread.Sleep(300)
                                      End While
                                  End Sub)
        tAnswer.Start()
        Try
            action()
        Finally
            ' Stopping and joining in Finally means the polling thread never outlives the call,
            ' even when action throws.
            bDone = True
            tAnswer.Join()
        End Try
        Return bAnswered
    End Function

    Private Function Xdotool(ByVal sArgs As String) As Integer
        Dim pXdotool As Process = Process.Start(New ProcessStartInfo("xdotool", sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        pXdotool.StandardOutput.ReadToEnd()
        pXdotool.WaitForExit()
        Return pXdotool.ExitCode
    End Function

End Module
