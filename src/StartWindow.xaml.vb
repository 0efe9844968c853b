' Drives a game localization installer window. On initialization it asks Config to analyze its
' settings. When Config raises its load-complete event, the window checks the game path and
' versions, creates the Engine from that Config, enables the archive choices and offers any
' updates. The start button passes the four checkbox states to Engine.Download, and Engine's setup
' events lock the settings while installation runs and unlock them when it ends. Engine exists
' only after the config has loaded, so the start handler checks FlagConfig before it touches E.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.IO.Compression
Imports System.Windows.Forms

Public Class StartWindow
    ''' <summary>
    ''' WithEvents wires the handlers below that name C or E; for E this happens only when E is
    ''' assigned after the config loads.
    ''' </summary>
    WithEvents C As New Config
    WithEvents E As Engine

    ''' <summary>
    ''' Set only after a successful config load; the start button refuses to run until then.
    ''' </summary>
    Private FlagConfig As Boolean
    ''' <summary>
    ''' True between SetupStart and SetupComplite; it blocks starting a second run or changing the
    ''' folder during installation.
    ''' </summary>
    Private FlagSetup As Boolean
    ''' <summary>
    ''' Set by VersionsCheck when the available and installed game versions differ; the start button
    ''' then asks for confirmation.
    ''' </summary>
    Private FlagNewGameVersion As Boolean
    ''' <summary>
    ''' Set once the app-update question has been asked, so later calls to AlarmVersionCheck do not
    ''' ask it again.
    ''' </summary>
    Private FlagUpDate As Boolean

#Region "Init"
    Private Sub Window_Initialized(sender As Object, e As EventArgs)
        Title = "Русификатор игры Wuppo"
        C.AnalizeConfig()
    End Sub

    Private Sub ConfigLoadComplite() Handles C.ConfigLoadComplite
        CConfigLoading.Visibility = Visibility.Hidden

        ' Each later step reads C, so they all depend on the config already being loaded.
        GamePathCheck()
        VersionsCheck()
        E = New Engine(C)
        EnableInstallArchive()

        CWindow.IsEnabled = True
        FlagConfig = True
        AlarmVersionCheck()
    End Sub

    Private Sub ConfigLoadError(Message As String) Handles C.ConfigLoadError
        SetInfo("Произошла ошибка при загрузке конфигураций", True)
    End Sub
#End Region

#Region "Events"
    Private Sub CNavigator_Click(sender As Object, e As RoutedEventArgs)
        If FlagConfig = True Then
            If String.IsNullOrWhiteSpace(C.GamePath) Then
                ' Choosing Yes runs the same handler as the folder button, which may also run the
                ' update check.
                If MsgBox("Игра не найдена! Указать папку вручную?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, "О_о") = MsgBoxResult.Yes Then CSelectFolder_Click(New Object, New RoutedEventArgs)
            Else
                If FlagSetup Then
                    MsgBox("Не стоит этого делать!", MsgBoxStyle.Exclamation + MsgBoxStyle.ApplicationModal, "=)")
                Else
                    ' The warning is skipped only when both the text and texture "not install"
                    ' options are selected, because then nothing version-specific gets installed.
                    If (CTextNotInstall.IsChecked And CTextureNotInstall.IsChecked) = False And FlagNewGameVersion = True Then
                        If MsgBox("Доступная версия русификатора не совпадает с версией игры. Установка может сломать игру." + vbNewLine + "Продолжить?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, "Внимание!") = MsgBoxResult.No Then Exit Sub
                    End If
                    SetInfo()
                    Me.E.Download(CTextENG.IsChecked, CTextRUS.IsChecked, CTextureENG.IsChecked, CTextureRUS.IsChecked)
                End If
            End If
        Else
            MsgBox("Конфигурация не загружена! Работа программы невозможна!", MsgBoxStyle.Exclamation + MsgBoxStyle.ApplicationModal, "#)")
            End
        End If
    End Sub

    Private Sub CCancelDownload_Click(sender As Object, e As RoutedEventArgs)
        Me.E.Cancel()
    End Sub

#Region "Setup"
    Private Sub SetupStart() Handles E.SetupStart
        CGSettings.IsEnabled = False
        CGSetup.Visibility = Visibility.Visible
        CMessage.Visibility = Visibility.Hidden
        CNavigator.IsEnabled = False
        FlagSetup = True
    End Sub

    Private Sub SetupComplite() Handles E.SetupComplite
        CGSettings.IsEnabled = True
        CGSetup.Visibility = Visibility.Hidden
        CMessage.Visibility = Visibility.Visible
        CNavigator.IsEnabled = True
        FlagSetup = False

        VersionsCheck()

        SetInfo("Успешно установлено!")
    End Sub

    Private Sub SetupProgress(ValueProcent As Integer) Handles E.SetupProgress
        CSetupProgress.Value = ValueProcent
    End Sub

    Private Sub SetupInfo(Name As String, File As String, Math As String) Handles E.SetupInfo
        CSetup.Text = Name
        CSetupInfo.Text = File
        CSetupMath.Text = Math
    End Sub

    ''' <summary>
    ''' The cancel button shows only while Engine reports step 1.
    ''' </summary>
    Private Sub SetupStep(Value As Integer) Handles E.SetupStep
        If Value = 1 Then
            CCancelDownload.Visibility = Visibility.Visible
        Else
            CCancelDownload.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub SetupError(Info As String, Message As String) Handles E.SetupError
        ' Restores the idle layout first; the error text then replaces the success message that
        ' SetupComplite writes.
        SetupComplite()
        SetInfo(Info, True)
    End Sub

#End Region

    Private Sub CSelectFolder_Click(sender As Object, e As RoutedEventArgs)
        If FlagSetup Then
            MsgBox("Не стоит этого делать!", MsgBoxStyle.Exclamation + MsgBoxStyle.ApplicationModal, ";)")
        Else
            Dim _FolderBrowserDialog As New FolderBrowserDialog
            If _FolderBrowserDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                C.GamePath = _FolderBrowserDialog.SelectedPath
                If GamePathCheck() Then AlarmVersionCheck()
            End If
        End If
    End Sub

    Private Sub CDownloadInBrowser_Click(sender As Object, e As RoutedEventArgs)
        Dim Link = CType(e.Source, Hyperlink)
        Process.Start(Link.NavigateUri.ToString)
    End Sub

    Private Sub CAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim W As New AboutWindow
        W.ShowDialog()
    End Sub

#End Region

    Private Sub EnableInstallArchive()
        CTextENG.IsEnabled = C.TextENGEnable
        CTextRUS.IsEnabled = C.TextRUSEnable
        CTextureENG.IsEnabled = C.TextureENGEnable
        CTextureRUS.IsEnabled = C.TextureRUSEnable

        ' Defaults each group to the Russian archive when it exists; otherwise it selects "not
        ' install" for that group.
        If C.TextRUSEnable Then
            CTextRUS.IsChecked = True
        Else
            CTextNotInstall.IsChecked = True
        End If

        If C.TextureRUSEnable Then
            CTextureRUS.IsChecked = True
        Else
            CTextureNotInstall.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Besides returning whether a path is known, this enables or disables the start button to
    ''' match.
    ''' </summary>
    Private Function GamePathCheck() As Boolean
        If String.IsNullOrWhiteSpace(C.GamePath) Then
            CGamePath.Text = "(Игра не найдена, укажите путь вручную)"
            CGamePath.Foreground = Media.Brushes.DarkRed
            CNavigator.IsEnabled = False
            Return False
        Else
            CGamePath.Text = C.GamePath
            CGamePath.Foreground = Media.Brushes.Black
            CNavigator.IsEnabled = True
            Return True
        End If
    End Function

    Private Sub VersionsCheck()
        Dim GameVersionInstall = C.GameVersionInstall
        ' With no installed version, FlagNewGameVersion and the new-version marker keep their
        ' previous state.
        If String.IsNullOrWhiteSpace(GameVersionInstall) Then
            GameVersionInstall = "[нет]"
        Else
            If String.Compare(C.GameVersion, C.GameVersionInstall) <> 0 Then
                CGameNewVersion.Visibility = Visibility.Visible
                FlagNewGameVersion = True
            Else
                CGameNewVersion.Visibility = Visibility.Hidden
                FlagNewGameVersion = False
            End If
        End If

        CGameVersion.Text = "русификатор: " & C.GameVersion & ", установлено: " & GameVersionInstall

        Dim TextVersionInstall = C.TextRUSVersionInstall
        If String.IsNullOrWhiteSpace(TextVersionInstall) Then TextVersionInstall = "[нет]"
        Dim TextureVersionInstall = C.TextureRUSVersionInstall
        If String.IsNullOrWhiteSpace(TextureVersionInstall) Then TextureVersionInstall = "[нет]"

        CVersionsRUS.Text = "текст: " & TextVersionInstall & ", текстуры: " & TextureVersionInstall

        If String.IsNullOrWhiteSpace(C.FullRUSURL) Then
            CParentDownloadInBrowser.Visibility = Visibility.Hidden
        Else
            ' A malformed URL makes the Uri constructor throw; the link is then hidden instead.
            Try
                CDownloadInBrowser.NavigateUri = New Uri(C.FullRUSURL)
                CParentDownloadInBrowser.Visibility = Visibility.Visible
            Catch ex As Exception
                CParentDownloadInBrowser.Visibility = Visibility.Hidden
            End Try
        End If

        CMessage.Text = C.Message
    End Sub

    Private Sub AlarmVersionCheck()
        ' Not FlagUpDate becomes -1 or 0 in this integer And, so a nonzero Compare result survives
        ' only until the flag is set.
        If (String.Compare(C.AppVersion, C.AppVersionProcess) And Not FlagUpDate) <> 0 Then
            FlagUpDate = True
            If MsgBox("Доступно обновление для программы. Обновиться?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, "Внимание!") = MsgBoxResult.Yes Then
                Dim w As New UpdateWindow With {.URLUpdate = C.AppURL}
                w.ShowDialog()
            End If
        End If
        ' Each side is nonzero only when the available and installed versions differ and something
        ' is installed, so a first install never triggers this prompt.
        If (String.Compare(C.TextRUSVersion, C.TextRUSVersionInstall) And Not String.IsNullOrWhiteSpace(C.TextRUSVersionInstall)) Or (String.Compare(C.TextureRUSVersion, C.TextureRUSVersionInstall) And Not String.IsNullOrWhiteSpace(C.TextureRUSVersionInstall)) Then
            If MsgBox("Есть обновление для русификации игры. Установить автоматически?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, "Внимание!") = MsgBoxResult.Yes Then
                ' Reuses the start handler, so the mismatch warning and the FlagSetup guard still
                ' apply.
                CNavigator_Click(New Object, New RoutedEventArgs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called with no arguments, it clears the status line and leaves it green.
    ''' </summary>
    Private Sub SetInfo(Optional Text As String = "", Optional Err As Boolean = False)
        CInfo.Text = Text
        If Err Then
            CInfo.Foreground = Media.Brushes.Red
        Else
            CInfo.Foreground = Media.Brushes.Green
        End If
    End Sub
End Class
