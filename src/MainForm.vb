''' <summary>
''' Keeps an external program running: its file name is read from ApplicationChecker.ini beside this
''' executable, each running process with that name gets an Exited handler, and every exit starts a
''' fresh copy hooked the same way. If no copy is running at load, one starts at once. The INI must
''' be read first, since AppName and AppExtension stay empty until then.
''' </summary>
Public Class MainForm

    Private Const WS_EX_TOOLWINDOW As Integer = 128
    Dim PsChk As Boolean


    Dim AppName As String


    Dim AppExtension As String
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' The tool-window extended style keeps this form off the taskbar and the Alt+Tab list.
            cp.ExStyle = cp.ExStyle Or WS_EX_TOOLWINDOW
            Return cp
        End Get
    End Property
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    On Error Resume Next
        Dim proc As System.Diagnostics.Process
        '対象のプロセス名を入れる
        GetIniFile()
        PsChk = False
        ''指定された名前と一致するプロセスを取得する
        For Each proc In System.Diagnostics.Process.GetProcessesByName(AppName)
            PsChk = True
            AddHandler proc.Exited, AddressOf ReOpen  'Exitedイベントの追加
            proc.EnableRaisingEvents = True                'Exitedイベントを使えるようにする
        Next
        If PsChk = False Then
            ReOpen()
        End If
    End Sub
    ''' <summary>
    ''' Optional parameters let this run both as a direct call and as the Exited event handler.
    ''' </summary>
    Public Sub ReOpen(Optional ByVal sender As Object = Nothing, Optional ByVal e As EventArgs = Nothing)
        Dim proc As System.Diagnostics.Process
        Try
            '対象のプロセスを起動する
            proc = Process.Start(AppName & "." & AppExtension)
        Catch ex As Exception
            MsgBox(AppName & "が見つかりませんでした。" & vbCrLf & "ソフトを終了します。")
            End
        End Try
        ' Hook the newly started process alone so its exit triggers another restart;
        ' copies that are already running keep the one handler they have.
        AddHandler proc.Exited, AddressOf ReOpen  'Exitedイベントの追加
        proc.EnableRaisingEvents = True                'Exitedイベントを使えるようにする
    End Sub
    Public Sub GetIniFile()
        On Error Resume Next
        '対象のプロセス名を入れる
        Dim filename As String = My.Application.Info.DirectoryPath & "\" & "App.INI"
        Dim firstField As String = ""
        FileOpen(1, My.Application.Info.DirectoryPath & "\" & "ApplicationChecker.ini", OpenMode.Input)
        Input(1, firstField)
        FileClose(1)
        ' For "notepad.exe" the dot is at 8, so AppName is "notepad" and AppExtension takes the
        ' next three characters, "exe".
        AppName = Mid(firstField, 1, InStr(firstField, ".") - 1)
        AppExtension = Mid(firstField, InStr(firstField, ".") + 1, 3)
    End Sub

 
End Class
