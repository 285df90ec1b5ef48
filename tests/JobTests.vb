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
                       Assert.True(WaitFor(Function() CBool(vProg.GetInfo("UpInfo", "FlagCompleted"))), Prog.Ctl(vForm, "txtResult").Text)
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

    '広告: 画像を表示し、http で始まる1行目をリンクにして手のカーソルにする。URL でない行ならリンクなし
    <Theory, InlineData("UpdaterFX4"), InlineData("UpdaterFX")>
    Public Sub RefreshAD_LoadsBannerAndLink(ByVal aName As String)
        Dim vProg As New Prog(aName)
        Dim vContents As String = Prog.NewContents()
        Dim vPicture As String = Path.Combine(vContents, vProg.ADBase & ".png")
        Dim vLink As String = Path.Combine(vContents, vProg.ADBase & ".txt")
        Ui.Run(Sub()
                   'Mono: File.Exists は \ を区切りとして読み、libgdiplus は文字どおりの名前を開くので両方に置く
                   Using vBitmap As New Drawing.Bitmap(4, 2)
                       vBitmap.Save(vPicture)
                       vBitmap.Save(vPicture.Replace("\", "/"))
                   End Using
                   File.WriteAllText(vLink, "http://localhost/ad" & vbCrLf)
                   Dim vForm As Form = vProg.Start("ad.dat", vContents)
                   Dim vAD As PictureBox = CType(Prog.Ctl(vForm, "picAD"), PictureBox)
                   vProg.SetInfo("ADInfo", "PicturePath", vPicture)
                   vProg.SetInfo("ADInfo", "URLTextPath", vLink)
                   vProg.SetInfo("ADInfo", "LinkURL", "")
                   Prog.Invoke(vForm, "utRefreshAD")
                   Assert.Equal(4, vAD.Image.Width)
                   Assert.Equal("http://localhost/ad", vProg.GetInfo("ADInfo", "LinkURL"))
                   Assert.Equal(Cursors.Hand, vAD.Cursor)

                   File.WriteAllText(vLink, "no link" & vbCrLf)
                   vProg.SetInfo("ADInfo", "LinkURL", "")
                   Prog.Invoke(vForm, "utRefreshAD")
                   Assert.Equal("", vProg.GetInfo("ADInfo", "LinkURL"))
                   Assert.Equal(Cursors.Default, vAD.Cursor)
                   Prog.Click(vForm, "picAD")
               End Sub)
    End Sub

End Class
