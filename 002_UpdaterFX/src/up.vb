Module CommonModule

' ------------------------- CONSTANTS -------------------------
Public Const MAXUPDATEINFOLINE As Integer = 1000
Public Const MAXCABFILES As Integer = 1000
' -------------------------- STRUCTS --------------------------
Public Structure tCommonInfo
    Public DatURL As String             ' Url of contents.dat file
    Public ContentsFolder As String     ' A location of all contents
    Public LinkExeFile As String        ' Relative path of execute link
    Public TempFolder As String
    Public Extrac32Path As String
End Structure
Public Structure tADInfo
    Public PicturePath As String
    Public URLTextPath As String
    Public LinkURL As String
End Structure
Public Structure tUpdaterInfo
    Public FlagCompleted As Boolean
    Public DatSavePath As String
    Public LineValue() As String
    Public LineLast As Integer
    Public CabParam(,) As String
    Public CabCount As Integer
    Public StatusCanStart As Boolean
    Public DownloadingFile As String
    Public DownloadingNumber As Integer
    Public UnpackingCab As String

    Public Sub InitLineValue()
        ' Resizes the module field UpInfo rather than this instance, so call this only on UpInfo
        ' itself; LineValue below then refers to the same array.
        ReDim UpInfo.LineValue(MAXUPDATEINFOLINE)
        Dim i As Integer
        ' The array holds MAXUPDATEINFOLINE + 1 slots, indexes 0 to 1000.
        For i = 0 To MAXUPDATEINFOLINE
            LineValue(i) = ""
        Next
        LineLast = 0
    End Sub
    Public Sub InitCabParam()
        ReDim UpInfo.CabParam(MAXCABFILES, 2)
        Dim i As Integer
        Dim j As Integer
        For i = 0 To MAXCABFILES - 1
            For j = 0 To 2
                CabParam(i, j) = ""
            Next
        Next
        CabCount = 0
    End Sub
End Structure
' -------------------------- FIELDS --------------------------
Public CommonInfo As tCommonInfo
Public ADInfo As tADInfo
Public UpInfo As tUpdaterInfo
Public RegKey As Microsoft.Win32.RegistryKey

' ---------------------- FUNCTION / SUB ----------------------
Public Sub InitCommonInfo()
    ' DatURL must be set first; for "contents.dat" the folder becomes "_contents" under the user
    ' temp path.
    CommonInfo.TempFolder = System.IO.Path.Combine( _
         System.IO.Path.GetTempPath, _
           "_" & System.IO.Path.GetFileNameWithoutExtension(CommonInfo.DatURL))
    ' The system folder copy is tried first, then the Windows folder.
    Dim Extrac32Exe As String = System.IO.Path.Combine(GetSystemFolder, "extrac32.exe")
    If System.IO.File.Exists(Extrac32Exe) Then
        CommonInfo.Extrac32Path = Extrac32Exe
    Else
        Extrac32Exe = System.IO.Path.Combine(GetWindowsFolder, "extrac32.exe")
        If System.IO.File.Exists(Extrac32Exe) Then
            CommonInfo.Extrac32Path = Extrac32Exe
        Else
            ' The bundled copy needs ContentsFolder set and is taken only when it exists;
            ' otherwise Extrac32Path stays "" and the caller starts the recovery.
            Extrac32Exe = System.IO.Path.Combine( _
               CommonInfo.ContentsFolder, "exe\media\extrac32.exe")
            If Not System.IO.File.Exists(Extrac32Exe) Then Extrac32Exe = ""
            CommonInfo.Extrac32Path = Extrac32Exe
        End If
    End If
End Sub

Public Sub InitUpInfo()
    UpInfo.InitLineValue()
    UpInfo.InitCabParam()
    UpInfo.DatSavePath = System.IO.Path.Combine(CommonInfo.ContentsFolder, "History\up.txt")
    ' InitCommonInfo must run first so TempFolder is set; the recursive delete removes everything
    ' left from earlier runs.
    If System.IO.Directory.Exists(CommonInfo.TempFolder) Then
        System.IO.Directory.Delete(CommonInfo.TempFolder, True)
    End If
    System.IO.Directory.CreateDirectory(CommonInfo.TempFolder)
    UpInfo.FlagCompleted = False
    UpInfo.StatusCanStart = False
    UpInfo.DownloadingFile = ""
    UpInfo.DownloadingNumber = 0
    UpInfo.UnpackingCab = ""
End Sub

Public Sub GetDownload(ByVal aURL As String, ByVal aSavePath As String)
    ' Synchronous download; the save folder is created when missing. A failed download leaves
    ' no file and throws nothing, so the caller only checks whether the file exists.
    Try
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(aSavePath))
        Using Client As New System.Net.WebClient()
            Client.DownloadFile(aURL, aSavePath)
        End Using
    Catch
        If System.IO.File.Exists(aSavePath) Then System.IO.File.Delete(aSavePath)
    End Try
End Sub

Public Function GetSystemFolder() As String
    Return Environment.SystemDirectory
End Function

Public Function GetWindowsFolder() As String
    Return Environment.GetFolderPath(Environment.SpecialFolder.Windows)
End Function

Public Function GetSystemDrive() As String
    ' The root of the system folder's drive, e.g. "C:\"; empty where there is no system folder.
    Return Left(GetSystemFolder, 3)
End Function

End Module
