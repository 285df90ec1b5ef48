'ジョブが頼る規則と中止の経路
Public Class RuleTests

    'Update 中止: //update で始まらない・//close で終わらない Update 情報、Contents フォルダなし、Extrac32.exe なし
    <Theory, InlineData("UpdaterFX4"), InlineData("UpdaterFX")>
    Public Sub UpStart_AbortsOnBadListOrFolders(ByVal aName As String)
        Dim vProg As New Prog(aName)
        Dim vContents As String = Prog.NewContents()
        ' The current directory is saved because the last case changes it and must restore it
        ' afterwards.
        Dim vCurrent As String = Environment.CurrentDirectory
        Using vServer As New LocalServer()
            ' nohead.dat lacks the //update first line and noclose.dat lacks the //close last
            ' line; both are expected to abort with the same message.
            Dim vNoHead As String = vServer.PutList("nohead.dat", vServer.CabLine("one.cab", ""), "//close")
            Dim vNoClose As String = vServer.PutList("noclose.dat", "//update", vServer.CabLine("one.cab", ""))
            Ui.Run(Sub()
                       For Each vURL In {vNoHead, vNoClose}
                           Dim vForm As Form = vProg.Start(vURL, vContents)
                           Prog.Click(vForm, "cmdUpStart")
                           Assert.Contains("■Update中止: Update情報をダウンロードできません。", Prog.Ctl(vForm, "txtResult").Text)
                           ' cmdUpStart staying enabled shows that the abort leaves the form ready
                           ' for another attempt.
                           Assert.True(Prog.Ctl(vForm, "cmdUpStart").Enabled)
                       Next

                       ' NewContents(False) leaves out exe/media/extrac32.exe, and Extrac32Path is
                       ' expected to be empty right after Start.
                       Dim vNoExtrac32 As Form = vProg.Start(vNoHead, Prog.NewContents(False))
                       Assert.Equal("", vProg.GetInfo("CommonInfo", "Extrac32Path"))   'frmMain_Load の復旧作業へ
                       Prog.Click(vNoExtrac32, "cmdUpStart")
                       Assert.Equal("■Update中止: Extrac32.exeが見つかりません。", Prog.Ctl(vNoExtrac32, "txtResult").Text)

                       'システムフォルダ(Mono では作業フォルダ)の extrac32.exe を使い、Contents フォルダがない
                       Environment.CurrentDirectory = Prog.RepoPath("stubs")
                       Try
                           ' Appending _none gives a folder name that was never created.
                           Dim vNoContents As Form = vProg.Start(vNoHead, vContents & "_none")
                           Prog.Click(vNoContents, "cmdUpStart")
                           Assert.Equal("■Update中止: Contentsフォルダが存在しません。", Prog.Ctl(vNoContents, "txtResult").Text)
                       Finally
                           ' Restoring in Finally keeps a failed assertion from leaving later
                           ' tests running in the stubs folder.
                           Environment.CurrentDirectory = vCurrent
                       End Try
                   End Sub)
        End Using
    End Sub

    'cab の選択: 2文字未満の行と http で始まらない行は cab ではない。履歴ログのある cab と Contents 外への配置は除く
    <Theory, InlineData("UpdaterFX4"), InlineData("UpdaterFX")>
    Public Sub ReadCabParam_SelectsNewCabsInsideContents(ByVal aName As String)
        Dim vProg As New Prog(aName)
        Dim vContents As String = Prog.NewContents()
        vProg.WriteHistoryLog(vContents, "one.cab")
        Using vServer As New LocalServer()
            ' Trace: x comes before //update and # memo is not a cab line; one.cab has a history
            ' log and ../out would place two.cab outside Contents, so only three.cab remains.
            Dim vURL As String = vServer.PutList("contents.dat", "x", "//update", "# memo,a,b,c,d",
                vServer.CabLine("one.cab", "data"), vServer.CabLine("two.cab", "../out"), vServer.CabLine("three.cab", "sub"), "//close")
            Ui.Run(Sub()
                       Dim vForm As Form = vProg.Start(vURL, vContents)
                       ' utGetUpdateInfo is expected to return True once the list is fetched and
                       ' accepted; utReadCabParam is then called to fill CabCount.
                       Assert.True(CBool(Prog.Invoke(vForm, "utGetUpdateInfo")))
                       Prog.Invoke(vForm, "utReadCabParam")
                       ' Of the three cab lines, one.cab and two.cab are excluded, which gives the
                       ' count of 1.
                       Assert.Equal(1, vProg.GetInfo("UpInfo", "CabCount"))
                       Dim vText As String = Prog.Ctl(vForm, "txtResult").Text
                       Assert.Contains("・候補 three.cab", vText)
                       Assert.DoesNotContain("one.cab", vText)
                       Assert.DoesNotContain("・候補 two.cab", vText)
                       ' Only UpdaterFX is expected to report two.cab as out of scope; UpdaterFX4
                       ' is expected to leave it out without mentioning it.
                       Assert.Equal(aName = "UpdaterFX", vText.Contains("・対象外 two.cab"))
                   End Sub)
        End Using
    End Sub

End Class
