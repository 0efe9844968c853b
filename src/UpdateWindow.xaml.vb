Public Class UpdateWindow
    WithEvents N As New Network

    ''' <summary>Ссылка на новую версию программы, из конфига</summary>
    Public Property URLUpdate As String

    ''' <summary>Файл запущенной программы; обновление скачивается рядом, в файл .new</summary>
    Private PathApp As String = My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".exe"

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' Started on Loaded, not Initialized, since URLUpdate is set after the constructor.
        N.Download(New Network.FileInfo With {
                   .URL = URLUpdate,
                   .InNameFile = PathApp & ".new"
        })
    End Sub

    Private Sub CCancel_Click(sender As Object, e As RoutedEventArgs)
        N.Cancel()
    End Sub

    Private Sub DownloadProgress(ByVal ValueSize As String, ByVal ValueProcent As Integer) Handles N.DownloadProgress
        CSize.Text = ValueSize
        CProgress.Value = ValueProcent
    End Sub

    Private Sub DownloadCancel() Handles N.DownloadCancel
        Close()
    End Sub

    Private Sub DownloadError(ByVal Message As String) Handles N.DownloadError
        CInfo.Text = Message
    End Sub

    ''' <summary>
    ''' The running program is moved aside to .old, since a running file can be renamed but not
    ''' overwritten; the new one takes its place and is started, and this one ends.
    ''' </summary>
    Private Sub DownloadComplite() Handles N.DownloadComplite
        Try
            If File.Exists(PathApp & ".old") Then File.Delete(PathApp & ".old")
            File.Move(PathApp, PathApp & ".old")
            File.Move(PathApp & ".new", PathApp)
            Process.Start(PathApp)
            End
        Catch ex As Exception
            CInfo.Text = ex.Message
        End Try
    End Sub
End Class
