''' <summary>
''' Runs an updater window that downloads an update list, fetches and unpacks the CAB files it
''' names, places their contents under a contents folder, and finally launches a program from that
''' folder. Load reads three positional command-line arguments into the shared CommonInfo state,
''' loads an advert image and link, makes sure an extrac32.exe is available, then starts the update
''' through the same handler as the retry button. utGetUpdateInfo and utReadCabParam fill UpInfo
''' with the CABs that have no history log yet, and tmrDL then drives them one at a time. Each timer
''' tick starts a download only when DownloadingFile and UnpackingCab are both empty; the
''' download-completed event starts extraction, and the process-exit handler moves the files and
''' writes the log. utUpdateAbort and utUpdateComplete end a run, and Closer launches the target and
''' closes the form.
''' </summary>
Public Class frmMain
    ''' <summary>
    ''' Created on first use in utStartDL and reused for every CAB, so its two event handlers are
    ''' attached only once; cmdDLStop cancels through this same instance.
    ''' </summary>
    Dim downloadClient As System.Net.WebClient = Nothing

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'コマンドパラメータ参照 ＋ Contents場所とCabDLするURLを初期化
        Dim aProcessN As Integer = 0
        Dim aCommandLine As String
        Dim aExpandPath As String
        Dim aSavePath As String
        Dim aExtractPath As String
        utResizes()
        ' The title shows Major.Minor.Revision; the Build part of the version is left out.
        Me.Text = My.Application.Info.Title & " - Ver." & _
        My.Application.Info.Version.Major & "." & _
        My.Application.Info.Version.Minor & "." & _
        My.Application.Info.Version.Revision
        RegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Garsato\Players")
        ' Arguments are positional: the first is the update-list URL, the second the contents
        ' folder, the third the executable name that Closer starts. Any argument after the third
        ' is counted but ignored.
        For Each aCommandLine In My.Application.CommandLineArgs
            If aCommandLine <> "" Then
                aProcessN += 1
                Select Case aProcessN
                    Case 1
                        CommonInfo.DatURL = aCommandLine
                    Case 2
                        CommonInfo.ContentsFolder = aCommandLine
                    Case 3
                        CommonInfo.LinkExeFile = aCommandLine
                End Select
            End If
        Next
        ' Exit Sub is needed because Close does not stop the rest of this handler from running.
        If aProcessN < 3 Then
            MsgBox("起動に必要な情報が不足しています。", MsgBoxStyle.OkOnly, Me.Text)
            Me.Close()
            Exit Sub
        End If
        ' Both initialisers run only after the arguments have been stored in CommonInfo.
        Call InitCommonInfo()
        Call InitUpInfo()
        ADInfo.PicturePath = System.IO.Path.Combine(CommonInfo.ContentsFolder, "v2system\exe\media\tcv2ad.png")
        ADInfo.URLTextPath = System.IO.Path.Combine(CommonInfo.ContentsFolder, "v2system\exe\media\tcv2ad.txt")
        Call utRefreshAD()

        ' The form is shown and painted before the blocking message boxes and the synchronous
        ' update start, so the log box is visible while they run.
        Me.Show()
        Me.Refresh()

        'Extrac32.EXEの復旧支援
        If CommonInfo.Extrac32Path = "" Then
            ' Recovery depends on expand.exe in the system directory. The user picks extrac32.ex_,
            ' expand.exe unpacks it to the root of the system drive, and the result is copied into
            ' the contents folder.
            MsgBox("Extrac32.exeが見つかりません。" & vbCrLf & _
            "Extrac32.exeはファイル展開に必要なWindowsのファイルです。", _
            MsgBoxStyle.OkOnly, "ファイル展開に関する問題点")
            aExpandPath = System.IO.Path.Combine(Environment.SystemDirectory, "expand.exe")
            If System.IO.File.Exists(aExpandPath) Then
                MsgBox("WindowsXP/2000のインストールCDをドライブにセットし、I386フォルダにあるExtrac32.ex_を指定してください。", _
                MsgBoxStyle.OkOnly, "Extrac32.exe復旧")
                utResultAdd("■WindowsXP/2000のインストールCDをドライブにセットし、I386フォルダにあるExtrac32.ex_を指定してください。")
                Dim aDialog As New OpenFileDialog()
                'ダイアログボックスに表示するファイルの種類を決定する
                aDialog.Filter = "Windowsインストール元ファイル (*.ex_)|extrac32.ex_"
                'デフォルトのファイルの種類を決定する
                aDialog.FilterIndex = 1

                If aDialog.ShowDialog() = DialogResult.OK Then
                    aSavePath = aDialog.FileName
                    ' The name check ignores case. If a different file is chosen, nothing is done
                    ' and Extrac32Path stays empty, so the existence check in cmdUpStart_Click
                    ' aborts the run.
                    If UCase(System.IO.Path.GetFileName(aSavePath)) = UCase("extrac32.ex_") Then
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                        aExtractPath = System.IO.Path.Combine(GetSystemDrive(), "extrac32.exe")
                        ' Extrac32Path is pointed at the copy inside the contents folder before
                        ' the copy is made; utUnpackCab and cmdUpStart_Click use this path
                        ' afterwards.
                        CommonInfo.Extrac32Path = System.IO.Path.Combine(CommonInfo.ContentsFolder, "exe\media\extrac32.exe")
                        ' An extrac32.exe already at the drive root is reused, and expand.exe is
                        ' not run again.
                        If System.IO.File.Exists(aExtractPath) Then
                            System.IO.File.Copy(aExtractPath, CommonInfo.Extrac32Path, True)
                        Else
                            ' Shell is called with Wait set to True, so the copy on the next line
                            ' only runs after expand.exe has written its output. Each path is
                            ' quoted so that spaces are kept.
                            Shell("""" & aExpandPath & """ """ & aSavePath & """ """ & aExtractPath & """", AppWinStyle.Hide, True)
                            System.IO.File.Copy(aExtractPath, CommonInfo.Extrac32Path, True)
                        End If
                        utResultAdd("→Extrac32.exeの復旧作業が完了しました。")
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                    End If
                Else
                    utResultAdd("→Extrac32.exeの復旧作業が中止されました。")
                    MsgBox("Extrac32.exeの復旧作業を行なえないため続行できません。", MsgBoxStyle.OkOnly, "ファイル展開に関する問題点")
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                    ' cmdGo stays usable, so the user can still go through Closer after the update
                    ' cannot run.
                    cmdGo.Enabled = True
                    Exit Sub
                End If
            Else
                MsgBox("Expand.exeが見つかりません。" & vbCrLf & "Extrac32.exeの復旧作業を行なえないため続行できません。", _
                MsgBoxStyle.OkOnly, "ファイル展開に関する問題点")
                utResultAdd("→Extrac32.exeの復旧作業を続行できません。")
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                cmdGo.Enabled = True
                Exit Sub
            End If
        End If

        ' The update starts straight from load, using the same handler the retry button calls
        ' later.
        Call cmdUpStart_Click(sender, e)
    End Sub

    Private Sub utResizes()
        ' The layout uses fixed pixel positions. pgbCabCount and pgbDL sit one above the other
        ' under the log box, and the three buttons share one row.
        Me.Width = 338
        Me.Height = 249
        'コントロール書式設定
        picAD.Left = 6 : picAD.Top = 6 : picAD.Width = 320 : picAD.Height = 60
        txtResult.Left = 6 : txtResult.Top = 72 : txtResult.Width = 320 : txtResult.Height = 78
        pgbCabCount.Left = 7 : pgbCabCount.Top = 156 : pgbCabCount.Width = 318 : pgbCabCount.Height = 12
        pgbDL.Left = 7 : pgbDL.Top = 174 : pgbDL.Width = 318 : pgbDL.Height = 12
        cmdUpStart.Left = 6 : cmdUpStart.Top = 192 : cmdUpStart.Width = 78 : cmdUpStart.Height = 24
        cmdDLStop.Left = 90 : cmdDLStop.Top = 192 : cmdDLStop.Width = 78 : cmdDLStop.Height = 24
        cmdGo.Left = 174 : cmdGo.Top = 192 : cmdGo.Width = 152 : cmdGo.Height = 24
        Me.Visible = True
    End Sub

    ''' <summary>
    ''' CreateSubKey opens the key or creates it if it is missing, and the value is always stored as
    ''' a string.
    ''' </summary>
    Private Sub utRegCreateCU(ByVal aGroup As String, ByVal aKeyName As String, ByVal aValue As String)
        'HKEY_CURRENT_USER配下にレジストリーの値を作成・書き込む
        Dim regkey As Microsoft.Win32.RegistryKey = _
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(aGroup)
        regkey.SetValue(aKeyName, aValue)
        regkey.Close()
    End Sub

    ''' <summary>
    ''' Returns an empty string when the key is missing. A missing value comes back as Nothing,
    ''' which VB string comparison treats as equal to an empty string.
    ''' </summary>
    Private Function utRegGetCU(ByVal aGroup As String, ByVal aKeyName As String) As String
        'HKEY_CURRENT_USER配下にレジストリーの値を読み込み読み込み表示
        Dim regkey As Microsoft.Win32.RegistryKey = _
        Microsoft.Win32.Registry.CurrentUser.OpenSubKey(aGroup, False)
        'キーがなかった場合は終了
        If regkey Is Nothing Then Return ""

        Dim regValue As String = CStr(regkey.GetValue(aKeyName))
        '閉じる
        regkey.Close()
        Return regValue
    End Function

    Private Sub cmdDLStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDLStop.Click
        ' CancelAsync makes WebClient raise DownloadFileCompleted with Cancelled set, so the run
        ' ends through utUpdateAbort.
        If Not (downloadClient Is Nothing) Then downloadClient.CancelAsync()
    End Sub

    Private Sub downloadClient_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        'ダウンロード状況をプログレスバーに表示
        pgbDL.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' This fires after success, after an error and after cancellation. On success, UnpackingCab is
    ''' set before DownloadingFile is cleared, so tmrDL_Tick never sees both empty while an
    ''' extraction is still pending.
    ''' </summary>
    Private Sub downloadClient_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        'ダウンロードが完了 / 終了（ダウンロードを停止した、、等）
        If Not e.Error Is Nothing Then
            'エラーが発生した場合
            Call utUpdateAbort(e.Error.Message)
        ElseIf e.Cancelled Then
            Call utUpdateAbort("キャンセルされました。")
        Else
            Call utResultAdd("→" & UpInfo.DownloadingFile & "のダウンロード完了。")
            ' This must be the same path that tmrDL_Tick passed to utStartDL: TempFolder plus the
            ' file name from the URL in CabParam.
            UpInfo.UnpackingCab = System.IO.Path.Combine(CommonInfo.TempFolder, System.IO.Path.GetFileName(UpInfo.CabParam(UpInfo.DownloadingNumber, 0)))
            Call utUnpackCab(UpInfo.UnpackingCab)
            UpInfo.DownloadingFile = ""
            cmdDLStop.Enabled = False
            pgbDL.Value = 0
        End If
    End Sub

    ''' <summary>
    ''' Extracts a CAB the user picks by hand. This path does not set UpInfo.UnpackingCab, so when
    ''' no update extraction is pending, p_Exited moves nothing and the files stay beside the CAB.
    ''' </summary>
    Private Sub cmdCabExtract_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCabExtract.Click
        Dim aDialog As New OpenFileDialog()
        Dim aSavePath As String
        'ダイアログボックスに表示するファイルの種類を決定する
        aDialog.Filter = "cab files (*.cab)|*.cab"
        'デフォルトのファイルの種類を決定する
        aDialog.FilterIndex = 1

        If aDialog.ShowDialog() = DialogResult.OK Then
            aSavePath = aDialog.FileName
            If MsgBox(aSavePath & "を解凍しますか？", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Call utUnpackCab(aSavePath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts extrac32 asynchronously and returns at once. The /e switch extracts every file into
    ''' the working directory, which is set to the CAB's own folder; for downloads that is
    ''' TempFolder, where p_Exited collects them. If Extrac32Path is empty, the system-directory
    ''' copy is used instead.
    ''' </summary>
    Private Sub utUnpackCab(ByVal aCabPath As String)
        'cabファイルを解凍
        Dim p As New System.Diagnostics.Process()
        p.StartInfo.FileName = CommonInfo.Extrac32Path
        If CommonInfo.Extrac32Path = "" Then
            p.StartInfo.FileName = System.IO.Path.Combine(Environment.SystemDirectory, "extrac32.exe")
        End If
        p.StartInfo.Arguments = "/e """ & aCabPath & """"
        p.StartInfo.WorkingDirectory = System.IO.Path.GetDirectoryName(aCabPath)
        p.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden

        p.EnableRaisingEvents = True
        ' SynchronizingObject makes Exited run on the form's thread, so p_Exited can update
        ' controls directly.
        p.SynchronizingObject = Me
        AddHandler p.Exited, AddressOf p_Exited
        p.Start()
    End Sub

    ''' <summary>
    ''' Handles the end of extraction. ExitCode is read before Dispose, because the process object
    ''' cannot be queried after it is disposed.
    ''' </summary>
    Private Sub p_Exited(ByVal sender As Object, ByVal e As EventArgs)
        'p.Exited
        Dim aFilePath As String
        Dim aCopyFolder As String
        Dim aProcess As System.Diagnostics.Process = CType(sender, System.Diagnostics.Process)
        Dim aExitCode As Integer = aProcess.ExitCode
        aProcess.Dispose()
        'Kickstart時にcabを展開していた場合
        If System.IO.File.Exists(UpInfo.UnpackingCab) Then
            '展開に失敗したcabは履歴を作らずに中止する(再試行で取り直す)
            If aExitCode <> 0 Then
                Call utUpdateAbort(System.IO.Path.GetFileName(UpInfo.UnpackingCab) & "を展開できませんでした。")
                Exit Sub
            End If
            Call utResultAdd("→" & System.IO.Path.GetFileName(UpInfo.UnpackingCab) & "の展開完了。")
            ' The CAB is deleted first so that the loop below, which takes every file in
            ' TempFolder, does not copy the archive itself.
            System.IO.File.Delete(UpInfo.UnpackingCab)

            For Each aFilePath In System.IO.Directory.GetFiles(CommonInfo.TempFolder)
                aCopyFolder = System.IO.Path.Combine(CommonInfo.ContentsFolder, UpInfo.CabParam(UpInfo.DownloadingNumber, 1))
                If Not System.IO.Directory.Exists(aCopyFolder) Then System.IO.Directory.CreateDirectory(aCopyFolder)
                aCopyFolder = System.IO.Path.Combine(aCopyFolder, System.IO.Path.GetFileName(aFilePath))
                System.IO.File.Copy(aFilePath, aCopyFolder, True)
                System.IO.File.Delete(aFilePath)
                If UpInfo.CabParam(UpInfo.DownloadingNumber, 1) <> "" Then
                    Call utResultAdd("→" & System.IO.Path.GetFileName(aCopyFolder) & "を " & UpInfo.CabParam(UpInfo.DownloadingNumber, 1) & " へ配置。")
                Else
                    Call utResultAdd("→" & System.IO.Path.GetFileName(aCopyFolder) & "を (Contents) へ配置。")
                End If
            Next

            'Cabログ作成
            If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(UpInfo.CabParam(UpInfo.DownloadingNumber, 2))) Then
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(UpInfo.CabParam(UpInfo.DownloadingNumber, 2)))
            End If
            ' An empty file is created and its handle closed straight away. Only its existence
            ' matters: utReadCabParam skips any CAB whose log file exists.
            System.IO.File.Create(UpInfo.CabParam(UpInfo.DownloadingNumber, 2)).Close()
            ' Clearing this lets the next timer tick start the following CAB.
            UpInfo.UnpackingCab = ""
        End If
    End Sub

    Private Sub cmdUpStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpStart.Click
        txtResult.Text = ""
        ' Holds a placeholder range until the real CAB count is known.
        pgbCabCount.Maximum = 10    '全cabファイル数プログレスバーの設定
        pgbCabCount.Value = 0       '全cabファイル数プログレスバーの設定
        cmdUpStart.Enabled = False
        Call InitUpInfo()
        ' Checks the exact Extrac32Path with File.Exists, so an empty path aborts here.
        If Not System.IO.File.Exists(CommonInfo.Extrac32Path) Then
            Call utUpdateAbort("Extrac32.exeが見つかりません。")
            Exit Sub
        End If
        If Not System.IO.Directory.Exists(CommonInfo.ContentsFolder) Then
            Call utUpdateAbort("Contentsフォルダが存在しません。")
            Exit Sub
        End If
        utResultAdd("■接続準備...")

        'Update情報取得
        Call utGetUpdateInfo()
        utResultAdd("■Update情報ダウンロード開始")
        ' Succeeds only when the downloaded list begins with the //update line and ends with the
        ' //close line.
        If utGetUpdateInfo() Then
            utResultAdd("→Update情報ダウンロード完了。")
        Else
            utUpdateAbort("Update情報をダウンロードできません。[再試行]を実行してもダウンロードできない場合は再起動してください。")
            Exit Sub
        End If

        '必要なcabを読み出し
        Call utReadCabParam()

        'Update開始準備
        If UpInfo.CabCount >= 1 Then
            utResultAdd("■更新ファイルのダウンロード開始")
            pgbCabCount.Maximum = UpInfo.CabCount
            pgbCabCount.Value = 0       '全cabファイル数プログレスバーの設定
            UpInfo.StatusCanStart = True
            tmrDL.Enabled = True
        Else
            Call utUpdateComplete("すでに最新ファイルが適用されています。")
            Closer()
        End If
    End Sub

    ''' <summary>
    ''' Ends a run so it can be retried. An empty message only resets the state and writes nothing
    ''' to the log. The timer is stopped so no further CAB starts.
    ''' </summary>
    Private Sub utUpdateAbort(ByVal aErrorMessage As String)
        If aErrorMessage <> "" Then
            utResultAdd("■Update中止: " & aErrorMessage)
        End If
        cmdUpStart.Enabled = True
        cmdDLStop.Enabled = False
        cmdGo.Enabled = True
        Call InitUpInfo()
        tmrDL.Enabled = False
    End Sub

    ''' <summary>
    ''' File.Delete does not throw when the list file is already gone. FlagCompleted lets Closer
    ''' launch without asking the user first.
    ''' </summary>
    Private Sub utUpdateComplete(ByVal aMessage As String)
        If aMessage <> "" Then
            utResultAdd("■Update完了: " & aMessage)
            utResultAdd("■[閉じる]をクリックすると最新版『タクティクスチャレンジv2』が起動します。")
        End If
        System.IO.File.Delete(UpInfo.DatSavePath)
        tmrDL.Enabled = False
        UpInfo.StatusCanStart = False
        cmdUpStart.Enabled = False '再利用可能とする場合はtrue
        cmdGo.Enabled = True
        pgbCabCount.Maximum = 10    '全cabファイル数プログレスバーの設定
        pgbCabCount.Value = 10      '全cabファイル数プログレスバーの設定
        pgbDL.Value = 100 '本体ファイルダウンロードのプログレスバーの設定
        UpInfo.FlagCompleted = True
    End Sub

    ''' <summary>
    ''' Each line starting with http must have at least five comma fields: URL, package, version,
    ''' release date and destination folder. For example, a URL ending in a.cab with fields pkg,
    ''' 1.0, 0101 and data gives the log a.cab_pkg_1.0_0101.log under v2System\History and places
    ''' the files in Contents\data. A CAB is chosen when its log is missing, and both paths must
    ''' stay inside their base folders. Chosen CABs fill CabParam from row 1.
    ''' </summary>
    Private Function utReadCabParam() As Boolean
        'DLの必要な cab を確認する
        Dim aLineN As Integer
        Dim aCabLog As String
        Dim aCabN As Integer
        Dim aCabParam(4) As String
        'Cab読み込み上書き用
        UpInfo.CabCount = 0
        For aLineN = 1 To UpInfo.LineLast
            If Len(UpInfo.LineValue(aLineN)) >= 4 Then
                If UpInfo.LineValue(aLineN).Substring(0, 4) = "http" Then
                    aCabParam = UpInfo.LineValue(aLineN).Split(","c)
                    aCabLog = System.IO.Path.Combine(CommonInfo.ContentsFolder, "v2System\History")
                    aCabLog = System.IO.Path.Combine(aCabLog, System.IO.Path.GetFileName(aCabParam(0)) & "_" & aCabParam(1) & "_" & aCabParam(2) & "_" & aCabParam(3) & ".log")
                    If Not System.IO.File.Exists(aCabLog) _
                        AndAlso utIsInsideFolder(System.IO.Path.Combine(CommonInfo.ContentsFolder, "v2System\History"), aCabLog) _
                        AndAlso utIsInsideFolder(CommonInfo.ContentsFolder, System.IO.Path.Combine(CommonInfo.ContentsFolder, aCabParam(4))) Then
                        'From ver.1.2.0
                        'URL, Package, version, releaseDate(string) and DestiFolder Description
                        UpInfo.CabCount += 1
                        aCabN = UpInfo.CabCount
                        'URL
                        UpInfo.CabParam(aCabN, 0) = aCabParam(0)
                        'DestiFolder Description
                        UpInfo.CabParam(aCabN, 1) = aCabParam(4)
                        'Package, version, releaseDate(string) Description
                        UpInfo.CabParam(aCabN, 2) = aCabLog
                        utResultAdd("・候補 " & System.IO.Path.GetFileName(aCabParam(0)))
                    End If
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Both paths are turned into full paths, trailing separators are trimmed, and exactly one
    ''' separator is appended before a case-insensitive prefix test. For example, Contents2\x does
    ''' not match the base Contents\, an equal path counts as inside, and a destination such as ..\x
    ''' fails.
    ''' </summary>
    Private Function utIsInsideFolder(ByVal aBaseFolder As String, ByVal aPath As String) As Boolean
        '指定パスが基準フォルダ配下にあるか確認する
        Dim aBase As String = System.IO.Path.GetFullPath(aBaseFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Dim aFull As String = System.IO.Path.GetFullPath(aPath).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Return aFull.StartsWith(aBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' DownloadingFile is set before the asynchronous download starts, so the timer does not start
    ''' another download meanwhile. The Uri constructor throws on a malformed address.
    ''' </summary>
    Private Sub utStartDL(ByVal aURL As String, ByVal aSavePath As String)
        '必要なcabのdlを開始する
        pgbDL.Value = 0  '本体ファイルダウンロードのプログレスバーの設定
        UpInfo.DownloadingFile = System.IO.Path.GetFileName(aURL)
        Dim uri As New Uri(aURL)
        cmdDLStop.Enabled = True
        If downloadClient Is Nothing Then
            downloadClient = New System.Net.WebClient()
            AddHandler downloadClient.DownloadProgressChanged, AddressOf downloadClient_DownloadProgressChanged
            AddHandler downloadClient.DownloadFileCompleted, AddressOf downloadClient_DownloadFileCompleted
        End If
        downloadClient.DownloadFileAsync(uri, aSavePath)
    End Sub

    ''' <summary>
    ''' The old list file is deleted first, so a failed download cannot leave stale content that
    ''' passes the checks. Success is then judged only by whether the file exists and has the right
    ''' markers.
    ''' </summary>
    Private Function utGetUpdateInfo() As Boolean
        Dim aLineChar As String
        If System.IO.File.Exists(UpInfo.DatSavePath) Then System.IO.File.Delete(UpInfo.DatSavePath)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Call CommonModule.GetDownload(CommonInfo.DatURL, UpInfo.DatSavePath)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        'Update情報ファイルの読み込み
        If System.IO.File.Exists(UpInfo.DatSavePath) Then
            Dim cr As New System.IO.StreamReader(UpInfo.DatSavePath, System.Text.Encoding.GetEncoding("Shift-JIS"))
            Call UpInfo.InitLineValue()
            Do
                'ファイルを一行ずつ読み込む
                aLineChar = cr.ReadLine()
                ' Lines shorter than two characters are skipped, and so is a Nothing returned at
                ' end of file, because Len(Nothing) is 0.
                If Len(aLineChar) >= 2 Then
                    UpInfo.LineValue(UpInfo.LineLast) = aLineChar
                    UpInfo.LineLast += 1
                End If
                '"//close"または、ファイルの終わりに達したら抜ける
                If cr.Peek() = -1 Or aLineChar = "//close" Then Exit Do
            Loop
            cr.Close()

            'Update情報の START
            If UpInfo.LineValue(0) = "//update" Then
                'Update情報の CLOSE
                If UpInfo.LineLast >= 2 Then
                    If UpInfo.LineValue(UpInfo.LineLast - 1) = "//close" Then
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Adds a line to the log box, putting a line break before it except for the first line. It
    ''' then moves the caret to the end and scrolls there. Refresh makes the message appear even
    ''' while synchronous work such as the list download blocks the message loop.
    ''' </summary>
    Private Sub utResultAdd(ByVal aNewLine As String)
        If aNewLine <> "" Then
            If txtResult.Text = "" Then
                txtResult.Text += aNewLine
            Else
                txtResult.Text += vbCrLf & aNewLine
            End If
            txtResult.SelectionStart = txtResult.TextLength
            txtResult.Focus()
            txtResult.ScrollToCaret()
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Starts the next CAB only when a run is active and nothing is downloading or unpacking. The
    ''' bar shows the CABs already finished before the counter moves on. For example, with CabCount
    ''' 2 and the counter at 0, CAB 1 starts, then CAB 2, and on the next idle tick the counter
    ''' reaches 3 and the run completes.
    ''' </summary>
    Private Sub tmrDL_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrDL.Tick
        If UpInfo.StatusCanStart And UpInfo.DownloadingFile = "" And UpInfo.UnpackingCab = "" Then
            pgbCabCount.Value = UpInfo.DownloadingNumber
            UpInfo.DownloadingNumber += 1
            If UpInfo.DownloadingNumber > UpInfo.CabCount Then
                Call utUpdateComplete("最新ファイルを適用しました。")
            Else
                Call utStartDL(UpInfo.CabParam(UpInfo.DownloadingNumber, 0), System.IO.Path.Combine(CommonInfo.TempFolder, System.IO.Path.GetFileName(UpInfo.CabParam(UpInfo.DownloadingNumber, 0))))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The image is copied into a new Bitmap and the loaded original is disposed, which releases
    ''' the file lock Image.FromFile holds on it. The link is taken only when the first line of the
    ''' text file has at least seven characters and starts with http.
    ''' </summary>
    Private Sub utRefreshAD()
        '広告画像とリンク先(テキストの1行目)を読み込む
        Dim aLineChar As String
        If System.IO.File.Exists(ADInfo.PicturePath) Then
            Dim aImage As System.Drawing.Image = System.Drawing.Image.FromFile(ADInfo.PicturePath)
            picAD.Image = New System.Drawing.Bitmap(aImage)
            aImage.Dispose()
        End If
        If System.IO.File.Exists(ADInfo.URLTextPath) Then
            Dim cr As New System.IO.StreamReader(ADInfo.URLTextPath, System.Text.Encoding.GetEncoding("Shift-JIS"))
            aLineChar = cr.ReadLine()
            cr.Close()
            picAD.Cursor = System.Windows.Forms.Cursors.Default
            If Len(aLineChar) >= 7 AndAlso aLineChar.Substring(0, 4) = "http" Then
                ADInfo.LinkURL = aLineChar
                picAD.Cursor = System.Windows.Forms.Cursors.Hand
            End If
        End If
    End Sub

    Private Sub picAD_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picAD.Click
        ' Process.Start with a URL hands it to the shell, which opens the default handler.
        If ADInfo.LinkURL <> "" Then System.Diagnostics.Process.Start(ADInfo.LinkURL)
    End Sub

    Private Sub cmdGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGo.Click
        Closer()
    End Sub

    ''' <summary>
    ''' On Error Resume Next keeps a failed start from throwing, and Err.Number is checked just
    ''' after Start. The form closes whether or not the launch happened. The target path is the
    ''' contents folder, then v2System\exe, then the third command-line argument.
    ''' </summary>
    Private Sub Closer()
        On Error Resume Next
        Dim aFlagLaunch As Boolean = False
        'プロセス開始
        If UpInfo.FlagCompleted Then
            aFlagLaunch = True
        ElseIf MsgBox("最新ファイルを適用できませんでした。" & vbCrLf & _
              "現在の環境下にあるファイルで『タクティクスチャレンジv2』を実行しますか？", MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.Yes Then
            aFlagLaunch = True
        End If
        If aFlagLaunch Then
            Dim p As New System.Diagnostics.Process()
            p.StartInfo.FileName = System.IO.Path.Combine(CommonInfo.ContentsFolder, "v2System\exe\" & CommonInfo.LinkExeFile)
            p.StartInfo.Arguments = ""
            p.StartInfo.WorkingDirectory = System.IO.Path.GetDirectoryName(p.StartInfo.FileName)
            p.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal
            p.Start()
            If Err.Number <> 0 Then
                MsgBox(p.StartInfo.FileName & "を起動できませんでした。" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, Me.Text)
            End If
        End If
        Me.Close()
    End Sub
End Class
