'ジョブごとのテスト: frmMain のハンドラを、プログラムと同じく CommonModule と組んで呼ぶ
Public Class JobTests

    'Update: 二つの cab を配置先へ置き、履歴ログを書き、Temp を空にして完了する
    <Theory, InlineData("UpdaterFX4"), InlineData("UpdaterFX")>
    Public Sub Update_PlacesCabsAndWritesHistory(ByVal aName As String)
        ' Prog finds the named program's frmMain and CommonModule types by reflection and supplies
        ' that program's history, game and banner paths.
        Dim vProg As New Prog(aName)
        ' Each test gets a new Contents folder under the temp path with a unique name, so history
        ' logs and placed files from one run cannot affect another.
        Dim vContents As String = Prog.NewContents()
        Using vServer As New LocalServer()
            ' The list starts with //update and ends with //close; one.cab goes to the data
            ' subfolder and two.cab has an empty destination, which the assertions below expect to
            ' mean the Contents folder itself.
            Dim vURL As String = vServer.PutList("contents.dat", "//update", vServer.CabLine("one.cab", "data"), vServer.CabLine("two.cab", ""), "//close")
            Ui.Run(Sub()
                       Dim vForm As Form = vProg.Start(vURL, vContents)
                       ' Clicking calls the private cmdUpStart_Click handler through reflection,
                       ' with Nothing as sender, rather than sending a real mouse event.
                       Prog.Click(vForm, "cmdUpStart")
                       ' The completion flag is polled with WaitFor, which keeps processing window
                       ' messages while it waits; on timeout the result text becomes the assertion
                       ' message.
                       Assert.True(WaitFor(Function() CBool(vProg.GetInfo("UpInfo", "FlagCompleted"))), Prog.Ctl(vForm, "txtResult").Text)
                       Dim vText As String = Prog.Ctl(vForm, "txtResult").Text
                       Assert.Contains("→a.txtを data へ配置。", vText)
                       Assert.Contains("→b.txtを (Contents) へ配置。", vText)
                       Assert.Contains("■Update完了: 最新ファイルを適用しました。", vText)
                   End Sub)
        End Using
        ' These file checks run after Ui.Run has returned and the form has been disposed; Trim
        ' makes the comparison ignore surrounding whitespace and line endings.
        Assert.Equal("hello1", File.ReadAllText(Path.Combine(vContents, "data/a.txt")).Trim())
        Assert.Equal("hello2", File.ReadAllText(Path.Combine(vContents, "b.txt")).Trim())
        ' LogName joins the cab name with the same fixed fields that CabLine writes, so these
        ' files are the history logs for exactly these two cabs.
        Assert.True(File.Exists(Path.Combine(vContents, vProg.HistoryDir, LocalServer.LogName("one.cab"))))
        Assert.True(File.Exists(Path.Combine(vContents, vProg.HistoryDir, LocalServer.LogName("two.cab"))))
        ' The TempFolder path is read back from the module's CommonInfo, and the folder is
        ' expected to hold no files or subfolders after the update.
        Assert.Empty(Directory.GetFileSystemEntries(CStr(vProg.GetInfo("CommonInfo", "TempFolder"))))
    End Sub

    '広告: 画像を表示し、http で始まる1行目をリンクにして手のカーソルにする。URL でない行ならリンクなし
    <Theory, InlineData("UpdaterFX4"), InlineData("UpdaterFX")>
    Public Sub RefreshAD_LoadsBannerAndLink(ByVal aName As String)
        Dim vProg As New Prog(aName)
        Dim vContents As String = Prog.NewContents()
        ' ADBase is relative to the Contents folder and has no extension; adding .png and .txt
        ' gives the banner picture and its link file.
        Dim vPicture As String = Path.Combine(vContents, vProg.ADBase & ".png")
        Dim vLink As String = Path.Combine(vContents, vProg.ADBase & ".txt")
        Ui.Run(Sub()
                   'Mono: File.Exists は \ を区切りとして読み、libgdiplus は文字どおりの名前を開くので両方に置く
                   Using vBitmap As New Drawing.Bitmap(4, 2)
                       ' A width of 4 pixels lets the Width assertion below tell this image apart
                       ' from any other picture.
                       vBitmap.Save(vPicture)
                       vBitmap.Save(vPicture.Replace("\", "/"))
                   End Using
                   ' The first line is a URL starting with http, so the refresh is expected to
                   ' adopt it as the link.
                   File.WriteAllText(vLink, "http://localhost/ad" & vbCrLf)
                   Dim vForm As Form = vProg.Start("ad.dat", vContents)
                   Dim vAD As PictureBox = CType(Prog.Ctl(vForm, "picAD"), PictureBox)
                   vProg.SetInfo("ADInfo", "PicturePath", vPicture)
                   vProg.SetInfo("ADInfo", "URLTextPath", vLink)
                   ' LinkURL is cleared before each refresh, so the value checked afterwards can
                   ' only have been written by utRefreshAD.
                   vProg.SetInfo("ADInfo", "LinkURL", "")
                   Prog.Invoke(vForm, "utRefreshAD")
                   Assert.Equal(4, vAD.Image.Width)
                   Assert.Equal("http://localhost/ad", vProg.GetInfo("ADInfo", "LinkURL"))
                   Assert.Equal(Cursors.Hand, vAD.Cursor)

                   ' Second pass: the first line no longer starts with http, so no link and the
                   ' default cursor are expected.
                   File.WriteAllText(vLink, "no link" & vbCrLf)
                   vProg.SetInfo("ADInfo", "LinkURL", "")
                   Prog.Invoke(vForm, "utRefreshAD")
                   Assert.Equal("", vProg.GetInfo("ADInfo", "LinkURL"))
                   Assert.Equal(Cursors.Default, vAD.Cursor)
                   ' This passes only if clicking the banner without a link throws nothing,
                   ' because Ui.Run rethrows any exception raised in this job.
                   Prog.Click(vForm, "picAD")
               End Sub)
    End Sub

    '適用済み: 履歴ログがあれば cab をダウンロードしない。UpdaterFX4 はすぐにゲームを起動して閉じる
    <Theory, InlineData("UpdaterFX4"), InlineData("UpdaterFX")>
    Public Sub AlreadyApplied_DownloadsNothing(ByVal aName As String)
        Dim vProg As New Prog(aName)
        Dim vContents As String = Prog.NewContents()
        ' Writing the history log for one.cab before the form starts makes that cab count as
        ' already applied.
        vProg.WriteHistoryLog(vContents, "one.cab")
        ' The test takes the appearance of game.log in the program's game folder as evidence that
        ' the game was started.
        Dim vGameLog As String = Path.Combine(vContents, vProg.GameDir, "game.log")
        Using vServer As New LocalServer()
            Dim vURL As String = vServer.PutList("contents.dat", "//update", vServer.CabLine("one.cab", "data"), "//close")
            Ui.Run(Sub()
                       Dim vForm As Form = vProg.Start(vURL, vContents)
                       Prog.Click(vForm, "cmdUpStart")
                       Assert.Contains("■Update完了: すでに最新ファイルが適用されています。", Prog.Ctl(vForm, "txtResult").Text)
                       ' Comparing with aName = "UpdaterFX4" makes one assertion expect True for
                       ' UpdaterFX4 and False for UpdaterFX.
                       Assert.Equal(aName = "UpdaterFX4", vForm.IsDisposed)
                       ' With a one-second limit, WaitFor returns False for UpdaterFX when no log
                       ' appears, which is the expected value there; UpdaterFX4 must produce the
                       ' log within that second.
                       Assert.Equal(aName = "UpdaterFX4", WaitFor(Function() File.Exists(vGameLog), 1))
                   End Sub)
            ' Requests holds every path the server received, so one.cab being absent shows the cab
            ' was never requested.
            Assert.DoesNotContain("one.cab", vServer.Requests)
        End Using
    End Sub

    '閉じる: 更新の完了後、ゲームをそのフォルダ(UpdaterFX4: v2System\exe、UpdaterFX: exe)から起動する
    <Theory, InlineData("UpdaterFX4"), InlineData("UpdaterFX")>
    Public Sub Go_StartsGameAfterUpdate(ByVal aName As String)
        Dim vProg As New Prog(aName)
        Dim vContents As String = Prog.NewContents()
        Dim vGameLog As String = Path.Combine(vContents, vProg.GameDir, "game.log")
        Ui.Run(Sub()
                   Dim vForm As Form = vProg.Start("go.dat", vContents)
                   ' Setting FlagCompleted directly lets cmdGo act as if an update had already
                   ' finished, with no server or download involved.
                   vProg.SetInfo("UpInfo", "FlagCompleted", True)
                   Prog.Click(vForm, "cmdGo")
                   Assert.True(vForm.IsDisposed)
                   ' Disposal is checked right after the click, while the game log is polled
                   ' because it may appear later.
                   Assert.True(WaitFor(Function() File.Exists(vGameLog)))
               End Sub)
        ' Read after Ui.Run returns; the log text must begin with exactly the combined Contents
        ' and GameDir path, using the separators GameDir holds.
        Assert.StartsWith(Path.Combine(vContents, vProg.GameDir), File.ReadAllText(vGameLog))
    End Sub

    '中止: ダウンロード中に中止すると ■Update中止 を記録し、再試行できる
    <Theory, InlineData("UpdaterFX4"), InlineData("UpdaterFX")>
    Public Sub DLStop_AbortsDownload(ByVal aName As String)
        Dim vProg As New Prog(aName)
        Dim vContents As String = Prog.NewContents()
        Using vServer As New LocalServer()
            ' A name starting with slow makes LocalServer stream about 51 seconds of data, so the
            ' download is still running when stop is pressed.
            Dim vURL As String = vServer.PutList("contents.dat", "//update", vServer.CabLine("slow.cab", ""), "//close")
            Ui.Run(Sub()
                       Dim vForm As Form = vProg.Start(vURL, vContents)
                       Prog.Click(vForm, "cmdUpStart")
                       ' The test waits for cmdDLStop to become enabled and takes that as the sign
                       ' that the download has begun.
                       Assert.True(WaitFor(Function() Prog.Ctl(vForm, "cmdDLStop").Enabled))
                       Prog.Click(vForm, "cmdDLStop")
                       Assert.True(WaitFor(Function() Prog.Ctl(vForm, "txtResult").Text.Contains("■Update中止: ")))
                       ' After the stop, cmdUpStart must be enabled again and the completion flag
                       ' still False, so the update can be started again.
                       Assert.True(Prog.Ctl(vForm, "cmdUpStart").Enabled)
                       Assert.False(CBool(vProg.GetInfo("UpInfo", "FlagCompleted")))
                   End Sub)
        End Using
    End Sub

    'cab展開: 選んだ cab をその横に展開する
    <Theory, InlineData("UpdaterFX4"), InlineData("UpdaterFX")>
    Public Sub UnpackCab_ExtractsBesideCab(ByVal aName As String)
        Dim vProg As New Prog(aName)
        Dim vContents As String = Prog.NewContents()
        Dim vCab As String = Path.Combine(vContents, "one.cab")
        ' one.cab is copied into the Contents root, so its extracted a.txt is expected beside it
        ' in that same folder.
        File.Copy(Prog.RepoPath("tests/data/one.cab"), vCab)
        Ui.Run(Sub()
                   Dim vForm As Form = vProg.Start("cab.dat", vContents)
                   ' utUnpackCab is called through reflection with the cab path as its only
                   ' argument.
                   Prog.Invoke(vForm, "utUnpackCab", vCab)
                   Assert.True(WaitFor(Function() File.Exists(Path.Combine(vContents, "a.txt"))))
               End Sub)
        ' Extraction must leave the cab file itself in place.
        Assert.True(File.Exists(vCab))
    End Sub

    'gzip圧縮 / gzip展開: 圧縮して展開すると同じバイト列に戻る
    <Fact>
    Public Sub Gzip_RoundTrips()
        Dim vSrc As String = Path.Combine(Prog.NewContents(), "data.bin")
        ' VB array bounds are inclusive, so vBytes(5000) holds 5001 bytes.
        Dim vBytes(5000) As Byte
        ' The fixed seed of 1 makes the random data identical on every run.
        Dim vRandom As New Random(1)
        vRandom.NextBytes(vBytes)
        File.WriteAllBytes(vSrc, vBytes)
        Ui.Run(Sub()
                   Dim vForm As New UpdaterFX.frmMain()
                   ' The form is created directly, without Prog.Start, and registered with AddForm
                   ' so that Ui.Run disposes it afterwards.
                   AddForm(vForm)
                   Dim vGz As String = CStr(Prog.Invoke(vForm, "utGzipCompress", vSrc))
                   ' utGzipCompress is expected to return the source path with .gz appended.
                   Assert.Equal(vSrc & ".gz", vGz)
                   ' utGzipDecompress takes a source and a target path and is expected to return
                   ' the target; the .bmp name is simply the target chosen here.
                   Assert.Equal(vGz & ".bmp", Prog.Invoke(vForm, "utGzipDecompress", vGz, vGz & ".bmp"))
               End Sub)
        ' Comparing the whole byte arrays shows the round trip changed no byte.
        Assert.Equal(vBytes, File.ReadAllBytes(vSrc & ".gz.bmp"))
    End Sub

End Class
