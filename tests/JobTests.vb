'ジョブごとのテスト: frmMain のハンドラを、プログラムと同じく CommonModule と組んで呼ぶ
Public Class JobTests

    'Update: 二つの cab を配置先へ置き、履歴ログを書き、Temp を空にして完了する
    <Theory, InlineData("UpdaterFX4"), InlineData("UpdaterFX")>
    Public Sub Update_PlacesCabsAndWritesHistory(ByVal aName As String)
        Dim vProg As New Prog(aName)
        Dim vContents As String = Prog.NewContents()
        Using vServer As New LocalServer()
            Dim vURL As String = vServer.PutList("contents.dat", "//update", vServer.CabLine("one.cab", "data"), vServer.CabLine("two.cab", ""), "//close")
            Ui.Run(Sub()
                       Dim vForm As Form = vProg.Start(vURL, vContents)
                       Prog.Click(vForm, "cmdUpStart")
                       Assert.True(WaitFor(Function() CBool(vProg.GetInfo("UpInfo", "FlagCompleted"))))
                       Dim vText As String = Prog.Ctl(vForm, "txtResult").Text
                       Assert.Contains("→a.txtを data へ配置。", vText)
                       Assert.Contains("→b.txtを (Contents) へ配置。", vText)
                       Assert.Contains("■Update完了: 最新ファイルを適用しました。", vText)
                   End Sub)
        End Using
        Assert.Equal("hello1", File.ReadAllText(Path.Combine(vContents, "data/a.txt")).Trim())
        Assert.Equal("hello2", File.ReadAllText(Path.Combine(vContents, "b.txt")).Trim())
        Assert.True(File.Exists(Path.Combine(vContents, vProg.HistoryDir, LocalServer.LogName("one.cab"))))
        Assert.True(File.Exists(Path.Combine(vContents, vProg.HistoryDir, LocalServer.LogName("two.cab"))))
        Assert.Empty(Directory.GetFileSystemEntries(CStr(vProg.GetInfo("CommonInfo", "TempFolder"))))
    End Sub

End Class
