Imports Microsoft.Win32
Imports System.IO.Compression
Imports System.Net
Imports System.ComponentModel
Imports System.IO

''' <summary>
''' Main updater form. On load it reads three start arguments, makes sure an extractor program is
''' available and then starts an update run. A run downloads an update list file and picks the cab
''' entries that have no history log yet. tmrDL then handles those cabs one at a time: download,
''' extract with an external process, move the extracted files into the contents folder and write
''' the history log. UpInfo.DownloadingFile and UpInfo.UnpackingCab act as busy flags, and the timer
''' waits while either of them is non-empty.
''' </summary>
Public Class frmMain

    'グローバル変数宣言
    Private downloadClient As WebClient = Nothing

    '****************************************************************************
    ' ▼起動
    '
    '****************************************************************************
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Counts only non-empty arguments. Position 1 is the update list URL, 2 is the contents
        ' folder and 3 is the program launched at the end. Any arguments after the third are
        ' counted but ignored.
        Dim vArgCount As Integer = 0    'LoadExe実行オプション用
        Dim vArgValue As String
        Dim vSrc As String
        Dim vDst As String

        Dim fileDialog As System.Windows.Forms.OpenFileDialog

        Me.Text = My.Application.Info.Title & " - Ver." & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision

        'レジストリキー参照先名称設定
        RegKey = Registry.CurrentUser.CreateSubKey("Software\Garsato\Players")

        ' Empty arguments are skipped, so the arguments ("", "u", "c", "x") still fill all three
        ' settings with u, c and x.
        For Each vArgValue In My.Application.CommandLineArgs

            If vArgValue <> "" Then

                vArgCount = vArgCount + 1

                Select Case vArgCount
                    Case 1
                        CommonInfo.DatURL = vArgValue
                    Case 2
                        CommonInfo.ContentsFolder = vArgValue
                    Case 3
                        CommonInfo.LinkExeFile = vArgValue
                End Select

            End If

        Next

        ' With fewer than three non-empty arguments the form closes before any path or update work
        ' begins.
        If vArgCount < 3 Then   '最低数の引数が渡されたかチェック
            MsgBox("起動に必要な情報が不足しています。", MsgBoxStyle.OkOnly, Me.Text)
            Me.Close()
            Exit Sub
        End If

        ' Runs only after the three arguments have been stored in CommonInfo.
        InitCommonInfo()
        InitUpInfo()

        ADInfo.PicturePath = Path.Combine(CommonInfo.ContentsFolder, "exe\media\tc3ad.png")
        ADInfo.URLTextPath = Path.Combine(CommonInfo.ContentsFolder, "exe\media\tc3ad.txt")
        utRefreshAD()

        'フォームや他コンポーネント描画
        Me.Show()
        ' Show and Refresh paint the form now, before any dialog below and before the automatic
        ' update start. Otherwise the form would first appear only after Load returns.
        Me.Refresh()

        ' An empty extractor path starts a recovery step. If expand.exe exists in the system
        ' directory, the user picks extrac32.ex_, it is expanded to the system drive root and then
        ' copied under the contents folder. If the user picks a file with a different name,
        ' nothing is copied, Extrac32Path stays empty, and cmdUpStart_Click later aborts because
        ' File.Exists fails.
        If CommonInfo.Extrac32Path = "" Then
            MsgBox("Extrac32.exeが見つかりません。" & vbCrLf & "Extrac32.exeはファイル展開に必要なWindowsのファイルです。", MsgBoxStyle.OkOnly, "ファイル展開に関する問題点")
            Dim extractEXE As String = Path.Combine(System.Environment.SystemDirectory, "expand.exe")
            If File.Exists(extractEXE) Then
                MsgBox("WindowsXP/2000のインストールCDをドライブにセットし、I386フォルダにあるExtrac32.ex_を指定してください。", MsgBoxStyle.OkOnly, "Extrac32.exe復旧")
                utResultAdd("■WindowsXP/2000のインストールCDをドライブにセットし、I386フォルダにあるExtrac32.ex_を指定してください。")
                fileDialog = New System.Windows.Forms.OpenFileDialog
                fileDialog.Filter = "Windowsインストール元ファイル (*.ex_)|extrac32.ex_"
                fileDialog.FilterIndex = 1
                If fileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    vSrc = fileDialog.FileName
                    ' UCase is applied to both sides, so the name check ignores case, for example
                    ' EXTRAC32.EX_ is accepted.
                    If UCase(Path.GetFileName(vSrc)) = UCase("extrac32.ex_") Then
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                        vDst = System.IO.Path.Combine(GetSystemDrive, "extrac32.exe")
                        CommonInfo.Extrac32Path = System.IO.Path.Combine(CommonInfo.ContentsFolder, "exe\media\extrac32.exe")
                        ' An extrac32.exe already at the system drive root is reused without
                        ' expanding. The copy always overwrites the target under the contents
                        ' folder.
                        If File.Exists(vDst) Then
                            File.Copy(vDst, CommonInfo.Extrac32Path, True)
                        Else
                            ' The Wait argument True blocks until expand finishes, so the copy
                            ' below sees the finished output. The paths are quoted so that spaces
                            ' in them work.
                            Shell(extractEXE & " """ & vSrc & """ """ & vDst & """", AppWinStyle.Hide, True)
                            File.Copy(vDst, CommonInfo.Extrac32Path, True)
                        End If
                        utResultAdd("→Extrac32.exeの復旧作業が完了しました。")
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                    End If
                Else
                    utResultAdd("→Extrac32.exeの復旧作業が中止されました。")
                    MsgBox("Extrac32.exeの復旧作業を行なえないため続行できません。", MsgBoxStyle.OkOnly, "ファイル展開に関する問題点")
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                    ' Launch stays available so the user can still start the program with the
                    ' current files. Exit Sub skips the automatic update start.
                    cmdGo.Enabled = True
                    Exit Sub
                End If
            Else
                MsgBox("Expand.exeが見つかりません。" & vbCrLf & "Extrac32.exeの復旧作業を行なえないため続行できません。", MsgBoxStyle.OkOnly, "ファイル展開に関する問題点")
                utResultAdd("→Extrac32.exeの復旧作業を続行できません。")
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                cmdGo.Enabled = True
                Exit Sub
            End If

        End If

        ' Calls the update button handler directly, so an update run begins as soon as loading
        ' succeeds.
        cmdUpStart_Click(sender, e)


    End Sub

    '****************************************************************************
    '▼専用gzip圧縮機
    '
    '****************************************************************************
    Private Sub cmdCompress_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCompress.Click

        Dim fileDialog As System.Windows.Forms.OpenFileDialog
        Dim vSrcFile As String

        fileDialog = New System.Windows.Forms.OpenFileDialog
        fileDialog.Filter = "Files (*.*)|*.*"
        fileDialog.FilterIndex = 1
        If fileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            vSrcFile = fileDialog.FileName
            If MsgBox(vSrcFile & "を圧縮しますか？", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                ' The message box shows the path returned by utGzipCompress, that is, the new .gz
                ' file.
                MsgBox(utGzipCompress(vSrcFile), MsgBoxStyle.OkOnly, "圧縮完了")
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            End If
        End If

    End Sub


    '****************************************************************************
    '▼専用gzip展開ツール
    '
    '****************************************************************************
    Private Sub cmdDecompress_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDecompress.Click

        Dim fileDialog As System.Windows.Forms.OpenFileDialog
        Dim vSrcFile As String

        fileDialog = New System.Windows.Forms.OpenFileDialog
        fileDialog.Filter = "gzip files (*.gz)|*.gz"
        fileDialog.FilterIndex = 1
        If fileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            vSrcFile = fileDialog.FileName
            If MsgBox(vSrcFile & "を解凍しますか？", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                ' The output name is the input name plus ".bmp", for example x.gz becomes
                ' x.gz.bmp.
                MsgBox(utGzipDecompress(vSrcFile, vSrcFile & ".bmp"), MsgBoxStyle.OkOnly, "展開完了")
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            End If
        End If

    End Sub

    '****************************************************************************
    '▼gzip圧縮
    '
    '****************************************************************************
    Private Function utGzipCompress(ByVal aSrcPath As String) As String

        Dim vGDestPath As String
        Dim vByteData() As Byte
        Dim vStreamRead As System.IO.FileStream
        Dim vStreamWrite As System.IO.FileStream
        Dim vGZipStream As System.IO.Compression.GZipStream

        ' The output goes next to the source, for example a.txt becomes a.txt.gz. FileMode.Create
        ' below overwrites an existing file.
        vGDestPath = aSrcPath & ".gz"

        'ファイル内容を1バイト型へ読み込む
        vStreamRead = New System.IO.FileStream(aSrcPath, FileMode.Open, FileAccess.Read)
        ' The whole file is read into memory at once. For a zero-length file, ReDim to -1 gives an
        ' empty array and the output is a gzip file with no payload.
        ReDim vByteData(CInt(vStreamRead.Length) - 1)
        vStreamRead.Read(vByteData, 0, vByteData.Length)
        vStreamRead.Close()

        'gzip化
        vStreamWrite = New System.IO.FileStream(vGDestPath, FileMode.Create)
        vGZipStream = New System.IO.Compression.GZipStream(vStreamWrite, CompressionMode.Compress)
        vGZipStream.Write(vByteData, 0, vByteData.Length)
        ' Closing the GZipStream writes the gzip trailer and also closes vStreamWrite, which was
        ' passed without leaveOpen.
        vGZipStream.Close()

        utGzipCompress = vGDestPath

    End Function

    '****************************************************************************
    '▼gunzip展開ツール
    '
    '****************************************************************************
    Private Function utGzipDecompress(ByVal aGZipPath As String, ByVal aDestPath As String) As String

        Dim vStreamRead As FileStream
        Dim vGunzip As GZipStream
        Dim vOut As FileStream
        ' VB array bounds are upper indexes, so this buffer holds 1025 bytes, and each Read asks
        ' for up to 1025.
        Dim vBuf(1024) As Byte

        'gunzip展開
        vStreamRead = New FileStream(aGZipPath, FileMode.Open, FileAccess.Read)

        vGunzip = New GZipStream(vStreamRead, CompressionMode.Decompress)

        vOut = New FileStream(aDestPath, FileMode.Create, FileAccess.Write)

        While True
            ' Read returns 0 only at end of stream. Until then each pass writes exactly the len
            ' bytes it got.
            Dim len As Integer = vGunzip.Read(vBuf, 0, vBuf.Length)
            If len = 0 Then
                Exit While
            End If
            vOut.Write(vBuf, 0, len)
        End While

        vOut.Close()
        ' Closing the GZipStream also closes vStreamRead beneath it.
        vGunzip.Close()

        utGzipDecompress = aDestPath

    End Function

    '***************************************
    'レジストリへ書き込み
    '***************************************
    Private Sub utRegCreateCU(ByVal aGroup As String, ByVal aKeyName As String, ByVal aValue As String)

        Dim vRegistryKey As RegistryKey

        ' CreateSubKey opens the HKCU subkey, or creates it if it is missing, so SetValue always
        ' has a writable key.
        vRegistryKey = Registry.CurrentUser.CreateSubKey(aGroup)

        vRegistryKey.SetValue(aKeyName, aValue)

        vRegistryKey.Close()

    End Sub

    '***************************************
    'レジストリへ参照
    '***************************************
    Private Function utRegGetCU(ByVal aGroup As String, ByVal aKeyName As String) As String

        Dim vRegistryKey As RegistryKey
        Dim vValue As String

        ' The key is opened read-only. A missing key returns "" before any value lookup.
        vRegistryKey = Registry.CurrentUser.OpenSubKey(aGroup, False)
        'key が存在しない時は "" を返す
        If vRegistryKey Is Nothing Then
            Return ""
        End If

        vValue = CStr(vRegistryKey.GetValue(aKeyName))
        vRegistryKey.Close()

        utRegGetCU = vValue

    End Function

    '****************************************************************************
    '▼中止ボタン
    '
    '****************************************************************************
    Private Sub cmdDLStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDLStop.Click

        ' Nothing happens before the first download creates the client. After CancelAsync, the
        ' completion handler sees Cancelled and aborts the run.
        If downloadClient IsNot Nothing Then
            downloadClient.CancelAsync()
        End If

    End Sub

    'ダウンロードの進行状況が変わった時 
    Private Sub downloadClient_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)

        '進行状況を表示する 
        pgbDL.Value = e.ProgressPercentage

    End Sub

    'ダウンロードが完了したか、中止された時 
    Private Sub downloadClient_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

        '完了したときは、エラーがキャンセルを調べる 
        If e.Error IsNot Nothing Then
            ' Errors are checked before cancellation. Both paths end in utUpdateAbort, which stops
            ' the timer and resets UpInfo, so no later cab is started.
            utUpdateAbort(e.Error.Message)
            Return
        End If
        If e.Cancelled Then
            '中止されたとき
            utUpdateAbort("キャンセルされました。")
            Return
        End If

        utResultAdd("→" & UpInfo.DownloadingFile & "のダウンロード完了。")

        'ダウンロードしたファイルをTempファイルへ移動する前の一時保存先
        UpInfo.UnpackingCab = Path.Combine(CommonInfo.TempFolder, System.IO.Path.GetFileName(UpInfo.CabParam(UpInfo.DownloadingNumber, 0)))
        ' Returns as soon as the extractor process starts. The run continues in p_Exited.
        utUnpackCab(UpInfo.UnpackingCab)
        UpInfo.DownloadingFile = ""
        cmdDLStop.Enabled = False
        pgbDL.Value = 0

    End Sub

    '****************************************************************************
    '▼Cab展開
    '
    '****************************************************************************
    Private Sub cmdCabExtract_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCabExtract.Click

        Dim fileDialog As System.Windows.Forms.OpenFileDialog
        Dim vSrcFile As String

        fileDialog = New System.Windows.Forms.OpenFileDialog
        fileDialog.Filter = "cab files (*.cab)|*.cab"
        fileDialog.FilterIndex = 1
        If fileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            vSrcFile = fileDialog.FileName
            If MsgBox(vSrcFile & "を解凍しますか？", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                utUnpackCab(vSrcFile)
            End If
        End If

    End Sub

    'Cabファイルの展開
    Private Sub utUnpackCab(ByVal aCabPath As String)

        ' Runs the extractor hidden with "/e" and the quoted cab path. The working directory is
        ' the cab's folder, so for update cabs the output lands in TempFolder.
        Dim vProcess As New System.Diagnostics.Process()

        '実行されるファイル 
        vProcess.StartInfo.FileName = CommonInfo.Extrac32Path
        ' If no extractor path is set, extrac32.exe in the system directory is used instead.
        If CommonInfo.Extrac32Path = "" Then
            vProcess.StartInfo.FileName = Path.Combine(System.Environment.SystemDirectory, "extrac32.exe")
        End If
        vProcess.StartInfo.Arguments = "/e " & """" & aCabPath & """"
        vProcess.StartInfo.WorkingDirectory = Path.GetDirectoryName(aCabPath)

        vProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden

        vProcess.EnableRaisingEvents = True
        ' SynchronizingObject raises Exited on the form's thread, so p_Exited can update controls
        ' and UpInfo together with the timer.
        vProcess.SynchronizingObject = Me '実行ファイルはこのアプリケーション
        'プロセスの終了を通知
        AddHandler vProcess.Exited, AddressOf p_Exited
        vProcess.Start()

    End Sub

    ''' <summary>
    ''' Unless UpInfo.UnpackingCab names an existing file, the handler only disposes the process.
    ''' This is the case for an extraction started from cmdCabExtract while no update cab is
    ''' pending.
    ''' </summary>
    Private Sub p_Exited(ByVal sender As Object, ByVal e As EventArgs)

        Dim vSearchPath As String
        Dim vFileName As String
        Dim vSearchDirectory() As String
        Dim vCopyToDir As String
        Dim vProcess As Process = CType(sender, Process)
        ' ExitCode is read before Dispose, because it cannot be read after the process is
        ' released.
        Dim vExitCode As Integer = vProcess.ExitCode

        '終了したextrac32のプロセスを解放
        vProcess.Dispose()

        'Tempに保存したCabが存在するかチェックし、除去する
        If File.Exists(UpInfo.UnpackingCab) Then

            '展開に失敗したCabは履歴を作らずに中止する(再試行で取り直す)
            If vExitCode <> 0 Then
                ' No history log is written and the cab is left in place, so the same cab is a
                ' candidate again on the next run.
                utUpdateAbort(Path.GetFileName(UpInfo.UnpackingCab) & "を展開できませんでした。")
                Exit Sub
            End If

            'ファイル展開完了
            utResultAdd("→" & Path.GetFileName(UpInfo.UnpackingCab) & "の展開完了。")
            ' The cab is deleted first so that the loop below does not move the cab itself into
            ' the contents folder.
            File.Delete(UpInfo.UnpackingCab)

            ' Every file directly in TempFolder is moved, not only the files just extracted. For
            ' example, with CabParam(n,1) = "exe\media", Temp\a.dll becomes
            ' Contents\exe\media\a.dll.
            vSearchDirectory = Directory.GetFiles(CommonInfo.TempFolder)

            For Each vSearchPath In vSearchDirectory
                vCopyToDir = Path.Combine(CommonInfo.ContentsFolder, UpInfo.CabParam(UpInfo.DownloadingNumber, 1))
                If Not Directory.Exists(vCopyToDir) Then
                    Directory.CreateDirectory(vCopyToDir)
                End If
                vCopyToDir = Path.Combine(vCopyToDir, System.IO.Path.GetFileName(vSearchPath))
                ' A copy with overwrite followed by a delete works as a move that replaces any
                ' existing file of the same name.
                File.Copy(vSearchPath, vCopyToDir, True)
                File.Delete(vSearchPath)
                ' An empty subfolder field means the files went to the contents root, which the
                ' log reports as (Contents).
                If UpInfo.CabParam(UpInfo.DownloadingNumber, 1) <> "" Then
                    utResultAdd("→" & System.IO.Path.GetFileName(vCopyToDir) & "を " & UpInfo.CabParam(UpInfo.DownloadingNumber, 1) & " へ配置。")
                Else
                    utResultAdd("→" & System.IO.Path.GetFileName(vCopyToDir) & "を (Contents) へ配置。")
                End If
            Next

            'ログファイル作成
            vFileName = UpInfo.CabParam(UpInfo.DownloadingNumber, 2)
            If Not Directory.Exists(Path.GetDirectoryName(vFileName)) Then
                Directory.CreateDirectory(Path.GetDirectoryName(vFileName))
            End If
            File.Create(vFileName).Close()

            ' Clearing this flag lets tmrDL_Tick start the next cab.
            UpInfo.UnpackingCab = ""

        End If

    End Sub

    '****************************************************************************
    '▼アップデート実行(パワーアッブじゃぁ！)
    '
    '****************************************************************************
    Private Sub cmdUpStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpStart.Click

        txtResult.Text = ""
        ' Ten is only a placeholder maximum until utReadCabParam has counted the cabs.
        pgbCabCount.Maximum = 10
        pgbCabCount.Value = 0
        cmdUpStart.Enabled = False

        'Update情報初期化
        InitUpInfo()

        'Extrac32が存在しているかチェック
        If Not File.Exists(CommonInfo.Extrac32Path) Then
            utUpdateAbort("Extrac32.exeが見つかりません。")
            Exit Sub
        End If

        ' The contents folder is required because every target folder and history log is resolved
        ' under it.
        If Not Directory.Exists(CommonInfo.ContentsFolder) Then
            utUpdateAbort("Contentsフォルダが存在しません。")
            Exit Sub
        End If

        utResultAdd("■接続準備...")
        utGetUpdateInfo()

        utResultAdd("■Update情報ダウンロード開始")
        ' Succeeds only when the list file downloaded and passed the header and trailer check.
        If utGetUpdateInfo() Then
            utResultAdd("→Update情報ダウンロード完了。")
        Else
            utUpdateAbort("Update情報をダウンロードできません。[再試行]を実行してもダウンロードできない場合は再起動してください。")
            Exit Sub
        End If

        ' Fills UpInfo.CabCount and UpInfo.CabParam rows from index 1.
        utReadCabParam()

        ' With at least one cab, the timer starts. tmrDL_Tick increments DownloadingNumber before
        ' it uses the number as the CabParam row.
        If UpInfo.CabCount >= 1 Then
            utResultAdd("■更新ファイルのダウンロード開始")
            pgbCabCount.Maximum = UpInfo.CabCount
            pgbCabCount.Value = 0
            '更新開始フラグ→ON
            UpInfo.StatusCanStart = True
            tmrDL.Enabled = True
        Else
            utUpdateComplete("すでに最新ファイルが適用されています。")
        End If

    End Sub

    '****************************************************************************
    '▼Updateを中止する
    '
    '****************************************************************************
    Private Sub utUpdateAbort(ByVal aErrorMessage As String)

        ' An empty message aborts without adding a log line.
        If aErrorMessage <> "" Then
            utResultAdd("■Update中止: " & aErrorMessage)
        End If
        ' Re-enables retry and launch and disables stop. Then it resets UpInfo and stops the
        ' timer, so any pending cab work is dropped.
        cmdUpStart.Enabled = True
        cmdDLStop.Enabled = False
        cmdGo.Enabled = True
        InitUpInfo()
        tmrDL.Enabled = False

    End Sub

    '****************************************************************************
    '▼Updateを終了する
    '
    '****************************************************************************
    Private Sub utUpdateComplete(ByVal aMessage As String)

        ' An empty message skips the two log lines, but the cleanup below still runs.
        If aMessage <> "" Then
            utResultAdd("■Update完了: " & aMessage)
            utResultAdd("■[閉じる]をクリックすると最新版『タクティクスチャレンジ！』が起動します。")
        End If
        ' The list file is removed after a finished run. File.Delete does not throw when the file
        ' is already gone.
        File.Delete(UpInfo.DatSavePath)

        ' Reloads the picture and link in case the update replaced those files.
        utRefreshAD()

        tmrDL.Enabled = False
        UpInfo.StatusCanStart = False
        cmdUpStart.Enabled = False
        cmdGo.Enabled = True
        pgbCabCount.Maximum = 10
        pgbCabCount.Value = 10
        pgbDL.Value = 100
        ' cmdGo_Click reads this flag to launch without asking the user.
        UpInfo.FlagCompleted = True

    End Sub

    'パッケージパラメータの取得
    Private Function utReadCabParam() As Boolean

        Dim vLineCount As Integer
        ' Each selected line must have at least five comma fields: URL, three naming fields and a
        ' target subfolder. Split replaces this array for every line.
        Dim vCabParam(4) As String
        Dim vHistoryLog As String

        'Cab数カウント開始
        UpInfo.CabCount = 0

        'datファイルを読み込みCab数の取得
        For vLineCount = 1 To UpInfo.LineLast
            ' Only lines starting with lowercase "http" are cab entries. The test is
            ' case-sensitive, and shorter lines are skipped before Substring.
            If Len(UpInfo.LineValue(vLineCount)) >= Len("http") Then
                If UpInfo.LineValue(vLineCount).Substring(0, Len("http")) = "http" Then
                    vCabParam = UpInfo.LineValue(vLineCount).Split(","c)
                    '履歴ファイルのパスを設定
                    vHistoryLog = Path.Combine(CommonInfo.ContentsFolder, "History")
                    ' The log name is the URL file name plus fields 1 to 3. For example,
                    ' ".../a.cab,1,2,3,exe" gives History\a.cab_1_2_3.log with the target
                    ' subfolder "exe".
                    vHistoryLog = Path.Combine(vHistoryLog, System.IO.Path.GetFileName(vCabParam(0)) & "_" & vCabParam(1) & "_" & vCabParam(2) & "_" & vCabParam(3) & ".log")
                    'ログファイルが存在しないcabが対象
                    If Not File.Exists(vHistoryLog) Then
                        '配置先と履歴ファイルがContentsフォルダ内に収まるcabのみ対象
                        If utIsInsideFolder(Path.Combine(CommonInfo.ContentsFolder, "History"), vHistoryLog) AndAlso _
                            utIsInsideFolder(CommonInfo.ContentsFolder, Path.Combine(CommonInfo.ContentsFolder, vCabParam(4))) Then
                            ' Column 0 holds the URL, column 1 the target subfolder and column 2
                            ' the full log path. p_Exited and tmrDL_Tick read these columns.
                            UpInfo.CabCount = UpInfo.CabCount + 1
                            UpInfo.CabParam(UpInfo.CabCount, 0) = vCabParam(0)
                            UpInfo.CabParam(UpInfo.CabCount, 1) = vCabParam(4)
                            UpInfo.CabParam(UpInfo.CabCount, 2) = vHistoryLog
                            utResultAdd("・候補 " & System.IO.Path.GetFileName(vCabParam(0)))
                        Else
                            utResultAdd("・対象外 " & System.IO.Path.GetFileName(vCabParam(0)))
                        End If
                    End If
                End If
            End If
        Next

    End Function

    '指定パスが基準フォルダ内にあるかチェック
    Private Function utIsInsideFolder(ByVal aBaseFolder As String, ByVal aPath As String) As Boolean

        ' GetFullPath resolves ".." and relative parts against the current directory. An empty
        ' input stands for the current directory.
        Dim vBase As String = Path.GetFullPath(If(aBaseFolder = "", ".", aBaseFolder))
        Dim vFull As String = Path.GetFullPath(If(aPath = "", ".", aPath))

        ' Appending a trailing separator to both paths makes the prefix test match whole folder
        ' names. C:\A\ does not prefix C:\AB\, but the base folder itself counts as inside.
        If Not vBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            vBase = vBase & Path.DirectorySeparatorChar
        End If
        If Not vFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            vFull = vFull & Path.DirectorySeparatorChar
        End If

        ' The comparison is ordinal and ignores case, so paths that differ only in letter case
        ' count as the same.
        Return vFull.StartsWith(vBase, StringComparison.OrdinalIgnoreCase)

    End Function

    '****************************************************************************
    '▼ダウンロード開始
    '
    '****************************************************************************
    Private Sub utStartDL(ByVal aURL As String, ByVal aSavePath As String)

        '経過表示pgbクリア
        pgbDL.Value = 0

        'ダウンロードするファイル取得
        UpInfo.DownloadingFile = System.IO.Path.GetFileName(aURL)

        'ダウンロードするファイルのURL 
        Dim vURL As New System.Uri(aURL)

        ' Stop becomes available only while a download is running.
        cmdDLStop.Enabled = True

        ' Both handlers are attached only when the client is first created. Attaching them again
        ' would make each event run the handlers twice.
        If downloadClient Is Nothing Then
            'WebClientインスタンス作成、イベントハンドラ追加 
            downloadClient = New WebClient
            'ダウンロードの進行状況が変わったことを通知するイベントにハンドラを追加 
            AddHandler downloadClient.DownloadProgressChanged, AddressOf downloadClient_DownloadProgressChanged
            'ダウンロードが完了した時に通知されるイベントにハンドラを追加 
            AddHandler downloadClient.DownloadFileCompleted, AddressOf downloadClient_DownloadFileCompleted
        End If

        'ダウンロード開始 
        downloadClient.DownloadFileAsync(vURL, aSavePath)

    End Sub

    'UpdateInfoのダウンロード
    Private Function utGetUpdateInfo() As Boolean

        Dim vSR As System.IO.StreamReader
        Dim vStr As String

        ' An old list file is removed first, so a stale copy cannot pass the check if the new
        ' download writes no file.
        If File.Exists(UpInfo.DatSavePath) Then
            File.Delete(UpInfo.DatSavePath)
        End If

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        ' This download completes before the code continues (note the wait cursor), unlike the cab
        ' downloads.
        GetDownload(CommonInfo.DatURL, UpInfo.DatSavePath)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        'DatSavePathのファイルチェック
        If File.Exists(UpInfo.DatSavePath) Then

            'TextファイルをStreamで開く
            vSR = New StreamReader(UpInfo.DatSavePath, System.Text.Encoding.GetEncoding("Shift-JIS"))
            ' Lines shorter than two characters are not stored. LineLast always points at the next
            ' free slot.
            UpInfo.InitLineValue()
            Do
                vStr = vSR.ReadLine()
                If Len(vStr) >= 2 Then
                    UpInfo.LineValue(UpInfo.LineLast) = vStr
                    UpInfo.LineLast = UpInfo.LineLast + 1
                End If
                '//closeが読み込まれたら終了
                If vSR.Peek = -1 Or vStr = "//close" Then Exit Do
            Loop

            '「ファイルを閉じる
            vSR.Close()

            'ダウンロードしたファイルが正常かチェック
            If UpInfo.LineValue(0) = "//update" AndAlso _
                UpInfo.LineLast >= 2 AndAlso _
                UpInfo.LineValue(UpInfo.LineLast - 1) = "//close" Then
                ' Valid only with the "//update" header first and "//close" as the last stored
                ' line. A cut-off download fails the check.
                Return True
            Else
                Return False
            End If

        Else
            Return False
        End If

    End Function

    '****************************************************************************
    'リストボックス情報追加
    '
    '****************************************************************************
    Private Sub utResultAdd(ByVal aNewLine As String)

        ' Empty text adds nothing. The first line is added without a leading line break.
        If aNewLine <> "" Then
            If txtResult.Text = "" Then
                txtResult.Text = txtResult.Text & aNewLine
            Else
                txtResult.Text = txtResult.Text & vbCrLf & aNewLine
            End If

            'リストボックスを自動スクロール
            txtResult.SelectionStart = txtResult.TextLength
            ' Moving the caret to the end and scrolling keeps the newest line visible.
            txtResult.Focus()
            txtResult.ScrollToCaret()
            ' Refresh paints the log while long synchronous steps run, such as the list download.
            Me.Refresh()

        End If

    End Sub

    '****************************************************************************
    '▼広告表示
    '
    '****************************************************************************
    Private Sub utRefreshAD()

        Dim vImage As System.Drawing.Image
        Dim vBitMap As System.Drawing.Bitmap
        Dim vSR As System.IO.StreamReader
        Dim vStr As String

        If System.IO.File.Exists(ADInfo.PicturePath) Then
            'Imageオブジェクトを作成する
            vImage = System.Drawing.Image.FromFile( _
            ADInfo.PicturePath)
            ' Copying into a new Bitmap and then disposing the FromFile image releases the lock on
            ' PicturePath, so an update can overwrite the picture.
            vBitMap = New System.Drawing.Bitmap(vImage)
            picAD.Image = vBitMap
            'リソースを解放する
            vImage.Dispose()
        End If

        If System.IO.File.Exists(ADInfo.URLTextPath) Then
            vSR = New StreamReader(ADInfo.URLTextPath, System.Text.Encoding.GetEncoding("Shift-JIS"))
            vStr = vSR.ReadLine()
            picAD.Cursor = Cursors.Default
            ' Only the first line is read. Len of an empty read is 0, and AndAlso skips the
            ' Substring, so a short or empty file gives no link and the default cursor.
            If Len(vStr) >= 7 AndAlso vStr.Substring(0, Len("http")) = "http" Then
                ADInfo.LinkURL = vStr
                picAD.Cursor = Cursors.Hand
            End If
            vSR.Close()
        End If

    End Sub

    '****************************************************************************
    'ダウンロードタイマー
    '
    '****************************************************************************
    Private Sub tmrDL_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrDL.Tick

        ' A new step starts only after a run has begun and while no download and no extraction are
        ' in progress. And evaluates all three conditions.
        If UpInfo.StatusCanStart And _
            UpInfo.DownloadingFile = "" And _
            UpInfo.UnpackingCab = "" Then
            'ダウンロードを開始する

            pgbCabCount.Value = UpInfo.DownloadingNumber

            '更新開始!
            UpInfo.DownloadingNumber = UpInfo.DownloadingNumber + 1

            ' With CabCount 2, successive ticks start cab 1, then cab 2, and on the third step the
            ' number 3 exceeds the count and the run completes.
            If UpInfo.DownloadingNumber > UpInfo.CabCount Then
                'Cabのダウンロードが終了したと判断されたら
                utUpdateComplete("最新ファイルを適用しました。")
            Else
                ' The file is saved in TempFolder under the URL's file name. The completion
                ' handler rebuilds the same path.
                utStartDL(UpInfo.CabParam(UpInfo.DownloadingNumber, 0), Path.Combine(CommonInfo.TempFolder, System.IO.Path.GetFileName(UpInfo.CabParam(UpInfo.DownloadingNumber, 0))))
            End If


        End If

    End Sub

    '****************************************************************************
    '▼画像クリック
    '
    '****************************************************************************
    Private Sub picAD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picAD.Click

        ' LinkURL is set only by utRefreshAD for lines that start with "http". The shell opens it
        ' with the default handler.
        If ADInfo.LinkURL <> "" Then
            System.Diagnostics.Process.Start(ADInfo.LinkURL)
        End If

    End Sub

    '****************************************************************************
    '▼閉じる
    '
    '****************************************************************************
    Private Sub cmdGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGo.Click


        ' Resume Next keeps a failed Start from throwing. The error is reported through Err below
        ' and the form still closes.
        On Error Resume Next

        Dim resLG As Boolean = False

        ' After a completed run the program launches without asking. Otherwise the user decides
        ' whether to run the current files.
        If UpInfo.FlagCompleted Then
            resLG = True
        ElseIf MsgBox("最新ファイルを適用できませんでした。" & vbCrLf & "現在の環境下にあるファイルで『タクティクスチャレンジ！』を実行しますか？", MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.Yes Then
            resLG = True
        End If

        If resLG Then
            Dim p As System.Diagnostics.Process
            p = New System.Diagnostics.Process()
            ' The program is resolved as contents\exe\ plus the third start argument, and its own
            ' folder becomes the working directory.
            p.StartInfo.FileName = Path.Combine(CommonInfo.ContentsFolder, "exe\" & CommonInfo.LinkExeFile)
            p.StartInfo.Arguments = ""
            p.StartInfo.WorkingDirectory = System.IO.Path.GetDirectoryName(p.StartInfo.FileName)
            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            p.Start()
            If Err.Number <> 0 Then
                MsgBox(p.StartInfo.FileName & "を起動できませんでした。" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, Me.Text)
            End If
        End If

        ' The form closes whether or not the program started and whichever answer the user gave.
        Me.Close()

    End Sub

    '****************************************************************************
    '▼最新情報をみる
    '
    '****************************************************************************
    Private Sub cmdInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInfo.Click

        ' Opens a fixed information page with the shell's default handler.
        System.Diagnostics.Process.Start("https://garsato.example/library/tc3guide/v00index.html")

    End Sub

End Class
