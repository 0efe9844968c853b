' Copies the top-level contents of a source folder into a game folder on a background thread,
' files first and then folders. Install raises the start event at once and hands the work to
' InstallProcess. Progress, completion and error are sent back as events through the context saved
' when the object was created. Each of these signals has a pair of methods: one queues the data
' with Post, and the other raises the event when that context runs it.
Imports System.IO
Imports System.Threading

Public Class Setup
    ''' <summary>
    ''' Captured at construction, so posted events run on the creating thread's context rather than
    ''' on the copying thread.
    ''' </summary>
    Private Current As SynchronizationContext = SynchronizationContext.Current

#Region "События"
    Public Event InstallStart() 'Cобытие начала процесса установки
    Public Event InstallComplite() 'Cобытие завершние установки
    Public Event InstallProgress(ByVal Name As String, ByVal ValueProcent As Integer) 'Cобытие процесса установки
    Public Event InstallError(ByVal Message As String) 'Cобытие ошибки
#End Region

#Region "Структура"
    Public Structure GameInfo
        Public OutDirectory As String
        Public InGameDirectory As String
    End Structure

    Public Structure ProgressInfo
        Public Name As String
        ''' <summary>
        ''' The floating-point result of the percentage division is stored here as text and
        ''' converted back to the Integer event argument when raised.
        ''' </summary>
        Public ValueProcent As String
    End Structure
#End Region

#Region "Инициализация Install"
    ''' <summary>
    ''' InstallStart is raised synchronously on the caller's thread before the worker starts, so it
    ''' comes before any progress, completion or error event.
    ''' </summary>
    Public Sub Install(ByVal GameInfo As GameInfo)
        RaiseEvent InstallStart() 'Дергаем событие первое START

        Dim T As New Thread(AddressOf InstallProcess)
        T.IsBackground = True
        T.Start(GameInfo)
    End Sub
#End Region

#Region "Install"
    Private Sub InstallProcess(ByVal GameInfo As GameInfo)
        Try
            ' Only the top level is listed; each subfolder counts as one item and is copied whole,
            ' recursively, by CopyDirectory.
            Dim FilesDirectory() As String = Directory.GetFiles(GameInfo.OutDirectory, "*.*", SearchOption.TopDirectoryOnly)
            Dim DirectoryDirectory() As String = Directory.GetDirectories(GameInfo.OutDirectory, "*.*", SearchOption.TopDirectoryOnly)
            ' For an empty source, Count is 0 and neither loop runs, so no division happens and
            ' completion is posted directly.
            Dim Count As Integer = FilesDirectory.Count + DirectoryDirectory.Count

            Dim ItemNumber As Integer = 0
            For Each File In FilesDirectory
                ItemNumber += 1
                Dim FileInfo As New FileInfo(File)
                ' Progress is posted before the copy, so it names the item being started; with 3
                ' items the values 33.33, 66.67 and 100 reach handlers as 33, 67 and 100.
                InstallProgressPost(New ProgressInfo With {
                                           .Name = FileInfo.Name,
                                           .ValueProcent = (ItemNumber * 100) / Count})
                ' Overwrite is True, so same-named files in the target are replaced.
                My.Computer.FileSystem.CopyFile(File, $"{GameInfo.InGameDirectory}\{FileInfo.Name}", True)
            Next

            For Each Dir As String In DirectoryDirectory
                ItemNumber += 1
                Dim DirectoryInfo As New DirectoryInfo(Dir)
                InstallProgressPost(New ProgressInfo With {
                                           .Name = DirectoryInfo.Name & " [папка]",
                                           .ValueProcent = (ItemNumber * 100) / Count})
                My.Computer.FileSystem.CopyDirectory(Dir, $"{GameInfo.InGameDirectory}\{DirectoryInfo.Name}", True)
            Next

            InstallComplitePost() 'Дергаем событие завершения
        Catch ex As Exception
            ' A failure stops the remaining items, leaves already-copied ones in place, and no
            ' completion event is raised.
            InstallErrorPost(ex.Message) 'Дергаем событие ошибки
        End Try
    End Sub 'Процесс установки
#End Region

#Region "Post Сигналы InstallProgress"
    Private Sub InstallProgressPost(ByVal ProgressInfo As ProgressInfo)
        ' Post does not wait, so the copy continues while handlers are still queued.
        Current.Post(Sub(TheData As Object)
                         InstallProgressComplite(CType(TheData, ProgressInfo))
                     End Sub, ProgressInfo)
    End Sub 'Передача информации для использования Post 
    Private Sub InstallProgressComplite(ByVal ProgressInfo As ProgressInfo)
        RaiseEvent InstallProgress(ProgressInfo.Name, ProgressInfo.ValueProcent) 'Дергаем событие процесса установки
    End Sub 'Использование Post
#End Region

#Region "Post Сигналы InstallComplite"
    Private Sub InstallComplitePost()
        Current.Post(Sub(TheData As Object)
                         InstallCompliteComplite()
                     End Sub, Nothing)
    End Sub 'Передача информации для использования Post
    Private Sub InstallCompliteComplite()
        RaiseEvent InstallComplite() 'Дергаем событие завершения установки
    End Sub 'Использование Post
#End Region

#Region "Post Сигналы InstallError"
    Private Sub InstallErrorPost(ByVal Message As String)
        Current.Post(Sub(TheData As Object)
                         InstallErrorComplite(CStr(TheData))
                     End Sub, Message)
    End Sub 'Передача информации для использования Post
    Private Sub InstallErrorComplite(ByVal Message As String)
        RaiseEvent InstallError(Message) 'Дергаем событие получения ошибки
    End Sub 'Использование Post
#End Region
End Class
