Public Class Client
    Private objClient As System.Net.Sockets.TcpClient
    Private objStream As System.Net.Sockets.NetworkStream
    Private Const BYTES_TO_READ As Integer = 255
    ''' <summary>
    ''' VB arrays are declared by upper bound, so this holds 256 bytes while each read asks for 255.
    ''' </summary>
    Private byReadBuffer(BYTES_TO_READ) As Byte
    Private bConnected As Boolean = False
    Public Event dataReceived(ByVal szData As String)
    Public Event exErr(ByVal szErr As String)
    Public Event ErrorEncountered(ByVal Ex As Exception)
    Public Function isConnected()
        Return bConnected
    End Function
    Dim _ClientNumber As Integer
    ''' <summary>
    '''     Creates a new instance of the Client Object. 
    ''' </summary>
    ''' <param name="client">Previously opened TcpClient to bind to. It is expected that you
    ''' already called AcceptTcpClient() and stored the result. </param>
    ''' <seealso>A previously connected TcpClient to bind to. You can get
    ''' this instance by invoking AcceptTcpClient() from an instance of
    ''' TcpListener. </seealso>
    Sub New(ByVal client As System.Net.Sockets.TcpClient)
        MyBase.New()
        objClient = client
        _ClientNumber = 0
    End Sub
    Sub New()

    End Sub
    Dim _IP As String
    Public Function connect(ByVal szIP As String, ByVal ClientNumber As Integer) As Boolean
        ' Connect to a server at the indicated IP 
        ' and port 23. 
        Try
            'The port is hardwired here.
            _ClientNumber = ClientNumber
            _IP = szIP
            objClient = New System.Net.Sockets.TcpClient(_IP, 23)
            bConnected = True
            ' Get the network stream for reading data. 
            Try
                ' The first read is started before the CONNECT line is sent, so a reply to it is
                ' raised through dataReceived.
                objClient.GetStream().BeginRead(byReadBuffer, 0, BYTES_TO_READ, AddressOf doRead, Nothing)
            Catch ex As Exception
                HandleError(ex)
                bConnected = False
            End Try


            'tell server who this Is...
            'Go to sleep so that server can set Up the design, And Then send back to this client which design to connect to.
            Try
                If _ClientNumber <> 0 Then
                    ' This sleep runs on the caller's thread, so connect blocks for three seconds
                    ' before returning. It is skipped when the number is 0.
                    Threading.Thread.Sleep(3000)
                    ' The server sees one line such as "CONNECT|7" for client number 7.
                    sendMessage("CONNECT|" & _ClientNumber)
                End If
            Catch ex As Exception
                HandleError(ex)
            End Try

            ' This is False if starting the first read failed, even though the socket had
            ' connected.
            Return bConnected
        Catch ex As Exception
            HandleError(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    '''     Looks for any error conditions like the 
    '''     network connection being closed and raises
    '''     The ErrorEncountered event.
    ''' </summary>
    ''' <param name="ex"></param>
    ''' <remarks></remarks>
    Private Sub HandleError(ByVal ex As Exception)
        RaiseEvent ErrorEncountered(ex)
        ' The event is raised first, and the flag is cleared only if there is no socket or it
        ' reports it is disconnected.
        If objClient Is Nothing OrElse objClient.Connected = False Then
            bConnected = False
        End If
    End Sub
    Private Sub doRead(ByVal ar As System.IAsyncResult)
        Dim intBytesRead As Integer

        Try
            intBytesRead = objClient.GetStream().EndRead(ar)
        Catch ex As Exception
            HandleError(ex)
        End Try
        If intBytesRead > 0 Then
            Dim szData As String
            ' Each chunk is raised as it arrives. It may hold part of a line or several lines,
            ' because no splitting is done on this side.
            szData = System.Text.Encoding.UTF8.GetString(byReadBuffer, 0, intBytesRead)
            RaiseEvent dataReceived(szData)
        Else
            ' A read of 0 bytes means that the server has closed its end: reading stops.
            objClient.Close()
            bConnected = False
            Exit Sub
        End If
        Try
            objClient.GetStream().BeginRead(byReadBuffer, 0, BYTES_TO_READ, AddressOf doRead, Nothing)
        Catch ex As Exception
            HandleError(ex)
        End Try
    End Sub

    Public Sub sendMessage(ByVal SzMsg As String)
        Try
            ' The writer is not disposed, since disposing a StreamWriter closes the network stream
            ' it wraps.
            Dim sw As New System.IO.StreamWriter(objClient.GetStream())
            ' vbNewLine ends every message, which is what the receiving side splits on.
            sw.Write(SzMsg & vbNewLine)
            sw.Flush()
        Catch ex As Exception
            HandleError(ex)
        End Try
    End Sub


    Public Property ClientNumber() As Integer
        Set(ByVal value As Integer)
            _ClientNumber = value
        End Set
        Get
            Return _ClientNumber
        End Get
    End Property
End Class

Public Class ConnectedClient
    Private mClient As System.Net.Sockets.TcpClient
    Private mImageCount As Integer = 0

    Public Event ErrorEncountered(ByVal Ex As Exception)
    Private mClientNumber As Integer
    Private readThread As System.Threading.Thread
    Private Const MESSAGE_DELIMITER As String = vbNewLine
    Public Event dataReceived(ByVal sender As ConnectedClient, ByVal message As String)

    Public Sub New(ByVal client As System.Net.Sockets.TcpClient)
        MyBase.New()

        Try
            mClient = client

            ' A background thread does not keep the process alive after the main threads exit.
            readThread = New System.Threading.Thread(AddressOf doRead)
            readThread.IsBackground = True
            readThread.Start()
        Catch ex As Exception
            RaiseEvent ErrorEncountered(ex)
        End Try
    End Sub
    Public Property ImageCount() As Integer
        Set(ByVal value As Integer)
            mImageCount = value
        End Set
        Get
            Return mImageCount
        End Get
    End Property
    Public Property ClientNumber() As Integer
        Set(ByVal value As Integer)
            mClientNumber = value
        End Set
        Get
            Return mClientNumber
        End Get
    End Property
    Private Sub doRead()
        Dim intReceived As Integer
        Dim byReadBuff(255) As Byte
        Dim sbMessage As New System.Text.StringBuilder()

        While (True)
            Try
                intReceived = mClient.GetStream().Read(byReadBuff, 0, 255)
                If intReceived > 0 Then
                    Dim szData As String

                    ' The buffered text goes before the chunk, so that a delimiter split between
                    ' two reads is still found.
                    szData = sbMessage.ToString() & System.Text.Encoding.UTF8.GetString(byReadBuff, 0, intReceived)
                    sbMessage = New System.Text.StringBuilder()
                    ' The text before the first delimiter is the first whole message.
                    ' Inner parts are raised as whole messages, and the last part, which may be
                    ' empty, is kept as the start of the next message.
                    If szData.IndexOf(MESSAGE_DELIMITER) > -1 Then
                        Dim arMsgParts() As String

                        arMsgParts = szData.Split(New String() {MESSAGE_DELIMITER}, StringSplitOptions.None)
                        sbMessage.Append(arMsgParts(0))
                        RaiseEvent dataReceived(Me, sbMessage.ToString())
                        sbMessage = New System.Text.StringBuilder()
                        ' With exactly two parts there are no inner messages, so only the tail is
                        ' buffered.
                        If arMsgParts.Length = 2 Then
                            sbMessage.Append(arMsgParts(1))
                        Else
                            For i As Integer = 1 To arMsgParts.GetUpperBound(0) - 1
                                RaiseEvent dataReceived(Me, arMsgParts(i))
                            Next
                            sbMessage.Append(arMsgParts(arMsgParts.GetUpperBound(0)))
                        End If


                    Else

                        sbMessage.Append(szData)
                    End If
                Else
                    ' A read of 0 bytes means that the client has closed its end.
                    Exit While
                End If
            Catch ex As Exception
                RaiseEvent ErrorEncountered(ex)
                If mClient.Connected = False Then
                    Exit While
                End If
            End Try
        End While
    End Sub
    Public Sub SendMessage(ByVal msg As String)
        Try
            ' This serializes concurrent senders so that their writes do not interleave on the
            ' shared stream.
            SyncLock mClient.GetStream()
                Dim oWriter As New System.IO.StreamWriter(mClient.GetStream)
                ' No delimiter is appended here, so callers must end each message themselves.
                oWriter.Write(msg)
                oWriter.Flush()
            End SyncLock
        Catch ex As Exception
            RaiseEvent ErrorEncountered(ex)
        End Try
    End Sub

    Private Sub ConnectedClient_dataReceived(ByVal sender As ConnectedClient, ByVal message As String) Handles Me.dataReceived

    End Sub
End Class

Public Class Server
    Private objListener As System.Net.Sockets.TcpListener
    Private listenThread As System.Threading.Thread
    Private mClients As New List(Of ConnectedClient)
    Private mStopImages As Boolean = False
    Public Event ErrorEncountered(ByVal Ex As Exception)

    Public Enum Commands
        sendimage
        sendbackgroundimage
    End Enum

    ''' <summary>
    '''     Starts listening on port 23 of every address, the port that Client.connect hardwires.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        objListener = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, 23)
        objListener.Start()
        ' A background thread does not keep the process alive after the window closes.
        listenThread = New System.Threading.Thread(AddressOf doListen)
        listenThread.IsBackground = True
        listenThread.Start()
    End Sub

    ''' <summary>
    '''     A copy of the connected clients, so that it can be read while clients come and go.
    ''' </summary>
    Public ReadOnly Property clients() As List(Of ConnectedClient)
        Get
            SyncLock mClients
                Return New List(Of ConnectedClient)(mClients)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    '''     While True, background images that reach the edge of a screen are not passed on.
    ''' </summary>
    Public Property StopImages() As Boolean
        Set(ByVal value As Boolean)
            mStopImages = value
        End Set
        Get
            Return mStopImages
        End Get
    End Property

    Private Sub doListen()
        While (True)
            Try
                Dim client As New ConnectedClient(objListener.AcceptTcpClient())
                AddHandler client.dataReceived, AddressOf messageReceived
                AddHandler client.ErrorEncountered, AddressOf HandleError
                SyncLock mClients
                    mClients.Add(client)
                End SyncLock
            Catch ex As Exception
                HandleError(ex)
            End Try
        End While
    End Sub

    Private Sub HandleError(ByVal ex As Exception)
        RaiseEvent ErrorEncountered(ex)
    End Sub

    Private Sub messageReceived(ByVal sender As ConnectedClient, ByVal message As String)
        Try
            Dim Params() As String = message.Split("|"c)
            Select Case Params(0)
                Case "CONNECT"
                    sender.ClientNumber = Params(1)
                Case "DISCONNECT"
                    SyncLock mClients
                        mClients.Remove(sender)
                    End SyncLock
                Case "IMAGEENDED"
                    SyncLock mClients
                        sender.ImageCount -= 1
                    End SyncLock
                    mStopImages = False
                Case "BACKGROUNDIMAGEFINAL"
                    SyncLock mClients
                        sender.ImageCount -= 1
                    End SyncLock
                Case "BACKGROUNDIMAGEENDED"
                    ' The image goes on to the next client, if there is one.
                    If Not mStopImages Then
                        SendCommand(sender.ClientNumber + 1, Commands.sendbackgroundimage, Params(1))
                    End If
            End Select
        Catch ex As Exception
            HandleError(ex)
        End Try
    End Sub

    ''' <summary>
    '''     Sends an image to the client with that number, then tells it to display one.
    ''' </summary>
    Public Sub SendCommand(ByVal ClientNumber As Integer, ByVal Command As Commands, ByVal Data As String)
        Try
            Dim target As ConnectedClient = Nothing
            SyncLock mClients
                target = mClients.Find(Function(c) c.ClientNumber = ClientNumber)
                If target Is Nothing Then Exit Sub
                target.ImageCount += 1
            End SyncLock
            If Command = Commands.sendimage Then
                target.SendMessage("IMAGE|" & Data & vbNewLine)
            Else
                target.SendMessage("BACKGROUNDIMAGE|" & Data & vbNewLine)
            End If
            target.SendMessage("DISPLAYIMAGE|" & vbNewLine)
        Catch ex As Exception
            HandleError(ex)
        End Try
    End Sub
End Class
