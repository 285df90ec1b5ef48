Imports System.Collections.Concurrent
Imports System.Net
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'フォームはすべて同じ UI スレッドで作り、メッセージを処理する
Public Module Ui

    ''' <summary>
    ''' Jobs queued by Run are taken in order by the one UI thread, which blocks while the
    ''' collection is empty.
    ''' </summary>
    Private ReadOnly vJobs As New BlockingCollection(Of Action)
    ''' <summary>
    ''' Forms registered by AddForm during the current job; they are disposed and the list is
    ''' cleared when the job ends.
    ''' </summary>
    Private ReadOnly vForms As New List(Of Form)
    ''' <summary>
    ''' Created by the first Run and kept for the rest of the test run, so every form shares one STA
    ''' thread and its synchronization context.
    ''' </summary>
    Private vThread As Thread

    '処理を UI スレッドで実行し、作ったフォームを破棄する
    Public Sub Run(ByVal aJob As Action)
        ' Holds an exception thrown by the job so that it can be rethrown on the test thread,
        ' where xUnit reports it.
        Dim vError As Exception = Nothing
        Dim vDone As New ManualResetEventSlim()
        ' Only the first call starts the thread; later calls reuse it.
        If vThread Is Nothing Then
            vThread = New Thread(AddressOf utLoop) With {.IsBackground = True}
            ' Windows Forms needs a single-threaded apartment, and it must be set before the
            ' thread starts.
            vThread.SetApartmentState(ApartmentState.STA)
            vThread.Start()
        End If
        ' Registered forms are disposed and completion is signalled whether or not the job throws,
        ' so a failing job still releases the waiting caller.
        vJobs.Add(Sub()
                      Try
                          aJob()
                      Catch ex As Exception
                          vError = ex
                      End Try
                      ' Disposing only after the job keeps forms alive while the assertions
                      ' inspect them and removes them before the next job.
                      For Each vForm In vForms
                          vForm.Dispose()
                      Next
                      vForms.Clear()
                      vDone.Set()
                  End Sub)
        ' Blocks the test thread until the UI thread has finished both the job and the cleanup.
        vDone.Wait()
        ' ExceptionDispatchInfo rethrows the original exception with its stack trace instead of
        ' wrapping it.
        If vError IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(vError).Throw()
    End Sub

    Private Sub utLoop()
        ' ThrowException makes unhandled UI exceptions propagate instead of going to the Windows
        ' Forms thread exception handler.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException)
        ' Work that code in a job posts through the synchronization context comes back to this
        ' thread.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' GetConsumingEnumerable waits for each new job; nothing marks the collection complete, so
        ' the loop runs until the background thread ends with the process.
        For Each vJob In vJobs.GetConsumingEnumerable()
            vJob()
        Next
    End Sub

    'メッセージを処理しながら条件が成り立つまで待つ
    Public Function WaitFor(ByVal aCondition As Func(Of Boolean), Optional ByVal aSeconds As Integer = 20) As Boolean
        ' With the default of 20 seconds, a condition still false after that returns False rather
        ' than failing the test here.
        Dim vEnd As DateTime = DateTime.Now.AddSeconds(aSeconds)
        ' The condition is checked first, so one that is already true returns at once without
        ' processing messages.
        Do Until aCondition()
            If DateTime.Now > vEnd Then Return False
            ' DoEvents processes pending window messages, so handlers that post back to this UI
            ' thread can run while waiting; the 10 ms sleep keeps the loop from spinning.
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Registers a form for disposal at the end of the current Run job.
    ''' </summary>
    Friend Sub AddForm(ByVal aForm As Form)
        vForms.Add(aForm)
    End Sub

End Module

'各プログラム(UpdaterFX4 / UpdaterFX)の frmMain と CommonModule
Public Class Prog

    Public ReadOnly HistoryDir As String    'Contents 相対の履歴フォルダ
    Public ReadOnly GameDir As String       'Contents 相対のゲームのフォルダ
    Public ReadOnly ADBase As String        '広告画像・リンクのパス(拡張子なし)
    ''' <summary>
    ''' The form type and its CommonModule type come from the same assembly and are chosen by the
    ''' program name.
    ''' </summary>
    Private ReadOnly vFormType As Type
    Private ReadOnly vModule As Type

    Public Sub New(ByVal aName As String)
        ' Any name other than UpdaterFX4 selects UpdaterFX.
        If aName = "UpdaterFX4" Then
            vFormType = GetType(UpdaterFX4.frmMain)
            ' UpdaterFX4 keeps its files under v2System, while its banner path spells the folder
            ' in lower case; NewContents creates both spellings.
            HistoryDir = "v2System/History" : GameDir = "v2System/exe" : ADBase = "v2system\exe\media\tcv2ad"
        Else
            vFormType = GetType(UpdaterFX.frmMain)
            HistoryDir = "History" : GameDir = "exe" : ADBase = "exe\media\tc3ad"
        End If
        ' The module type name is the program name plus .CommonModule, looked up in the form's
        ' assembly.
        vModule = vFormType.Assembly.GetType(aName & ".CommonModule")
    End Sub

    Public Function GetInfo(ByVal aInfo As String, ByVal aField As String) As Object
        Dim vInfo As FieldInfo = vModule.GetField(aInfo)
        ' Reads one field of a structure held in a shared field of CommonModule; Nothing is the
        ' target because module fields are shared.
        Return vInfo.FieldType.GetField(aField).GetValue(vInfo.GetValue(Nothing))
    End Function

    Public Sub SetInfo(ByVal aInfo As String, ByVal aField As String, ByVal aValue As Object)
        Dim vInfo As FieldInfo = vModule.GetField(aInfo)
        ' The structure is boxed once, changed inside the box and written back; setting the field
        ' on an unboxed copy would leave the module's value unchanged.
        Dim vBox As ValueType = CType(vInfo.GetValue(Nothing), ValueType)
        vInfo.FieldType.GetField(aField).SetValue(vBox, aValue)
        vInfo.SetValue(Nothing, vBox)
    End Sub

    'frmMain_Load と同じく CommonInfo を設定し、フォームを作る(UI スレッドで呼ぶ)
    Public Function Start(ByVal aDatURL As String, ByVal aContents As String) As Form
        Dim vForm As Form = CType(Activator.CreateInstance(vFormType), Form)
        ' Reading Handle creates the window now, on the UI thread, so calls marshalled to the form
        ' have a handle to target.
        Dim vHandle As IntPtr = vForm.Handle   'SynchronizingObject 用
        AddForm(vForm)
        SetInfo("CommonInfo", "DatURL", aDatURL)
        SetInfo("CommonInfo", "ContentsFolder", aContents)
        ' game.exe matches the file that NewContents copies into each game folder.
        SetInfo("CommonInfo", "LinkExeFile", "game.exe")
        vModule.GetMethod("InitCommonInfo").Invoke(Nothing, Nothing)
        vModule.GetMethod("InitUpInfo").Invoke(Nothing, Nothing)
        Return vForm
    End Function

    'cab の履歴ログを置き、適用済みにする
    Public Sub WriteHistoryLog(ByVal aContents As String, ByVal aCab As String)
        ' The history folder is created first because File.WriteAllText does not create missing
        ' folders.
        Directory.CreateDirectory(Path.Combine(aContents, HistoryDir))
        File.WriteAllText(Path.Combine(aContents, HistoryDir, LocalServer.LogName(aCab)), "")
    End Sub

    'フォームの Private メソッド(ボタンのハンドラ等)を呼ぶ
    Public Shared Function Invoke(ByVal aForm As Form, ByVal aName As String, ParamArray aArgs() As Object) As Object
        ' Only non-public instance methods are found; exceptions thrown by the called method
        ' arrive wrapped in TargetInvocationException.
        Return aForm.GetType().GetMethod(aName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(aForm, aArgs)
    End Function

    Public Shared Sub Click(ByVal aForm As Form, ByVal aButton As String)
        ' Handlers are found by the name plus _Click and called with Nothing as sender and
        ' EventArgs.Empty.
        Invoke(aForm, aButton & "_Click", Nothing, EventArgs.Empty)
    End Sub

    'フォームのコントロール(破棄後も読める)
    Public Shared Function Ctl(ByVal aForm As Form, ByVal aName As String) As Control
        ' The name must match the control's non-public instance property exactly.
        Return CType(aForm.GetType().GetProperty(aName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(aForm), Control)
    End Function

    'リポジトリのフォルダ(stubs と tests/data)
    Public Shared Function RepoPath(ByVal aRelative As String) As String
        Dim vDir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Each pass moves up one folder until one containing stubs is found; trimming / keeps a
        ' trailing separator from making GetDirectoryName return the same folder.
        Do Until Directory.Exists(Path.Combine(vDir, "stubs"))
            vDir = Path.GetDirectoryName(vDir.TrimEnd("/"c))
        Loop
        Return Path.Combine(vDir, aRelative)
    End Function

    '新しい Contents フォルダ: ゲームの代役と、(指定時) exe\media\extrac32.exe の代役
    Public Shared Function NewContents(Optional ByVal aExtrac32 As Boolean = True) As String
        ' The GUID in N format gives a unique folder name of 32 hex digits.
        Dim vDir As String = Path.Combine(Path.GetTempPath(), "upd_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(vDir, "exe/media"))
        Directory.CreateDirectory(Path.Combine(vDir, "v2System/exe"))
        ' Both capitalisations of v2System are created because UpdaterFX4's GameDir and ADBase
        ' spell it differently, which matters on case-sensitive file systems.
        Directory.CreateDirectory(Path.Combine(vDir, "v2system/exe/media"))
        ' Leaving this copy out lets RuleTests check the case where Extrac32.exe cannot be found.
        If aExtrac32 Then File.Copy(RepoPath("stubs/extrac32.exe"), Path.Combine(vDir, "exe/media/extrac32.exe"))
        File.Copy(RepoPath("stubs/game.exe"), Path.Combine(vDir, "exe/game.exe"))
        ' game.exe goes into both game folders, so either program finds it.
        File.Copy(RepoPath("stubs/game.exe"), Path.Combine(vDir, "v2System/exe/game.exe"))
        Return vDir
    End Function

End Class

'Update 情報と cab を 127.0.0.1 で返す HTTP サーバー("slow" で始まる名前はゆっくり返す)
Public Class LocalServer
    Implements IDisposable

    ''' <summary>
    ''' Each server serves files from its own new temp folder.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "srv_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly URL As String
    Public ReadOnly Requests As New ConcurrentQueue(Of String)
    Private ReadOnly vListener As New HttpListener()

    Public Sub New()
        Directory.CreateDirectory(Root)
        ' Binding to port 0 lets the system pick a free port, which is read and then released for
        ' HttpListener to take.
        Dim vPort As New Sockets.TcpListener(IPAddress.Loopback, 0)
        vPort.Start()
        URL = "http://127.0.0.1:" & CType(vPort.LocalEndpoint, IPEndPoint).Port & "/"
        vPort.Stop()
        vListener.Prefixes.Add(URL)
        vListener.Start()
        ' The accept loop runs on a background thread, so it does not keep the process alive.
        Dim vThread As New Thread(AddressOf utServe) With {.IsBackground = True}
        vThread.Start()
    End Sub

    Private Sub utServe()
        ' Once Dispose closes the listener, GetContext throws and the empty Catch ends the loop.
        Try
            Do
                Dim vContext As HttpListenerContext = vListener.GetContext()
                ' Each request is answered on the thread pool, so a slow reply does not hold up
                ' other requests.
                ThreadPool.QueueUserWorkItem(Sub() utAnswer(vContext))
            Loop
        Catch
        End Try
    End Sub

    Private Sub utAnswer(ByVal aContext As HttpListenerContext)
        Try
            ' The name is the URL path without its leading slash, and that is the form recorded in
            ' Requests.
            Dim vName As String = aContext.Request.Url.AbsolutePath.TrimStart("/"c)
            Requests.Enqueue(vName)
            Dim vFile As String = Path.Combine(Root, vName)
            If vName.StartsWith("slow") Then
                ' The declared length is 1 MiB, sent as 1024 blocks of 1024 zero bytes with a 50
                ' ms pause after each, so a full reply takes about 51 seconds.
                aContext.Response.ContentLength64 = 1024 * 1024
                For i As Integer = 1 To 1024
                    aContext.Response.OutputStream.Write(New Byte(1023) {}, 0, 1024)
                    Thread.Sleep(50)
                Next
            ElseIf File.Exists(vFile) Then
                Dim vBytes() As Byte = File.ReadAllBytes(vFile)
                aContext.Response.ContentLength64 = vBytes.Length
                aContext.Response.OutputStream.Write(vBytes, 0, vBytes.Length)
            Else
                aContext.Response.StatusCode = 404
            End If
            ' Closing ends the response; an exception from a client that has already gone away is
            ' ignored by the empty Catch.
            aContext.Response.Close()
        Catch
        End Try
    End Sub

    'Update 情報(Shift-JIS)を置き、その URL を返す
    Public Function PutList(ByVal aName As String, ParamArray aLines() As String) As String
        ' The lines are joined with CRLF and one more is added, so every line, the last included,
        ' ends in CRLF.
        File.WriteAllText(Path.Combine(Root, aName), String.Join(vbCrLf, aLines) & vbCrLf, Text.Encoding.GetEncoding("Shift-JIS"))
        Return URL & aName
    End Function

    'tests/data の cab を置き、Update 情報の一行を返す
    Public Function CabLine(ByVal aCab As String, ByVal aDestination As String) As String
        ' The cab is copied only when tests/data has it, so a name such as slow.cab gives a line
        ' with no file behind it; an existing copy is overwritten.
        If File.Exists(Prog.RepoPath("tests/data/" & aCab)) Then File.Copy(Prog.RepoPath("tests/data/" & aCab), Path.Combine(Root, aCab), True)
        ' Five comma-separated fields: the cab URL, pkg, 1.0, a fixed number and the destination,
        ' which may be empty.
        Return URL & aCab & ",pkg,1.0,20261214," & aDestination
    End Function

    Public Shared Function LogName(ByVal aCab As String) As String
        ' Joins the cab name with the same fixed fields CabLine writes, separated by underscores,
        ' and adds .log.
        Return aCab & "_pkg_1.0_20261214.log"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener also ends the accept loop in utServe.
        vListener.Close()
    End Sub

End Class
