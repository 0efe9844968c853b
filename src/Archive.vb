Public Class Archive
    ''' <summary>
    ''' Must be created on the UI thread; the Post calls raise events on this context.
    ''' </summary>
    Private Current As SynchronizationContext = SynchronizationContext.Current

#Region "События"
    Public Event ExtractComplite() 'Cобытие завершения распаковки
    Public Event ExtractError(ByVal Message As String) 'Cобытие ошибки
#End Region

#Region "Структура"
    Public Structure ZipInfo
        Public NameZipFile As String
        Public InPathDirectory As String
    End Structure
#End Region

#Region "Инициализация Extract"
    Public Sub Extract(ByVal ZipInfo As ZipInfo)
        Dim T As New Thread(AddressOf ExtractProcess)
        T.IsBackground = True
        T.Start(ZipInfo)
    End Sub
#End Region

#Region "Extract"
    Private Sub ExtractProcess(ByVal ZipInfo As ZipInfo)
        Try
            ZipFile.ExtractToDirectory(ZipInfo.NameZipFile, ZipInfo.InPathDirectory) 'Распаковываем весь архив в папку
            ExtractComplitePost() 'Дергаем событие завершения
        Catch ex As Exception
            ExtractErrorPost(ex.Message) 'Дергаем событие ошибки
        End Try
    End Sub 'Процесс распаковки
#End Region

#Region "Post Сигналы ExtractComplite"
    Private Sub ExtractComplitePost()
        Current.Post(Sub(TheData As Object)
                         ExtractCompliteComplite()
                     End Sub, Nothing)
    End Sub 'Передача информации для использования Post
    Private Sub ExtractCompliteComplite()
        RaiseEvent ExtractComplite() 'Дергаем событие завершения распаковки
    End Sub 'Использование Post
#End Region

#Region "Post Сигналы ExtractError"
    Private Sub ExtractErrorPost(ByVal Message As String)
        Current.Post(Sub(TheData As Object)
                         ExtractErrorComplite(CStr(TheData))
                     End Sub, Message)
    End Sub 'Передача информации для использования Post
    Private Sub ExtractErrorComplite(ByVal Message As String)
        RaiseEvent ExtractError(Message) 'Дергаем событие получения ошибки
    End Sub 'Использование Post
#End Region
End Class
