''' <summary>The install job, as StartWindow joins it: a loaded Config, New Engine(C), Download.</summary>
Public Class EngineTests
    <Fact>
    Public Sub InstallsRussianTextAndTextures()
        Using J As New Job
            J.Files("/text_rus.zip") = Job.Zip("dialogue/ru.txt")
            J.Files("/texture_rus.zip") = Job.Zip("textures/logo.png")
            Dim E As Engine = J.Install(J.LoadConfig(J.ConfigXml()))
            ' The second and fourth flags pick the Russian text and textures, the two packages
            ' given in Files.
            E.Download(False, True, False, True)
            J.WaitFor("SetupComplite")

            Assert.True(File.Exists(Path.Combine(J.Game, "dialogue", "ru.txt")))
            Assert.True(File.Exists(Path.Combine(J.Game, "textures", "logo.png")))
            ' Each line of install_rus.ant takes its version from ConfigXml: text_rus "2" and
            ' texture_rus "3".
            Assert.Equal({"2", "3"}, File.ReadAllLines(Path.Combine(J.Game, "install_rus.ant")))
            ' Each stage only has to appear somewhere in Seen; their order is not checked.
            For Each Stage As String In {"SetupStep 1", "SetupInfo Скачивание:", "SetupStep 2", "SetupInfo Распаковка:", "SetupStep 3", "SetupInfo Установка:"}
                Assert.Contains(J.Seen, Function(Item) Item.StartsWith(Stage))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub InstallsEnglishTextAndKeepsTextureVersion()
        Using J As New Job
            File.WriteAllLines(Path.Combine(J.Game, "install_rus.ant"), {"1", "1"})
            J.Files("/text_eng.zip") = Job.Zip("dialogue/en.txt")
            Dim E As Engine = J.Install(J.LoadConfig(J.ConfigXml()))
            E.Download(True, False, False, False)
            J.WaitFor("SetupComplite")

            Assert.True(File.Exists(Path.Combine(J.Game, "dialogue", "en.txt")))
            ' Installing English text empties the text line but keeps the texture version "1"
            ' already written.
            Assert.Equal({"", "1"}, File.ReadAllLines(Path.Combine(J.Game, "install_rus.ant")))
        End Using
    End Sub

    <Theory>
    <InlineData(Nothing, "Произошла ошибка при скачивании!")>
    <InlineData("не архив", "Произошла ошибка при распаковке!")>
    Public Sub ReportsBrokenPackage(Body As String, Info As String)
        Using J As New Job
            If Body IsNot Nothing Then J.Files("/text_rus.zip") = Encoding.UTF8.GetBytes(Body)
            Dim E As Engine = J.Install(J.LoadConfig(J.ConfigXml()))
            E.Download(False, True, False, False)
            J.WaitFor("SetupError " & Info)

            Assert.False(File.Exists(Path.Combine(J.Game, "install_rus.ant")))
        End Using
    End Sub

    <Fact>
    Public Sub CancelsDownload()
        Using J As New Job
            ' 4000001 zero bytes, sent as 977 chunks of 4096 with a 5 ms pause each under Slow,
            ' take about five seconds, leaving time to cancel.
            J.Files("/text_rus.zip") = New Byte(4000000) {}
            Dim E As Engine = J.Install(J.LoadConfig(J.ConfigXml()))
            J.Slow = True
            E.Download(False, True, False, False)
            ' Cancel only after the download has begun, so it interrupts a running transfer.
            J.WaitFor("SetupInfo Скачивание:")
            E.Cancel()
            J.WaitFor("SetupError Установка отменена")

            ' Cancelling must also remove the temporary WuppoTemp folder.
            Assert.False(Directory.Exists(Path.Combine(Path.GetTempPath(), "WuppoTemp")))

            ' Отмена, когда ничего не скачивается, не отменяет следующую установку
            E.Cancel()
            J.Files("/text_rus.zip") = Job.Zip("dialogue/ru.txt")
            J.Slow = False
            E.Download(False, True, False, False)
            J.WaitFor("SetupComplite")
            Assert.True(File.Exists(Path.Combine(J.Game, "dialogue", "ru.txt")))
        End Using
    End Sub
End Class
