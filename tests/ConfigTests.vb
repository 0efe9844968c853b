''' <summary>Config as StartWindow uses it: the server's config.xml, then the game folder.</summary>
Public Class ConfigTests
    ''' <summary>
    ''' With one line in install_rus.ant, the Russian text version is "2" and the texture version is
    ''' empty; with a second line "1", that line becomes the texture version.
    ''' </summary>
    <Theory>
    <InlineData("2", "2", "")>
    <InlineData("2" & vbNewLine & "1", "2", "1")>
    Public Sub LoadsConfigAndInstalledGame(Ant As String, TextInstall As String, TextureInstall As String)
        Using J As New Job
            File.WriteAllText(Path.Combine(J.Game, "install_rus.ant"), Ant)
            Dim C As Config = J.LoadConfig(J.ConfigXml())

            ' The last event must be completion, because WaitFor("Config") also stops on
            ' ConfigLoadError.
            Assert.Equal("ConfigLoadComplite", J.Seen.Last())
            Assert.Equal(J.Game, C.GamePath)
            Assert.Equal({"1.0.0.0", "1.0.0", J.URL & "WuppoRUS.exe", "2", J.URL & "text_rus.zip", J.URL & "text_eng.zip",
                          "3", J.URL & "texture_rus.zip", J.URL & "texture_eng.zip", J.URL & "full_rus.zip", "Проверка связи"},
                         {C.GameVersion, C.AppVersion, C.AppURL, C.TextRUSVersion, C.TextRUSURL, C.TextENGURL,
                          C.TextureRUSVersion, C.TextureRUSURL, C.TextureENGURL, C.FullRUSURL, C.Message})
            ' The XML's enable values "True", "1", "True" and "0" are expected to read as True,
            ' True, True and False.
            Assert.Equal({True, True, True, False}, {C.TextRUSEnable, C.TextENGEnable, C.TextureRUSEnable, C.TextureENGEnable})
            Dim Version As Version = GetType(Config).Assembly.GetName().Version
            ' The same three-part format as the About window shows.
            Assert.Equal($"{Version.Major}.{Version.Minor}.{Version.Build}", C.AppVersionProcess)
            ' Job copies this assembly in as Wuppo.exe, so the installed game version is its file
            ' version.
            Assert.Equal(FileVersionInfo.GetVersionInfo(GetType(Config).Assembly.Location).FileVersion, C.GameVersionInstall)
            Assert.Equal({TextInstall, TextureInstall}, {C.TextRUSVersionInstall, C.TextureRUSVersionInstall})
        End Using
    End Sub

    <Fact>
    Public Sub ReportsConfigWithoutElement()
        Using J As New Job
            Dim Xml As XElement = J.ConfigXml()
            ' Without texture_eng, loading is expected to end in ConfigLoadError.
            Xml.Element("texture_eng").Remove()
            J.LoadConfig(Xml)

            Assert.StartsWith("ConfigLoadError", J.Seen.Last())
        End Using
    End Sub

    ''' <summary>
    ''' Nothing keeps the folder whole; deleting Wuppo.exe or the dialogue folder must make the
    ''' folder be rejected.
    ''' </summary>
    <Theory>
    <InlineData(Nothing)>
    <InlineData("Wuppo.exe")>
    <InlineData("dialogue")>
    Public Sub FindsChosenGameFolderOnlyWhole(Missing As String)
        Using J As New Job
            If Missing = "Wuppo.exe" Then File.Delete(Path.Combine(J.Game, Missing))
            If Missing = "dialogue" Then Directory.Delete(Path.Combine(J.Game, Missing))
            Dim C As New Config With {.GamePath = J.Game}

            ' directory.txt gets the chosen path even when the folder is then rejected and
            ' GamePath reads back empty.
            Assert.Equal(J.Game, File.ReadAllText(Path.Combine(Job.AppDirectory, "directory.txt")))
            Assert.Equal(If(Missing Is Nothing, J.Game, ""), C.GamePath)
        End Using
    End Sub

    <Fact>
    Public Sub FindsGameInSteamLibrary()
        Using J As New Job
            Dim Steam As String = Path.Combine(J.Game, "Steam"), Library As String = Path.Combine(J.Game, "Library"), Other As String = Path.Combine(J.Game, "Other")
            Dim Game As String = Path.Combine(Library, "steamapps", "common", "Wuppo")
            Directory.CreateDirectory(Path.Combine(Game, "dialogue"))
            File.Copy(Path.Combine(J.Game, "Wuppo.exe"), Path.Combine(Game, "Wuppo.exe"))
            Directory.CreateDirectory(Path.Combine(Steam, "config"))
            ' config.vdf lists two libraries; only the second, Library, holds Wuppo.exe and
            ' dialogue, so Other must be passed over.
            File.WriteAllText(Path.Combine(Steam, "config", "config.vdf"), $"""InstallConfigStore"" {{ ""BaseInstallFolder_1"" ""{Other}"" ""BaseInstallFolder_2"" ""{Library}"" }}")
            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Valve\Steam", "InstallPath", Steam)
            Try
                ' A Config with no path set is expected to find the game through the Steam
                ' registry key and config.vdf, with a trailing backslash.
                Assert.Equal(Library & "\steamapps\common\Wuppo\", New Config().GamePath)
            Finally
                ' Removed in Finally so the key does not outlast a failed assertion.
                Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Wow6432Node\Valve\Steam")
            End Try
        End Using
    End Sub
End Class
