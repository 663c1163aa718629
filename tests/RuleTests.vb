Imports System.IO
Imports Xunit

'仕事が頼っている規則: ini の既定値と大文字小文字、リストの比較と各セクション
Public Class RuleTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder, and Dispose
    ''' removes all syvofen- folders afterwards.
    ''' </summary>
    Private ReadOnly sFolder As String = NewFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        DeleteFolders()
    End Sub

    <Fact>
    Public Sub IniGivesDefaultsAndIgnoresCase()
        ' A file that does not exist must yield every default.
        Dim oMissing As New SyvoFen.ClassIniTora3(Path.Combine(sFolder, "none.ini"))
        Assert.Equal("No Name", oMissing.sAppName)
        Assert.Equal(20, oMissing.nTimeout)
        Assert.True(oMissing.bDisplayUpdateConfirmation)
        Assert.Equal(".", New SyvoFen.ClassIniTora3Fld(Path.Combine(sFolder, "none.ini")).sUpdaterDir)
        ' The header has spaces and capitals and the key a trailing space; list=x sits in another
        ' section and must not reach sList1, and the text true is expected to turn confirmation
        ' off.
        File.WriteAllText(Path.Combine(sFolder, "a.ini"), "[other]" & vbLf & "list=x" & vbLf & " [UPDATE] " & vbLf & "APPNAME =  名前 " & vbLf & "DispConfirmation=true", SJIS)
        Dim oIni As New SyvoFen.ClassIniTora3(Path.Combine(sFolder, "a.ini"))
        Assert.Equal("名前", oIni.sAppName)
        Assert.Equal("", oIni.sList1)
        Assert.False(oIni.bDisplayUpdateConfirmation)
    End Sub

    <Fact>
    Public Sub CheckFindsMissingOlderAndSameTimeOtherSize()
        For Each sName As String In {"older", "samesize", "othersize", "newer"}
            File.WriteAllText(Path.Combine(sFolder, sName), "12345")
            ' Every file is 5 bytes and stamped 03:04:05, the time the list gives; the next two
            ' lines move older one second back and newer one second ahead.
            File.SetLastWriteTime(Path.Combine(sFolder, sName), New Date(2026, 1, 2, 3, 4, 5))
        Next
        File.SetLastWriteTime(Path.Combine(sFolder, "older"), New Date(2026, 1, 2, 3, 4, 4))
        File.SetLastWriteTime(Path.Combine(sFolder, "newer"), New Date(2026, 1, 2, 3, 4, 6))
        'パスはプログラムのフォルダから
        Dim sDir As String = Path.GetFileName(sFolder) & "/"
        Dim sList As String = "[update]" & vbLf & sDir & "missing?h/m?2026/01/02?03:04:05?5" & vbLf & sDir & "older?https://h/o?2026/01/02?03:04:05?5" & vbLf & _
            sDir & "samesize?h/s?2026/01/02?03:04:05?5" & vbLf & sDir & "othersize?h/x?2026/01/02?03:04:05?6" & vbLf & sDir & "newer?h/n?2026/01/02?03:04:05?5"
        Dim stFile As New Stack, stURL As New Stack
        SyvoFen.ModuleUpdate.checkUp2Date(sList, stFile, New Stack, stURL, New Stack, New Stack, "", False)
        ' Stack.ToArray returns the last pushed first, so this order is the reverse of the list;
        ' samesize and newer are never pushed.
        Assert.Equal({sDir & "othersize", sDir & "older", sDir & "missing"}, stFile.ToArray())
        Assert.Equal({"http://h/x", "https://h/o", "http://h/m"}, stURL.ToArray())
    End Sub

    <Fact>
    Public Sub CheckReadsNeededMessageAndSkipsPathsOutside()
        ' $$needed$$ marks the update as compulsory, ../out and /root point outside the program
        ' folder and are skipped, and [others] is ignored.
        Dim sList As String = "[update]" & vbLf & "$$needed$$" & vbLf & "../out?h/1?2026/01/02?03:04:05?1" & vbLf & "/root?h/2?2026/01/02?03:04:05?1" & vbLf & _
            "[message]" & vbLf & "お知らせ" & vbLf & "[others]" & vbLf & "無視"
        Dim stFile As New Stack, sMessage As String = "", bMustUpdate As Boolean = False
        SyvoFen.ModuleUpdate.checkUp2Date(sList, stFile, New Stack, New Stack, New Stack, New Stack, sMessage, bMustUpdate)
        Assert.True(bMustUpdate)
        Assert.Empty(stFile)
        Assert.Equal("お知らせ", sMessage)
        sMessage = ""
        ' Text with no section at all must give the not-found message.
        SyvoFen.ModuleUpdate.checkUp2Date("no section", stFile, New Stack, New Stack, New Stack, New Stack, sMessage, bMustUpdate)
        Assert.Equal("更新情報が見つかりませんでした。", sMessage)
    End Sub

End Class
