Imports System.Windows
Imports System.Windows.Input
Imports Networking.Networking
Class MainWindow

    Private Srv As Server
    Private WithEvents QTimer As New Timers.Timer
    Private FileQ As New Queue(Of String)
    Private BackupQ As New Queue(Of String)
    Private _watcher As System.IO.FileSystemWatcher
    Private Sub MainWindow_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.Key = Key.Q Then
            Me.Close()
        End If
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            WriteLog("Starting Server")
            Srv = New Server()
            AddHandler Srv.ErrorEncountered, AddressOf ErrorHandle
            SetupTimer()
            SetupWatcher()

        Catch ex As Exception
            ErrorHandle(ex)
        End Try
    End Sub

    Public Sub SetupTimer()
        Try
            AddHandler QTimer.Elapsed, AddressOf TimerTick
            ' Timer intervals are in milliseconds.
            QTimer.Interval = My.Settings.FileFetchTimer
            QTimer.Start()
        Catch ex As Exception
            ErrorHandle(ex)
        End Try
    End Sub

    Public Sub SetupWatcher()
        Try
            ' "default" in any letter case watches the folder that holds the application
            ' executable.
            If My.Settings.FilePath.ToLower = "default" Then
                _watcher = New IO.FileSystemWatcher(IO.Path.GetDirectoryName(Application.ResourceAssembly.Location))
            Else
                _watcher = New IO.FileSystemWatcher(My.Settings.FilePath)
            End If
            AddHandler _watcher.Created, AddressOf FileAdded
            _watcher.EnableRaisingEvents = True
            _watcher.Filter = My.Settings.FileFilter
        Catch ex As Exception
            ErrorHandle(ex)
        End Try
    End Sub

    Public Delegate Sub CallBackToUIThread(ByVal e As String)

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the work is posted to the UI
    ''' thread, where the labels can be set.
    ''' </summary>
    Public Sub TimerTick(sender As Object, e As EventArgs)
        'Asynchronously invokes the GUI function AddSnowFlake on the UI thread, allowing it to handle the GUI update
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, New CallBackToUIThread(AddressOf AddSnowFlake), Nothing)
    End Sub

    ''' <summary>
    ''' Watcher events also arrive off the UI thread. Posting the enqueue there means FileQ and
    ''' BackupQ are only touched on the UI thread, so they need no lock.
    ''' </summary>
    Public Sub FileAdded(sender As Object, e As IO.FileSystemEventArgs)
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, New CallBackToUIThread(AddressOf QSnowFlake), e.FullPath)
    End Sub

    Private Function ConvertImageFiletoString(ByVal ImageFilePath As String) As String 'Takes an image file and converts it to a base64 string
        Dim AsByteArray() As Byte = Nothing
        ' Returns Nothing for an empty path or any read failure, including files over
        ' Int32.MaxValue bytes. Base64 grows the data by a third, so a 300 KB image becomes a 400
        ' KB string.
        If String.IsNullOrEmpty(ImageFilePath) Then 'Checks if the filepath is valid
            Return Nothing
        Else
            Try
                'Use the object oriented features of vb.net itself to open and read the file
                Dim fileInf As IO.FileInfo = New IO.FileInfo(ImageFilePath)
                Dim fileLength As Long = fileInf.Length
                Dim fs As IO.FileStream
                fs = New IO.FileStream(ImageFilePath, IO.FileMode.Open, IO.FileAccess.Read)
                Dim br As IO.BinaryReader
                br = New IO.BinaryReader(fs)
                AsByteArray = br.ReadBytes(Convert.ToInt32(fileLength))
                fileInf = Nothing
                fileLength = 0
                fs.Close()
                fs.Dispose()
                br.Close()

                Return Convert.ToBase64String(AsByteArray)

            Catch ex As Exception
                ErrorHandle(ex)
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Each tick sends at most one image, in this order: a new file from FileQ, then the next
    ''' queued stock image, then a fresh reload of the stock directory.
    ''' </summary>
    Public Sub AddSnowFlake() 'Creates and sends a randomized snowflake to a random client
        Try
            Label3.Content = "Number of Connected Clients: " & Srv.clients.Count
            If Srv.clients.Count > 0 Then 'Don't bother processing everything if no clients are connected
                If FileQ.Count > 0 Then 'if the statement is a bit ugly, but I'm not sure of a better way to handle it
                    Srv.StopImages = True
                    Dim TotalImageCount As Integer = 0
                    For Each GuyWeCareAbout As ConnectedClient In Srv.clients 'Add up all the images being put into queue
                        TotalImageCount += GuyWeCareAbout.ImageCount
                    Next
                    If TotalImageCount > 0 Then 'Prevents sleeping if image sending was already empty
                        ' This runs on the UI thread, so the window does not respond for
                        ' BackgroundDelay milliseconds.
                        System.Threading.Thread.Sleep(My.Settings.BackgroundDelay)  'Pauses the application, allowing the network to empty its queue
                    End If
                    Dim pathToSend As String = FileQ.Peek
                    Dim imageToSend As String = ConvertImageFiletoString(pathToSend)
                    ' A file that is still being written or is locked can't be read yet: it stays
                    ' queued and is tried again on the next tick.
                    If imageToSend Is Nothing AndAlso IO.File.Exists(pathToSend) Then Exit Sub
                    FileQ.Dequeue()
                    Label2.Content = pathToSend
                    Srv.SendCommand(1, Server.Commands.sendimage, imageToSend) 'Send the image
                    ' Clearing the stock queue makes the next stock rotation start again from a
                    ' fresh directory listing.
                    BackupQ.Clear()
                    System.IO.File.Delete(pathToSend) 'Delete the image
                ElseIf BackupQ.Count > 0 Then 'No clients yet, but we've loaded a file from the stock directory
                    Dim pathToSend As String = BackupQ.Dequeue
                    Srv.SendCommand(1, Server.Commands.sendbackgroundimage, ConvertImageFiletoString(pathToSend)) 'Send the image
                    Label2.Content = pathToSend
                ElseIf My.Settings.StockImageDirectory <> "" Then 'We want to send something, but we don't have any clients yet, so load the stock images
                    ' With an empty or unreadable stock directory BackupQ stays empty, so Dequeue
                    ' throws and the tick ends in ErrorHandle.
                    PopulateBackupQ()
                    Dim pathToSend As String = BackupQ.Dequeue
                    Srv.SendCommand(1, Server.Commands.sendbackgroundimage, ConvertImageFiletoString(pathToSend)) 'Send the image
                    Label2.Content = pathToSend

                End If
            End If
        Catch ex As Exception
            ErrorHandle(ex)
        End Try
    End Sub


    Public Sub ErrorHandle(ByVal Ex As Exception) 'Handles an error
        WriteLog(Ex.Message)
    End Sub

    Public Sub WriteLog(ByVal msg As String) 'writes to log file
        If My.Settings.Log Then
            ' The relative file name resolves against the current working directory, and each call
            ' appends one "date time,message" line.
            My.Computer.FileSystem.WriteAllText("Log.csv", _
                                           DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToShortTimeString() & "," & msg & vbNewLine, True)
        End If
    End Sub

    Public Sub PopulateBackupQ() 'enqueues stock images
        Try
            Dim StockImages As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(My.Settings.StockImageDirectory, _
                                                                 FileIO.SearchOption.SearchTopLevelOnly, _
                                                                 My.Settings.FileFilter)

            For Each Stockimage As String In StockImages
                BackupQ.Enqueue(Stockimage)
            Next
        Catch ex As Exception
            ErrorHandle(ex)
        End Try
    End Sub

    Public Sub QSnowFlake(ByVal f As String) 'Enqueue the file path
        FileQ.Enqueue(f)
    End Sub

End Class
