Imports System.Threading
Imports System.Timers
Public Partial Class MainWindow
    Inherits System.Windows.Window

    Private Cl As New Networking.Networking.Client
    Private FileQ As New Queue(Of String)
    Private BackupQ As New Queue(Of String)
    Private CommandQ As New Queue(Of NetworkCommand)
    Private Shared ranNum As New Random
    Private CommandProcessor As New System.Timers.Timer
    Delegate Sub CallBackToUIThread(ByVal e As String)
    Private _IncomingData As String = Nothing

    ''' <summary>
    ''' Set the window position when the window is loading.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MainWindow_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
        Try
            ' Set the screen to a monitor number
            Me.WindowStartupLocation = Windows.WindowStartupLocation.Manual
            'Change the monitor setting to go full screen to selected screen
            Dim bounds As System.Drawing.Rectangle = System.Windows.Forms.Screen.AllScreens(My.Settings.MonitorNumber - 1).WorkingArea
            Me.Left = bounds.Left
            Me.Top = bounds.Top
            Me.Width = bounds.Width
            Me.Height = bounds.Height
            'Set screen to stay on top of the selected screen.
            Me.WindowStyle = Windows.WindowStyle.None
            Me.Topmost = True
            Me.ShowInTaskbar = False
            ' WPF only allows AllowsTransparency = True when WindowStyle is None, so WindowStyle
            ' must be set first.
            Me.AllowsTransparency = True
        Catch ex As Exception
            ErrorHandle(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Allow client to close with Q press for testing.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MainWindow_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        If e.Key = System.Windows.Input.Key.Q Then
            ' The server is told before the window closes.
            Cl.sendMessage("DISCONNECT|")
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Load the window.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            Me.WindowState = Windows.WindowState.Maximized
            WriteLog("Starting Client: " & My.Settings.ClientNumber)
            AddHandler CommandProcessor.Elapsed, AddressOf TimerTick
            ' Interval is in milliseconds.
            CommandProcessor.Interval = 5

            AddHandler Cl.ErrorEncountered, AddressOf ErrorHandle
            AddHandler Cl.dataReceived, AddressOf IncomingData
            ' One attempt is made here, before the timer starts, so no dispatches queue up behind
            ' it. Until a connection is made, ProcessCommands tries again on each tick.
            Cl.connect(My.Settings.ServerIPAddress, My.Settings.ClientNumber)
            CommandProcessor.Start()
        Catch ex As Exception
            ErrorHandle(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Put the data into buffer
    ''' </summary>
    ''' <param name="szData"></param>
    ''' <remarks></remarks>
    Public Sub IncomingData(szData As String)
        _IncomingData += szData
    End Sub

    Public Sub TimerTick(ByVal sender As Object, ByVal e As EventArgs)
        ' Elapsed runs on a thread-pool thread, so the work is marshalled to the UI thread, where
        ' cv and the queues are used. The delegate's string argument is passed as Nothing.
        Me.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Normal, New CallBackToUIThread(AddressOf ProcessCommands), Nothing)
    End Sub


    ''' <summary>
    ''' Take in the Data, rip it apart and add it to the Queu as a command.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MakeCommands()
        Try
            ' VB treats Nothing and "" as equal here, so an empty buffer is skipped as well.
            If Not _IncomingData = Nothing Then
                While _IncomingData.Contains(vbCrLf)
                    Dim Eol As Integer
                    Eol = _IncomingData.IndexOf(vbCrLf)
                    Dim ThisMessage As String = _IncomingData.Substring(0, Eol)
                    ' Remove drops the message plus its two-character vbCrLf. Example: for
                    ' "IMAGE|abc" & vbCrLf & "DIS", Eol is 9, ThisMessage is "IMAGE|abc", and
                    ' "DIS" stays buffered until the rest of its line arrives.
                    _IncomingData = _IncomingData.Remove(0, Eol + 2)
                    ' A line without "|" is dropped. A line with "|" but an unknown keyword is
                    ' still queued: its Command reads back as IMAGE (0) and its Parameter is
                    ' Nothing, so CreateImageFile returns String.Empty and no file is queued.
                    If ThisMessage.Contains("|") Then
                        Dim Params() As String = ThisMessage.Split("|"c)
                        Dim NewCommand As New NetworkCommand
                        Select Case Params(0).Trim
                            Case "IMAGE"
                                NewCommand.Command = NetworkCommand.CommandType.IMAGE
                                NewCommand.Parameter = Params(1)
                            Case "BACKGROUNDIMAGE"
                                NewCommand.Command = NetworkCommand.CommandType.BACKGROUNDIMAGE
                                NewCommand.Parameter = Params(1)
                            Case "DISPLAYIMAGE"
                                NewCommand.Command = NetworkCommand.CommandType.DISPLAYIMAGE
                        End Select
                        'Add the command
                        CommandQ.Enqueue(NewCommand)
                    End If
                End While
            End If
        Catch ex As Exception
            ErrorHandle(ex)
        End Try
    End Sub

    Public Sub ProcessCommands()
        Try
            ' The timer is stopped while a command is handled so ticks do not stack up dispatches,
            ' and it is restarted at the end. Only one command is handled per tick.
            CommandProcessor.Stop()
            If Cl.isConnected = False Then
                Cl.connect(My.Settings.ServerIPAddress, My.Settings.ClientNumber)
            End If
            'Get any new commands in the Network
            MakeCommands()
            If CommandQ.Count > 0 Then
                Dim currentcommand As NetworkCommand = CommandQ.Dequeue
                Select Case currentcommand.Command
                    Case NetworkCommand.CommandType.BACKGROUNDIMAGE
                        Dim filename As String = CreateImageFile(currentcommand.Parameter)
                        ' In VB, Nothing compares equal to String.Empty, so the Nothing returned
                        ' from the Catch block is also skipped here.
                        If filename <> String.Empty Then BackupQ.Enqueue(filename)
                    Case NetworkCommand.CommandType.DISPLAYIMAGE
                        If FileQ.Count > 0 Then
                            Dim filename As String = FileQ.Dequeue
                            ' Rotate marks a main image (True) or a background image (False).
                            ' SF_BottomReached and SF_TipReached use it to choose the reply.
                            AddSnowFlakeToForm(BuildSnowFlake(filename, True))
                            ' Showing a main image discards every pending background file.
                            ' Background files are shown only while no main image is waiting.
                            BackupQ.Clear()
                        ElseIf BackupQ.Count > 0 Then
                            Dim filename As String = BackupQ.Dequeue
                            AddSnowFlakeToForm(BuildSnowFlake(filename, False))
                        End If

                    Case NetworkCommand.CommandType.IMAGE
                        Dim filename As String = CreateImageFile(currentcommand.Parameter)
                        If filename <> String.Empty Then FileQ.Enqueue(filename)

                End Select

            End If
            CommandProcessor.Start()
        Catch ex As Exception
            ErrorHandle(ex)
        End Try
    End Sub

    Public Function BuildSnowFlake(ByVal File As String, ByVal Rotate As Boolean) As SnowFlake.Snowflakes.Snowflake
        Try
            Return New SnowFlake.Snowflakes.Snowflake(File, My.Settings.FallSpeed, My.Settings.RotateSpeed, My.Settings.ReverseFloat, Rotate)
        Catch ex As Exception
            ErrorHandle(ex)
            Return Nothing
        End Try
    End Function

    Public Sub ErrorHandle(ByVal Ex As Exception)
        WriteLog(Ex.Message)
    End Sub

    Public Sub AddSnowFlakeToForm(ByVal sf As SnowFlake.Snowflakes.Snowflake)
        Try
            If IsNothing(sf) = False Then
                AddHandler sf.BottomReached, AddressOf SF_BottomReached
                AddHandler sf.TipReached, AddressOf SF_TipReached
                AddHandler sf.ErrorEncountered, AddressOf ErrorHandle
                cv.Children.Add(sf)
            End If
        Catch ex As Exception
            ErrorHandle(ex)
        End Try
    End Sub

    Public Function CreateImageFile(ByVal imgData As String) As String
        Try
            Dim PathToAssembly As String = System.IO.Path.GetDirectoryName(System.Windows.Application.ResourceAssembly.Location)
            ' Next(999999) gives a name from 0 to 998 in the application folder.
            Dim FileName As String = PathToAssembly & "\" & ranNum.Next(999999) & ".png"
            If ConvertStringToImageFile(imgData, FileName) = True Then
                Return FileName
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            ErrorHandle(ex)
            Return Nothing
        End Try
    End Function

    Private Sub SF_BottomReached(ByVal sender As Object)
        Try
            ' sender is the Snowflake, reached through late binding, which needs Option Strict
            ' Off.
            If sender.Rotate Then
                Cl.sendMessage("IMAGEENDED|")
            Else
                Cl.sendMessage("BACKGROUNDIMAGEFINAL|")
            End If
            Me.cv.Children.Remove(sender)
            sender.RenderTransform = Nothing
            sender = Nothing
            GC.Collect()
        Catch ex As Exception
            ErrorHandle(ex)
        End Try
    End Sub

    Private Sub SF_TipReached(ByVal sender As Object)
        Try
            If sender.Rotate = False Then
                ' The background image's bytes are returned to the server as base64 on the same
                ' line as the keyword.
                Cl.sendMessage("BACKGROUNDIMAGEENDED|" & Convert.ToBase64String(sender.ImageData))
            End If
        Catch ex As Exception
            ErrorHandle(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This code takes a base64 string and writes it to an image file.
    ''' </summary>
    ''' <param name="ImageData">String to convert into image.</param>
    ''' <param name="FilePath">Path of the image to save.</param>
    ''' <returns>True or False, depending on if the image saves properly</returns>
    ''' <remarks>Tested.</remarks>
    Private Function ConvertStringToImageFile(ByVal ImageData As String, ByVal FilePath As String) As Boolean
        Try
            If IsNothing(ImageData) Then
                Return False
            End If
            Dim _BinaryData As Byte() = Convert.FromBase64String(ImageData)
            Dim fileStream As New System.IO.FileStream(FilePath, System.IO.FileMode.Create, System.IO.FileAccess.Write)

            Dim binaryWriter As New System.IO.BinaryWriter(fileStream)

            binaryWriter.Write(_BinaryData)
            binaryWriter.Flush()
            binaryWriter.Close()
            fileStream.Close()
            binaryWriter = Nothing
            fileStream.Dispose()
            Return True
        Catch ex As System.Exception
            WriteLog(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Method for logging, so that I can see if the program is running.
    ''' </summary>
    ''' <param name="msg">String to write to logfile.</param>
    ''' <remarks></remarks>
    Public Sub WriteLog(ByVal msg As String)
        If My.Settings.Log = True Then
            ' Log.csv is relative to the current directory. A comma inside msg starts a new
            ' column.
            My.Computer.FileSystem.WriteAllText("Log.csv", DateTime.Now.ToShortDateString & " " & DateTime.Now.ToShortTimeString & "," & msg & vbNewLine, True)
        End If
    End Sub


End Class


''' <summary>
''' Holds one parsed network line: the keyword and, for IMAGE and BACKGROUNDIMAGE, the base64 image
''' text.
''' </summary>
Friend Class NetworkCommand
    ''' <summary>
    ''' Both fields are Object. An unset _Command reads back through Command as 0, which is IMAGE.
    ''' </summary>
    Private _Command As Object
    Private _Parameter As Object

    Public Enum CommandType
        IMAGE = 0   'This is the main image from the queue
        BACKGROUNDIMAGE = 1 'This command will be broadcast down when the client shows an background image with motion.
        DISPLAYIMAGE = 2
    End Enum

    Public Property Command() As CommandType
        Get
            Return _Command
        End Get
        Set(ByVal value As CommandType)
            _Command = value
        End Set
    End Property

    Public Property Parameter() As String
        Get
            Return _Parameter
        End Get
        Set(ByVal value As String)
            _Parameter = value
        End Set
    End Property

End Class
