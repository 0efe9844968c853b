' Loads the installer's settings from a server XML file on a background thread, finds the game
' folder on disk, and reads which localization versions are already installed there. AnalizeConfig
' starts the worker. Analize fills the private fields that the read-only properties expose, then
' reports through ConfigLoadComplite or ConfigLoadError, both posted to the synchronization
' context captured when the object was created. GameSearch is shared by the worker and the
' GamePath getter, so every read of GamePath rescans the candidate folders. SaveConfig writes the
' two installed version strings back to the marker file that Analize reads.
Imports System.Threading
Imports System.Xml.Linq
Imports System.Windows.Forms
Imports System.IO
Imports System.Text

''' <summary>Класс настроек</summary>
Public Class Config
    'Event
    ''' <summary>Обработчик события когда конфиг загружен с сервера и проанализирован</summary>
    Public Event ConfigLoadComplite()
    ''' <summary>Обработчик события ошибки при получении конфига с сервера</summary>
    Public Event ConfigLoadError(ByVal Message As String)


    ''' <summary>
    ''' Captured at construction, so the object must be created on the thread that should receive
    ''' the events, typically the UI thread; Analize runs on a worker thread and reaches handlers
    ''' only through this context.
    ''' </summary>
    Private Current As SynchronizationContext = SynchronizationContext.Current

    'Переменные
    Private _GamePath As String
    Private _GameVersion As String = String.Empty
    Private _GameVersionInstall As String = String.Empty
    Private _AppVersion As String = String.Empty
    Private _AppVersionProcess As String = String.Empty
    Private _AppURL As String = String.Empty
    Private _TextRUSVersion As String = String.Empty
    Private _TextRUSEnable As Boolean
    ''' <summary>
    ''' Set from the first line of the marker file in the game folder, or by callers before
    ''' SaveConfig; unlike the server fields it starts as Nothing.
    ''' </summary>
    Private _TextRUSVersionInstall As String
    Private _TextENGURL As String = String.Empty
    Private _TextENGEnable As Boolean
    Private _TextureRUSVersion As String = String.Empty
    Private _TextureRUSEnable As Boolean
    Private _TextureRUSVersionInstall As String
    Private _TextRUSURL As String = String.Empty
    Private _TextureRUSURL As String = String.Empty
    Private _TextureENGURL As String = String.Empty
    Private _TextureENGEnable As Boolean
    Private _FullRUSURL As String = String.Empty
    Private _Message As String = String.Empty

    Public Property GamePath As String
        Get
            ' Every read repeats the full disk and registry scan, so the value follows the current
            ' folder state at the cost of file-system calls each time.
            GameSearch()
            Return _GamePath
        End Get
        Set(ByVal value As String)
            ' Leaves _GamePath untouched and overwrites directory.txt beside the program instead;
            ' GameSearch treats its lines as candidates on the next scan. Blank input is ignored,
            ' and a saved folder only wins if the program's own folder is not a valid game folder,
            ' because that is checked first.
            If Not String.IsNullOrWhiteSpace(value) Then IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\directory.txt", value)
        End Set
    End Property
    ''' <summary>Версия игры, из конфига</summary>
    Public ReadOnly Property GameVersion As String
        Get
            Return _GameVersion
        End Get
    End Property
    ''' <summary>Версия оригинальной установленной игры</summary>
    Public ReadOnly Property GameVersionInstall As String
        Get
            Return _GameVersionInstall
        End Get
    End Property

    ''' <summary>Версия программы, из конфига</summary>
    Public ReadOnly Property AppVersion As String
        Get
            Return _AppVersion
        End Get
    End Property

    ''' <summary>Версия программы, из программы</summary>
    Public ReadOnly Property AppVersionProcess As String
        Get
            Return _AppVersionProcess
        End Get
    End Property

    Public ReadOnly Property AppURL As String
        Get
            Return _AppURL
        End Get
    End Property

    ''' <summary>Версия локализации текста</summary>
    Public ReadOnly Property TextRUSVersion As String
        Get
            Return _TextRUSVersion
        End Get
    End Property
    ''' <summary>Доступен ли патч для обновления локализации текста</summary>
    Public ReadOnly Property TextRUSEnable As Boolean
        Get
            Return _TextRUSEnable
        End Get
    End Property

    ''' <summary>Установленная версия локализации текста</summary>
    Public Property TextRUSVersionInstall As String
        Get
            Return _TextRUSVersionInstall
        End Get
        Set(ByVal value As String)
            _TextRUSVersionInstall = value
        End Set
    End Property

    ''' <summary>Ссылка на оригинальный текст</summary>
    Public ReadOnly Property TextENGURL As String
        Get
            Return _TextENGURL
        End Get
    End Property

    ''' <summary>Доступен ли патч для обновления текста на оригинальный</summary>
    Public ReadOnly Property TextENGEnable As Boolean
        Get
            Return _TextENGEnable
        End Get
    End Property

    ''' <summary>Версия локализации текстур</summary>
    Public ReadOnly Property TextureRUSVersion As String
        Get
            Return _TextureRUSVersion
        End Get
    End Property

    ''' <summary>Доступна ли установка локализации текстур</summary>
    Public ReadOnly Property TextureRUSEnable As Boolean
        Get
            Return _TextureRUSEnable
        End Get
    End Property

    ''' <summary>Установленная версия локализации текстур</summary>
    Public Property TextureRUSVersionInstall As String
        Get
            Return _TextureRUSVersionInstall
        End Get
        Set(ByVal value As String)
            _TextureRUSVersionInstall = value
        End Set
    End Property

    ''' <summary>Ссылка на локализацию текста</summary>
    Public ReadOnly Property TextRUSURL As String
        Get
            Return _TextRUSURL
        End Get
    End Property

    ''' <summary>Ссылка на локализацию текстур</summary>
    Public ReadOnly Property TextureRUSURL As String
        Get
            Return _TextureRUSURL
        End Get
    End Property

    ''' <summary>Ссылка на установку оригинальных текстур</summary>
    Public ReadOnly Property TextureENGURL As String
        Get
            Return _TextureENGURL
        End Get
    End Property

    ''' <summary>Доступны ли оригинальные тексутры</summary>
    Public ReadOnly Property TextureENGEnable As Boolean
        Get
            Return _TextureENGEnable
        End Get
    End Property

    ''' <summary>Ссылка на полный пакет локализации</summary>
    Public ReadOnly Property FullRUSURL As String
        Get
            Return _FullRUSURL
        End Get
    End Property

    Public ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property

    'Functions - Public
    Public Sub AnalizeConfig()
        ' Returns at once; the background flag lets the process exit even while the download is
        ' still running, and the result arrives only through the events.
        Dim t As New Thread(AddressOf Analize)
        t.IsBackground = True
        t.Start()
    End Sub

    'Functions - Private
    Private Sub Analize()
        Try
            'Отправляем запрос
            Dim Config As XDocument = Network.GetServerFileConfig(If(Environment.GetEnvironmentVariable("WUPPORUS_CONFIG_URL"), "https://files.example/config.xml"))
            If IsNothing(Config) Then
                ' Without a document the program cannot continue: the message box is shown from
                ' the worker thread and End terminates the whole application, so neither event is
                ' raised.
                MsgBox("Ошибка получения данных!", MsgBoxStyle.Critical, "Ошибка")
                End
            Else
                Dim root As XElement = Config.Root
                ' Axis attribute access yields Nothing for an absent attribute, but a missing
                ' child element makes Element return Nothing and the access throws, landing in the
                ' Catch and raising ConfigLoadError.
                _GameVersion = root.@game_version
                _AppVersion = root.Element("app").@version
                _AppURL = root.Element("app").@url

                _TextRUSVersion = root.Element("text_rus").@version
                _TextRUSURL = root.Element("text_rus").@url
                ' Text that CBool cannot convert throws and is reported as a load error.
                _TextRUSEnable = CBool(root.Element("text_rus").@enable)
                _TextENGURL = root.Element("text_eng").@url
                _TextENGEnable = CBool(root.Element("text_eng").@enable)

                _TextureRUSVersion = root.Element("texture_rus").@version
                _TextureRUSURL = root.Element("texture_rus").@url
                _TextureRUSEnable = CBool(root.Element("texture_rus").@enable)
                _TextureENGURL = root.Element("texture_eng").@url
                _TextureENGEnable = CBool(root.Element("texture_eng").@enable)

                _FullRUSURL = root.Element("full_rus").@url

                ' The message element must exist, or the load fails after the earlier fields have
                ' already been overwritten.
                _Message = root.Element("message").Value
            End If

            ' Must run before the two file checks below, since both paths are built from
            ' _GamePath.
            GameSearch()

            _AppVersionProcess = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build

            If File.Exists(_GamePath & "\Wuppo.exe") Then
                ' Taken from the executable's version resource and trimmed; stays empty when no
                ' game folder was found.
                _GameVersionInstall = FileVersionInfo.GetVersionInfo(_GamePath & "\Wuppo.exe").FileVersion.Trim()
            End If

            If File.Exists(_GamePath & "\install_rus.ant") Then
                Dim lines As String()
                lines = File.ReadAllLines(_GamePath & "\install_rus.ant", Encoding.ASCII)
                If lines.Count = 1 Then
                    _TextRUSVersionInstall = lines(0)
                    _TextureRUSVersionInstall = ""
                ElseIf lines.Count < 2 Then

                Else
                    _TextRUSVersionInstall = lines(0)
                    _TextureRUSVersionInstall = lines(1)
                End If
            End If

            ' Reached only when every step succeeded; any exception above skips it and posts the
            ' error message instead.
            AnalizeComplitePost()
        Catch ex As Exception
            ConfigLoadErrorPost(ex.Message)
        End Try
    End Sub

    Private Sub AnalizeComplitePost()
        ' Post queues the call asynchronously on the captured context, so the worker does not wait
        ' for handlers.
        Current.Post(AddressOf AnalizeComplite, Nothing)
    End Sub
    Private Sub AnalizeComplite()
        RaiseEvent ConfigLoadComplite()
    End Sub

    Private Sub GameSearch()
        Try
            ' Reset first so a fruitless search, or one ended by a swallowed exception before a
            ' match, leaves an empty path rather than a stale one.
            _GamePath = ""
            Dim GamePathlist As New List(Of String)
            ' Candidate order decides the winner: program folder, then each existing folder listed
            ' in directory.txt, then the default Steam library, then extra libraries from Steam's
            ' config.
            GamePathlist.Add(My.Application.Info.DirectoryPath)

            Dim dirFile As String = My.Application.Info.DirectoryPath & "\directory.txt"
            If File.Exists(dirFile) Then
                For Each item As String In File.ReadAllLines(dirFile, Encoding.UTF8)
                    If Directory.Exists(item) Then GamePathlist.Add(item)
                Next
            End If

            ' GetValue gives Nothing when the key is absent and the "" default when only the value
            ' is missing; both end as an empty string that Directory.Exists rejects.
            Dim steamRoot As String = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Valve\Steam", "InstallPath", ""))
            If Directory.Exists(steamRoot) Then
                GamePathlist.Add(steamRoot & "\steamapps\common\Wuppo\")
                GamePathlist.Add(steamRoot & "\steamapps\common\Wuppo Demo\")
                '----------------------
                Dim config As String = steamRoot & "\config\config.vdf"
                If File.Exists(config) Then
                    '----------------------
                    Dim text As String = File.ReadAllText(config, Encoding.UTF8)
                    '----------------------
                    Do
                        ' Walks every BaseInstallFolder_N entry. For "BaseInstallFolder_1"
                        ' "D:\\Games", cutting past the match, the key's closing quote and the
                        ' value's opening quote leaves D:\\Games" and the next quote ends the
                        ' value. Any missing quote stops the walk.
                        Dim firstpos As Integer = InStr(text, "BaseInstallFolder_")
                        If firstpos <= 0 Then Exit Do
                        ' InStr and Mid are 1-based; keeping text from firstpos+1 drops the
                        ' match's first character, so the same entry is not found again.
                        text = Mid(text, firstpos + 1)
                        '----------------------
                        firstpos = InStr(text, """")
                        If firstpos <= 0 Then Exit Do
                        text = Mid(text, firstpos + 1)
                        '----------------------
                        firstpos = InStr(text, """")
                        If firstpos <= 0 Then Exit Do
                        text = Mid(text, firstpos + 1)
                        '----------------------
                        firstpos = InStr(text, """")
                        If firstpos <= 0 Then Exit Do
                        ' The value keeps the doubled backslashes escaped in the file; they are
                        ' collapsed only when a folder is accepted.
                        Dim library As String = Mid(text, 1, firstpos - 1)
                        text = Mid(text, firstpos + 1)
                        '----------------------
                        GamePathlist.Add(library & "\steamapps\common\Wuppo\")
                        GamePathlist.Add(library & "\steamapps\common\Wuppo Demo\")
                    Loop
                End If
            End If
            '----------------------

            For Each itm As String In GamePathlist
                Dim Game_Wuppo_exe As String = itm & "\Wuppo.exe"
                Dim Game_dialogue_folder As String = itm & "\dialogue"

                ' A folder counts as the game only if it holds both the executable and the
                ' dialogue subfolder; the first match in list order is taken and the search stops.
                If File.Exists(Game_Wuppo_exe) And Directory.Exists(Game_dialogue_folder) Then
                    ' Collapses doubled separators from the escaped config text, e.g.
                    ' D:\\Games\steamapps\common\... becomes D:\Games\steamapps\common\....
                    _GamePath = itm.Replace("\\", "\")
                    Exit Sub
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SaveConfig()
        ' Uses the path from the most recent search without rescanning; with no game folder
        ' nothing is written.
        If String.IsNullOrWhiteSpace(_GamePath) Then Exit Sub
        ' Overwrites the marker in the layout Analize parses. An empty texture version writes the
        ' text version plus a line break, which reads back as one line and so restores an empty
        ' texture version.
        My.Computer.FileSystem.WriteAllText(_GamePath & "\install_rus.ant", _TextRUSVersionInstall & vbNewLine & _TextureRUSVersionInstall, False)
    End Sub

    Private Sub ConfigLoadErrorPost(Message As String)
        ' Same posting as for completion, carrying the exception message as the state argument.
        Current.Post(AddressOf ConfigLoadErrorComplite, Message)
    End Sub
    Private Sub ConfigLoadErrorComplite(Message As String)
        RaiseEvent ConfigLoadError(Message)
    End Sub
End Class
