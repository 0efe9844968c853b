Imports System.ComponentModel
Imports System.Net
Imports System.Threading

Public Class Network
    ''' <summary>
    ''' Captured when the object is built, so it must be created on the UI thread; every Post below
    ''' runs its event on that thread.
    ''' </summary>
    Private Current As SynchronizationContext = SynchronizationContext.Current

#Region "Объявление переменных"
    ''' <summary>
    ''' One WebClient serves every call, and it takes one operation at a time, so a new Download
    ''' must wait until the current one completes or is cancelled.
    ''' </summary>
    WithEvents WC As New WebClient

#End Region

#Region "События"
    Public Event DownloadStart() 'Событие начала скачивания
    Public Event DownloadComplite() 'Событие завершения скачивания
    Public Event DownloadCancel() 'Событие отмены скачивания
    Public Event DownloadProgress(ByVal ValueSize As String, ByVal ValueProcent As Integer) 'Событие загрузки файла
    Public Event DownloadError(ByVal Message As String) 'Событие ошибки

#End Region

#Region "Структура"
    Public Structure FileInfo
        Public URL As String
        Public InNameFile As String
    End Structure
    Public Structure FileInfoProgress
        Public Size As String
        Public Procent As String
    End Structure
#End Region

#Region "Запуск скачивания файла"
    ''' <summary>
    ''' Запуск скачивания файла,используя класс WebClient, запуск через DownloadFileAsync, т.к.вызывает исключение.
    ''' Исключение: STAThread, решаем поставив на программу SingleThread
    ''' Исключение: WC.DownloadFileTaskAsync, решение использование Thread.
    ''' Плюс, меняем метод на DownloadFileTaskAsync
    ''' </summary>
    ''' <param name="FileInfo">Входное: Структура FileInfo</param>
    Public Sub Download(ByVal FileInfo As FileInfo)
        ' A cancel that found no download running is not carried over to this one.
        FlagCancel = False
        ' Raised on the caller's thread before the worker starts, so it always comes before any
        ' progress event.
        RaiseEvent DownloadStart() 'Дергаем событие первое START

        ' The structure is boxed for the thread start, so the worker gets its own copy.
        Dim T As New Thread(AddressOf DownloadProcess)
        ' A background thread does not keep the process alive on exit.
        T.IsBackground = True
        T.Start(FileInfo)
    End Sub
#End Region

#Region "Скачивание файла"
    ''' <summary>
    ''' Вызываем Try и пытаем скачать файл, если Try сработал, тогда вы получаете файл, если нет, то вызываем событие Catch с ошибкой
    ''' Facepalm: Все обьявленные и созданные обьекты, переменные используйте в самом начале, вне области
    ''' </summary>
    ''' <param name="FileInfo">Входная: Структура FileInfo</param>
    Private Sub DownloadProcess(ByVal FileInfo As FileInfo)
        Try
            ' Returns a task that is not awaited. Only immediate failures, such as a malformed URL
            ' in New Uri, are caught here; transfer failures arrive through DownloadFileCompleted.
            WC.DownloadFileTaskAsync(New Uri(FileInfo.URL), FileInfo.InNameFile)
        Catch ex As Exception
            DownloadErrorPost(ex.Message) 'Дергаем событие ошибки
        End Try
    End Sub
#End Region

#Region "Контроль скачивания файла"
    ''' <summary>
    ''' Подписываемся на событие контроля за ходом загрузки файла, используя класс WebClient
    ''' ValueSize: Получение размера скачанного файла за промежуткок времени. Определение скачиваемой единицы 
    ''' ValueProcent: Вычисляем процент
    ''' </summary>
    ''' <param name="sender">Входная: События</param>
    ''' <param name="e">Входная: Индекс события</param>
    Private Sub WC_DownloadProgressChanged(sender As Object, e As Net.DownloadProgressChangedEventArgs) Handles WC.DownloadProgressChanged
        Try
            Dim ValueSize As String = GetFormatedBytesInText(e.BytesReceived)
            Dim Size As String = GetFormatedBytesInText(e.TotalBytesToReceive)
            Dim ValueProcent As Integer = 0

            ' A total of zero or less means the size is unknown, so the percent stays 0.
            If (e.TotalBytesToReceive > 0) Then
                ' Rounded up so any progress shows at least 1%: 1 of 3 bytes gives 33.3, shown as
                ' 34.
                ValueProcent = CInt(Math.Ceiling(100 * e.BytesReceived / e.TotalBytesToReceive))
            End If

            ' Procent holds the integer as text and is converted back when the event is raised.
            DownloadProgressChangedPost(New FileInfoProgress With {
                                        .Size = ValueSize & If(e.TotalBytesToReceive > 0, " из " & Size, ""),
                                        .Procent = ValueProcent})
        Catch ex As Exception
            DownloadErrorPost(ex.Message)  'Дергаем событие ошибки
        End Try
    End Sub
#End Region

#Region "Post Сигналы ProgressChanged"
    Private Sub DownloadProgressChangedPost(ByVal FileInfoProgress As FileInfoProgress)
        ' Handlers run on the captured context, not on the WebClient callback thread, so they may
        ' update the UI.
        Current.Post(Sub(TheData As Object)
                         DownloadProgressChanged(CType(TheData, FileInfoProgress))
                     End Sub, FileInfoProgress)
    End Sub
    Private Sub DownloadProgressChanged(ByVal FileInfoProgress As FileInfoProgress)
        RaiseEvent DownloadProgress(FileInfoProgress.Size, FileInfoProgress.Procent) 'дергаем событие загрузки (передача информации в Post)
    End Sub
#End Region

#Region "Контроль скачивания завершено"
    ''' <summary>
    ''' Подписываемся на событие контроля, для определения завершения скачивания,используя класс WebClient
    ''' </summary>
    ''' <param name="sender">Входная: События</param>
    ''' <param name="e">Входная: Индекс события</param>
    Private Sub WC_DownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs) Handles WC.DownloadFileCompleted
        ' Checked before e.Error so a cancelled download reports cancel rather than error. It is
        ' cleared so the next download on this instance reports normally.
        If FlagCancel Then
            FlagCancel = False
            DownloadFileCancelPost()
        Else
            If e.Error Is Nothing Then
                DownloadFileComplitePost() 'Дергаем событие завершение скачивания
            Else
                DownloadErrorPost(e.Error.Message)  'Дергаем событие ошибки
            End If
        End If
    End Sub
#End Region

#Region "Post Сигналы Complite"
    Private Sub DownloadFileComplitePost()
        Current.Post(Sub(TheData As Object)
                         DownloadFileComplite()
                     End Sub, Nothing)
    End Sub
    Private Sub DownloadFileComplite()
        RaiseEvent DownloadComplite() 'дергаем событие завершения загрузки (передача информации в Post)
    End Sub
#End Region

#Region "Post Сигналы Cancel"
    Private Sub DownloadFileCancelPost()
        Current.Post(Sub(TheData As Object)
                         DownloadFileCancel()
                     End Sub, Nothing)
    End Sub
    Private Sub DownloadFileCancel()
        RaiseEvent DownloadCancel() 'дергаем событие отмены загрузки (передача информации в Post)
    End Sub
#End Region

#Region "Post Сигналы Error"
    Private Sub DownloadErrorPost(ByVal Message As String)
        Current.Post(Sub(TheData As Object)
                         DownloadErrorComplite(CStr(TheData))
                     End Sub, Message)
    End Sub
    Private Sub DownloadErrorComplite(ByVal Message As String)
        RaiseEvent DownloadError(Message) 'дергаем событие ошибки  (передача информации в Post)
    End Sub
#End Region

#Region "Отмена скачивания"
    Private FlagCancel As Boolean
    Public Sub Cancel()
        Try
            ' Set before CancelAsync starts so the completion handler already sees it.
            FlagCancel = True
            Dim T As New Thread(AddressOf WC.CancelAsync)
            T.IsBackground = True
            T.Start()
        Catch ex As Exception
            DownloadErrorPost(ex.Message)
        End Try
    End Sub
#End Region


    Public Shared Function GetServerFileConfig(ByVal URL As String) As XDocument
        Try
            ' This setting is process-wide and applies to every later request, including the
            ' WebClient downloads.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls
            ' A separate WebClient from WC, used synchronously, so the caller blocks until the
            ' text is read.
            Return XDocument.Parse(New WebClient().DownloadString(New Uri(URL)))
        Catch ex As Exception

        End Try
        ' Returned on any download or parse failure; the exception message is dropped, so callers
        ' must check for Nothing.
        Return Nothing
    End Function

#Region "Ковертация"
    Private Function GetFormatedBytesInText(ByVal bytes As Long) As String
        If bytes < 1024 Then Return bytes & " б"
        ' Rounded to whole kilobytes with banker's rounding: 2560 bytes gives 2.5, which becomes
        ' "2 Кб". 5,000,000 bytes gives 4883 KB, then "4.77 Мб".
        Dim kilobytes As Long = CLng(Math.Round(bytes / 1024))
        If kilobytes < 1024 Then Return kilobytes & " Кб"
        Return Math.Round(kilobytes / 1024, 2) & " Мб"
    End Function

#End Region
End Class
