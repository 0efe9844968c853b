' Runs a three-stage install pipeline: it downloads the chosen packages into a temp folder,
' unpacks every zip there, then hands the unpacked folder to Setup for copying into the game
' directory. Each stage advances through events: a start method begins one item, and the
' completion handler for Network, Archive or Setup moves an index on to the next item or the next
' stage. Callers follow the work through the Setup* events, where step 1 is downloading, 2 is
' unpacking, 3 is installing and 0 is idle. Config supplies the URLs and the game path, and it
' receives the installed version strings.
Imports System.IO

Public Class Engine
    Public Event SetupInfo(ByVal Name As String, ByVal File As String, ByVal Math As String)
    Public Event SetupStart()
    Public Event SetupStep(ByVal Value As Integer)
    Public Event SetupProgress(ByVal ValueProcent As Integer)
    Public Event SetupComplite()
    Public Event SetupError(ByVal Info As String, ByVal Message As String)

    Dim WithEvents N As New Network
    Dim WithEvents A As New Archive
    Dim WithEvents S As New Setup
    Dim C As Config

    ''' <summary>
    ''' The Russian choices are kept for SaveConfig, which runs long after Download returns.
    ''' </summary>
    Private FlagTextRUS, FlagTextureRUS As Boolean
    ''' <summary>
    ''' These are set when neither variant of a kind was chosen, so SaveConfig keeps the stored
    ''' version for that kind instead of clearing it.
    ''' </summary>
    Private FlagTextRUSNotInstall, FlagTextureRUSNotInstall As Boolean

    Private ListDownload As New List(Of Install)
    ''' <summary>
    ''' Counts the items started so far, so the current item is ListDownload(DownloadIndex - 1), and
    ''' a value above Count means the stage is finished.
    ''' </summary>
    Private DownloadIndex As Integer
    Private ListArchives As New List(Of Install)
    Private ExtractIndex As Integer

    ''' <summary>
    ''' The whole tree is deleted and recreated on each run, so nothing stays in it between
    ''' installs.
    ''' </summary>
    Private PathDirTemp As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\WuppoTemp"
    Private PathDirTempDownloads As String = PathDirTemp & "\ad\"
    Private PathDirTempUnpack As String = PathDirTemp & "\au\"

    ''' <summary>
    ''' For downloads, URL is a web address; for archives, URL holds the local zip path and Name
    ''' holds the file name.
    ''' </summary>
    Private Structure Install
        Dim Name As String
        Dim URL As String
    End Structure

    Public Sub New(ByRef Config As Config)
        C = Config
    End Sub

    'Загрузка
    Public Sub Download(ByVal FlagTextENG As Boolean, ByVal FlagTextRUS As Boolean, ByVal FlagTextureENG As Boolean, ByVal FlagTextureRUS As Boolean)
        Me.FlagTextRUS = FlagTextRUS
        Me.FlagTextureRUS = FlagTextureRUS
        FlagTextRUSNotInstall = False
        FlagTextureRUSNotInstall = False
        ListDownload.Clear()
        DownloadIndex = 0

        'Инициализация переменных
        If FlagTextENG Then
            ListDownload.Add(New Install With {
                             .Name = "Оригинальный язык",
                             .URL = C.TextENGURL
            })
        ElseIf FlagTextRUS Then
            ListDownload.Add(New Install With {
                             .Name = "Русский язык",
                             .URL = C.TextRUSURL
            })
        Else
            FlagTextRUSNotInstall = True
        End If

        If FlagTextureENG Then
            ListDownload.Add(New Install With {
                             .Name = "Оригинальные текстуры",
                             .URL = C.TextureENGURL
            })
        ElseIf FlagTextureRUS Then
            ListDownload.Add(New Install With {
                             .Name = "Русифицированные текстуры",
                             .URL = C.TextureRUSURL
            })
        Else
            FlagTextureRUSNotInstall = True
        End If

        ' With an empty list, the user gets a message box and no stage starts.
        If ListDownload.Count > 0 Then
            'Создание временной папки
            If TempDirectory(False) And TempDirectory() Then
                DownloadStart()
                RaiseEvent SetupStart()
                RaiseEvent SetupStep(1)
            End If
        Else
            MsgBox("Для установки ничего не выбрано!", MsgBoxStyle.Exclamation, "Внимание!")
        End If
    End Sub

    Private Sub DownloadStart()
        ' The first call downloads item 0 to ar_1.zip; the call after the last item goes on to
        ' Extract.
        DownloadIndex += 1
        If DownloadIndex <= ListDownload.Count Then
            N.Download(New Network.FileInfo With {
                       .URL = ListDownload(DownloadIndex - 1).URL,
                       .InNameFile = PathDirTempDownloads & "ar_" & DownloadIndex & ".zip"
            })
        Else
            Extract()
        End If
    End Sub
    Private Sub DownloadProgress(ByVal ValueSize As String, ByVal ValueProcent As Integer) Handles N.DownloadProgress
        ' WebClient posts progress and completion through the thread pool, so a late progress
        ' can arrive after the last download has completed; it is dropped.
        If DownloadIndex > ListDownload.Count Then Exit Sub
        RaiseEvent SetupInfo("Скачивание:", "(" & DownloadIndex & " / " & ListDownload.Count & ") " & ListDownload(DownloadIndex - 1).Name, ValueProcent & " % (" & ValueSize & ")")

        ' Scales progress to the whole stage: with 2 items and the second at 50 %, (100 * 1 + 50)
        ' / 2 = 75.
        RaiseEvent SetupProgress(CInt((100 * (DownloadIndex - 1) + ValueProcent) / ListDownload.Count))
    End Sub
    Private Sub DownloadComplite() Handles N.DownloadComplite
        DownloadStart()
    End Sub
    Private Sub DownloadError(ByVal Message As String) Handles N.DownloadError
        ' The cancel path deletes the temp folder and raises SetupComplite and a cancellation
        ' SetupError, so listeners see those before this handler's reset and download error.
        DownloadCancel()
        RaiseEvent SetupStep(0)
        RaiseEvent SetupInfo("", "", "")
        RaiseEvent SetupProgress(0)
        RaiseEvent SetupError("Произошла ошибка при скачивании!", Message)
    End Sub

    'Распаковка
    Private Sub Extract()
        RaiseEvent SetupStep(2)
        ListArchives.Clear()
        ExtractIndex = 0

        ' The archives are queued in the order Directory.GetFiles returns them.
        For Each s As String In Directory.GetFiles(PathDirTempDownloads, "*.zip", SearchOption.TopDirectoryOnly)
            Dim FILE As New FileInfo(s)
            ListArchives.Add(New Install With {
                             .Name = FILE.Name,
                             .URL = s})
        Next

        ExtractStart()
    End Sub

    Private Sub ExtractStart()
        ExtractIndex += 1
        If ExtractIndex <= ListArchives.Count Then
            A.Extract(New Archive.ZipInfo With {
                      .NameZipFile = ListArchives(ExtractIndex - 1).URL,
                      .InPathDirectory = PathDirTempUnpack
            })
        Else
            Installer()
        End If
    End Sub
    Private Sub ExtractComplite() Handles A.ExtractComplite
        RaiseEvent SetupInfo("Распаковка:", "(" & ExtractIndex & " / " & ListArchives.Count & ") " & ListArchives(ExtractIndex - 1).Name, "100 %")
        ' Uses the download count as the divisor; with 2 archives, finishing the first gives (0 +
        ' 100) / 2 = 50.
        RaiseEvent SetupProgress(CInt((100 * (ExtractIndex - 1) + 100) / ListDownload.Count))
        ExtractStart()
    End Sub
    Private Sub ExtractError(ByVal Message As String) Handles A.ExtractError
        ' The temp folder is left in place here; the next Download deletes it.
        RaiseEvent SetupStep(0)
        RaiseEvent SetupInfo("", "", "")
        RaiseEvent SetupProgress(0)
        RaiseEvent SetupError("Произошла ошибка при распаковке!", Message)
    End Sub

    'Установка
    Private Sub Installer()
        RaiseEvent SetupStep(3)

        ' The versions are written before Setup runs, so they are saved even if the install later
        ' raises InstallError.
        SaveConfig()

        S.Install(New Setup.GameInfo With {
                  .OutDirectory = PathDirTempUnpack,
                  .InGameDirectory = C.GamePath})
    End Sub
    Private Sub InstallProgress(ByVal Name As String, ByVal ValueProcent As Integer) Handles S.InstallProgress
        RaiseEvent SetupInfo("Установка:", Name, ValueProcent & " %")
        ' Setup's percentage is passed on unscaled, unlike the item-weighted download and unpack
        ' figures.
        RaiseEvent SetupProgress(ValueProcent)
    End Sub
    Private Sub InstallComplite() Handles S.InstallComplite
        TempDirectory(False)
        RaiseEvent SetupStep(0)
        RaiseEvent SetupInfo("", "", "")
        RaiseEvent SetupProgress(0)
        RaiseEvent SetupComplite()
    End Sub
    Private Sub InstallError(ByVal Message As String) Handles S.InstallError
        RaiseEvent SetupStep(0)
        RaiseEvent SetupInfo("", "", "")
        RaiseEvent SetupProgress(0)
        RaiseEvent SetupError("Произошла ошибка при установке!", Message)
    End Sub

    'Отмена
    Public Sub Cancel()
        ' Only Network is told to cancel, so this has an effect only while downloading; Network
        ' answers with DownloadCancel, handled below.
        N.Cancel()
    End Sub

    ''' <summary>
    ''' DownloadError also calls this directly, so it runs for failures as well as user
    ''' cancellation.
    ''' </summary>
    Private Sub DownloadCancel() Handles N.DownloadCancel
        TempDirectory(False)
        RaiseEvent SetupStep(0)
        RaiseEvent SetupInfo("", "", "")
        RaiseEvent SetupProgress(0)
        RaiseEvent SetupComplite()
        RaiseEvent SetupError("Установка отменена", "")
    End Sub

    'Сохранение текущей версии в реестр
    Private Sub SaveConfig()
        ' When Russian was chosen, the available version is recorded. When nothing was chosen for
        ' that kind, the stored value is kept. When English was chosen, the value becomes empty.
        If FlagTextRUS Then
            C.TextRUSVersionInstall = C.TextRUSVersion
        ElseIf FlagTextRUSNotInstall Then
            C.TextRUSVersionInstall = C.TextRUSVersionInstall
        Else
            C.TextRUSVersionInstall = ""
        End If

        If FlagTextureRUS Then
            C.TextureRUSVersionInstall = C.TextureRUSVersion
        ElseIf FlagTextureRUSNotInstall Then
            C.TextureRUSVersionInstall = C.TextureRUSVersionInstall
        Else
            C.TextureRUSVersionInstall = ""
        End If

        C.SaveConfig()
    End Sub

    'Работа с временной папкой
    Private Function TempDirectory(Optional Create As Boolean = True) As Boolean
        ' With the default Create = True, all three folders are made; with False, the tree is
        ' deleted recursively if it exists. Any exception raises SetupError and returns False.
        Try
            If Create Then
                Directory.CreateDirectory(PathDirTemp)
                Directory.CreateDirectory(PathDirTempDownloads)
                Directory.CreateDirectory(PathDirTempUnpack)
                ' The initializer sets the Hidden attribute on the root temp folder; the variable
                ' itself is not used after that.
                Dim DirInfo As New DirectoryInfo(PathDirTemp) With {.Attributes = FileAttributes.Hidden}
            Else
                If Directory.Exists(PathDirTemp) Then
                    Directory.Delete(PathDirTemp, True)
                End If
            End If
        Catch ex As Exception
            RaiseEvent SetupError("Произошла ошибка при создании временной папки!", ex.Message)
            Return False
        End Try
        Return True
    End Function
End Class
