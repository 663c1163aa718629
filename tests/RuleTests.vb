Imports System.IO
Imports Xunit

'仕事が頼っている規則: ini の既定値と大文字小文字、リストの比較と各セクション
Public Class RuleTests

    Private ReadOnly sFolder As String = NewFolder()

    <Fact>
    Public Sub IniGivesDefaultsAndIgnoresCase()
        Dim oMissing As New SyvoFen.ClassIniTora3(Path.Combine(sFolder, "none.ini"))
        Assert.Equal("No Name", oMissing.sAppName)
        Assert.Equal(20, oMissing.nTimeout)
        Assert.True(oMissing.bDisplayUpdateConfirmation)
        Assert.Equal(".", New SyvoFen.ClassIniTora3Fld(Path.Combine(sFolder, "none.ini")).sUpdaterDir)
        File.WriteAllText(Path.Combine(sFolder, "a.ini"), "[other]" & vbLf & "list=x" & vbLf & " [UPDATE] " & vbLf & "APPNAME =  名前 " & vbLf & "DispConfirmation=true", SJIS)
        Dim oIni As New SyvoFen.ClassIniTora3(Path.Combine(sFolder, "a.ini"))
        Assert.Equal("名前", oIni.sAppName)
        Assert.Equal("", oIni.sList1)
        Assert.False(oIni.bDisplayUpdateConfirmation)
    End Sub

    <Fact>
    Public Sub CheckFindsMissingOlderAndSameTimeOtherSize()
        Environment.CurrentDirectory = sFolder
        For Each sName As String In {"older", "samesize", "othersize", "newer"}
            File.WriteAllText(sName, "12345")
            File.SetLastWriteTime(sName, New Date(2026, 1, 2, 3, 4, 5))
        Next
        File.SetLastWriteTime("older", New Date(2026, 1, 2, 3, 4, 4))
        File.SetLastWriteTime("newer", New Date(2026, 1, 2, 3, 4, 6))
        Dim sList As String = "[update]" & vbLf & "missing?h/m?2026/01/02?03:04:05?5" & vbLf & "older?https://h/o?2026/01/02?03:04:05?5" & vbLf & _
            "samesize?h/s?2026/01/02?03:04:05?5" & vbLf & "othersize?h/x?2026/01/02?03:04:05?6" & vbLf & "newer?h/n?2026/01/02?03:04:05?5"
        Dim stFile As New Stack, stURL As New Stack
        SyvoFen.ModuleUpdate.checkUp2Date(sList, stFile, New Stack, stURL, New Stack, New Stack, "", False)
        Assert.Equal({"othersize", "older", "missing"}, stFile.ToArray())
        Assert.Equal({"http://h/x", "https://h/o", "http://h/m"}, stURL.ToArray())
    End Sub

    <Fact>
    Public Sub CheckReadsNeededMessageAndSkipsPathsOutside()
        Environment.CurrentDirectory = sFolder
        Dim sList As String = "[update]" & vbLf & "$$needed$$" & vbLf & "../out?h/1?2026/01/02?03:04:05?1" & vbLf & "/root?h/2?2026/01/02?03:04:05?1" & vbLf & _
            "[message]" & vbLf & "お知らせ" & vbLf & "[others]" & vbLf & "無視"
        Dim stFile As New Stack, sMessage As String = "", bMustUpdate As Boolean = False
        SyvoFen.ModuleUpdate.checkUp2Date(sList, stFile, New Stack, New Stack, New Stack, New Stack, sMessage, bMustUpdate)
        Assert.True(bMustUpdate)
        Assert.Empty(stFile)
        Assert.Equal("お知らせ" & vbCrLf, sMessage)
        sMessage = ""
        SyvoFen.ModuleUpdate.checkUp2Date("no section", stFile, New Stack, New Stack, New Stack, New Stack, sMessage, bMustUpdate)
        Assert.Equal("更新情報が見つかりませんでした。", sMessage)
    End Sub

End Class
