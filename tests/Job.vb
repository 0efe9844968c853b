''' <summary>
''' What a test needs to run a job as the program does: the window's dispatcher (posts run one by
''' one, in order, on one thread), a download server on 127.0.0.1 and a game folder.
''' </summary>
Public Class Job
    Inherits SynchronizationContext
    Implements IDisposable

    ''' <summary>Where the program keeps directory.txt: the folder of WuppoRUS.exe</summary>
    Public Shared ReadOnly AppDirectory As String = Path.GetDirectoryName(GetType(Config).Assembly.Location)
    ''' <summary>
    ''' The GUID in "N" form gives each Job its own game folder, so tests do not share files.
    ''' </summary>
    Public ReadOnly Game As String = Path.Combine(Path.GetTempPath(), "WuppoGame" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Keyed by the request's absolute path, such as "/text_rus.zip"; a missing key makes the
    ''' server answer 404.
    ''' </summary>
    Public ReadOnly Files As New Dictionary(Of String, Byte())
    Public ReadOnly URL As String
    ''' <summary>Отдавать файлы медленно, чтобы успеть отменить скачивание</summary>
    Public Slow As Boolean
    ''' <summary>
    ''' Every event WaitFor has taken, in order, including those before the one it waited for.
    ''' </summary>
    Public ReadOnly Seen As New List(Of String)

    ''' <summary>
    ''' Callbacks posted to this context, run in order by the dispatcher thread.
    ''' </summary>
    Private ReadOnly Queue As New BlockingCollection(Of Action)
    ''' <summary>
    ''' Events logged by the handlers on the dispatcher thread and taken one by one by WaitFor on
    ''' the test thread.
    ''' </summary>
    Private ReadOnly Log As New BlockingCollection(Of String)
    Private ReadOnly Listener As New HttpListener
    ''' <summary>
    ''' The field initializer runs before the constructor installs this Job, so it holds the
    ''' previous context for Dispose to restore.
    ''' </summary>
    Private ReadOnly Before As SynchronizationContext = Current

    Public Sub New()
        ' One background thread plays the window's dispatcher; Queue is never completed, so it
        ' waits for posts until the process ends.
        Dim Dispatcher As New Thread(Sub()
                                         For Each Item As Action In Queue.GetConsumingEnumerable()
                                             Try
                                                 Item()
                                             Catch ex As Exception
                                                 ' A failing callback becomes an "Exception" event,
                                                 ' which WaitFor turns into a test failure.
                                                 Log.Add("Exception " & ex.ToString())
                                             End Try
                                         Next
                                     End Sub) With {.IsBackground = True}
        Dispatcher.Start()

        ' Port 0 lets the system pick a free port; the listener is stopped at once so HttpListener
        ' can take that port.
        Dim Free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Free.Start()
        URL = $"http://127.0.0.1:{CType(Free.LocalEndpoint, IPEndPoint).Port}/"
        Free.Stop()
        Listener.Prefixes.Add(URL)
        Listener.Start()
        Dim Server As New Thread(AddressOf Serve) With {.IsBackground = True}
        Server.Start()

        Directory.CreateDirectory(Path.Combine(Game, "dialogue"))
        File.Copy(GetType(Config).Assembly.Location, Path.Combine(Game, "Wuppo.exe"))
        ' Installed last, so Config, Engine and Archive objects created afterward capture this Job
        ' as their SynchronizationContext and post their events here.
        SetSynchronizationContext(Me)
    End Sub

    Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
        ' Queued, not run inline, so handlers run on the dispatcher thread in the order they were
        ' posted.
        Queue.Add(Sub() d(state))
    End Sub

    Private Sub Serve()
        Do
            Dim Context As HttpListenerContext
            Try
                ' Closing the listener in Dispose makes GetContext throw, which ends this loop.
                Context = Listener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try
            ' Each request gets its own thread, so a slow answer does not hold up other requests.
            Dim Answer As New Thread(Sub()
                                         Try
                                             Dim Body As Byte() = Nothing
                                             If Files.TryGetValue(Context.Request.Url.AbsolutePath, Body) Then
                                                 Context.Response.ContentLength64 = Body.Length
                                                 ' Body goes out in 4096-byte chunks after its length
                                                 ' is set; 10000 bytes go as 4096, 4096 and 1808.
                                                 For i As Integer = 0 To Body.Length - 1 Step 4096
                                                     Context.Response.OutputStream.Write(Body, i, Math.Min(4096, Body.Length - i))
                                                     If Slow Then Thread.Sleep(5)
                                                 Next
                                             Else
                                                 Context.Response.StatusCode = 404
                                             End If
                                             Context.Response.Close()
                                         Catch ex As Exception
                                         End Try
                                     End Sub) With {.IsBackground = True}
            Answer.Start()
        Loop
    End Sub

    ''' <summary>config.xml сервера, ссылки на пакеты ведут на этот же сервер</summary>
    Public Function ConfigXml() As XElement
        ' The enable values mix "True", "1" and "0"; text_eng, texture_eng and full_rus carry no
        ' version.
        Return <config game_version="1.0.0.0">
                   <app version="1.0.0" url=<%= URL & "WuppoRUS.exe" %>/>
                   <text_rus version="2" url=<%= URL & "text_rus.zip" %> enable="True"/>
                   <text_eng url=<%= URL & "text_eng.zip" %> enable="1"/>
                   <texture_rus version="3" url=<%= URL & "texture_rus.zip" %> enable="True"/>
                   <texture_eng url=<%= URL & "texture_eng.zip" %> enable="0"/>
                   <full_rus url=<%= URL & "full_rus.zip" %>/>
                   <message>Проверка связи</message>
               </config>
    End Function

    ''' <summary>
    ''' Serves Xml as config.xml, points the program at it, chooses the game folder and loads the
    ''' config as StartWindow does; returns once ConfigLoadComplite or ConfigLoadError came.
    ''' </summary>
    Public Function LoadConfig(Xml As XElement) As Config
        Files("/config.xml") = Encoding.UTF8.GetBytes(Xml.ToString())
        Environment.SetEnvironmentVariable("WUPPORUS_CONFIG_URL", URL & "config.xml")
        Dim C As New Config With {.GamePath = Game}
        AddHandler C.ConfigLoadComplite, Sub() Log.Add("ConfigLoadComplite")
        AddHandler C.ConfigLoadError, Sub(Message) Log.Add("ConfigLoadError " & Message)
        C.AnalizeConfig()
        ' "Config" matches both ConfigLoadComplite and ConfigLoadError.
        WaitFor("Config")
        Return C
    End Function

    ''' <summary>Engine for the loaded config, as StartWindow builds it, with its events logged</summary>
    Public Function Install(C As Config) As Engine
        Dim E As New Engine(C)
        AddHandler E.SetupStep, Sub(Value) Log.Add("SetupStep " & Value)
        ' Only the name and file of SetupInfo are logged; the third argument is dropped.
        AddHandler E.SetupInfo, Sub(Name, File, Math) Log.Add("SetupInfo " & Name & " " & File)
        AddHandler E.SetupComplite, Sub() Log.Add("SetupComplite")
        AddHandler E.SetupError, Sub(Info, Message) Log.Add("SetupError " & Info)
        Return E
    End Function

    ''' <summary>Takes the logged events in order until one starts with Text</summary>
    Public Sub WaitFor(Text As String)
        Dim Item As String = Nothing
        Do
            ' Waits up to 30 seconds for each event; the message lists everything seen so far.
            Assert.True(Log.TryTake(Item, 30000), "Нет события " & Text & ": " & String.Join("; ", Seen))
            Seen.Add(Item)
            Assert.False(Item.StartsWith("Exception"), Item) ' в программе это падение окна
        Loop Until Item.StartsWith(Text)
    End Sub

    ''' <summary>
    ''' Each entry holds its own name as text, e.g. "dialogue/ru.txt".
    ''' </summary>
    Public Shared Function Zip(ParamArray Names As String()) As Byte()
        Using Stream As New MemoryStream
            Using Archive As New ZipArchive(Stream, ZipArchiveMode.Create)
                For Each Name As String In Names
                    Using Writer As New StreamWriter(Archive.CreateEntry(Name).Open())
                        Writer.Write(Name)
                    End Using
                Next
            End Using
            ' The inner Using has closed the archive, so the zip's directory is written before the
            ' bytes are copied.
            Return Stream.ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SetSynchronizationContext(Before)
        Listener.Close()
        Environment.SetEnvironmentVariable("WUPPORUS_CONFIG_URL", Nothing)
        ' Choosing GamePath writes directory.txt beside the program, so it is removed here too.
        File.Delete(Path.Combine(AppDirectory, "directory.txt"))
        Directory.Delete(Game, True)
    End Sub
End Class
