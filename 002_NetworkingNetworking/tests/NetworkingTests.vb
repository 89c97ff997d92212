''' <summary>
''' Tests a TCP Server and Client on loopback with xUnit. ServerTests share one ServerFixture, whose
''' Server and two Peers (client numbers 1 and 2) last across all its tests in no fixed order, so
''' tests compare counts before and after rather than checking absolute values. Messages are handled
''' on other threads, so tests poll with WaitUntil before asserting on what arrives, and Known waits
''' until the server lists a client before a test uses it. ClientTests avoid the shared server by
''' opening their own IPv6 listener.
''' </summary>
Module Wait
    ''' <summary>
    '''     Polls until the condition holds or ten seconds pass, and returns the condition.
    ''' </summary>
    Public Function WaitUntil(ByVal condition As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Now.AddSeconds(10)
        Do Until condition() OrElse Now > deadline
            Threading.Thread.Sleep(20)
        Loop
        ' Checking once more after the loop makes a timeout return False while a success that came
        ' just at the deadline still returns True.
        Return condition()
    End Function
End Module

''' <summary>
'''     A Client connected to 127.0.0.1 with a number, keeping all the text it receives.
''' </summary>
Public Class Peer
    Public ReadOnly Cl As New Client()
    ''' <summary>
    ''' Appended to from the dataReceived handler and read by Text from the test thread, so both
    ''' sides lock it.
    ''' </summary>
    Private ReadOnly Received As New System.Text.StringBuilder()

    Public Sub New(ByVal ClientNumber As Integer)
        ' The handler is attached before connect, so data sent as soon as the connection opens is
        ' already collected.
        AddHandler Cl.dataReceived, Sub(szData As String)
                                        SyncLock Received
                                            Received.Append(szData)
                                        End SyncLock
                                    End Sub
        Cl.connect("127.0.0.1", ClientNumber)
    End Sub

    Public Function Text() As String
        SyncLock Received
            Return Received.ToString()
        End SyncLock
    End Function
End Class

''' <summary>
'''     MainWindow never stops its Server, and a second one cannot bind port 23, so the tests share one.
''' </summary>
Public Class ServerFixture
    Public ReadOnly Srv As New Server()
    ''' <summary>
    ''' Field initializers run in order, so the Server exists before either Peer connects.
    ''' </summary>
    Public ReadOnly Peer1 As New Peer(1)
    Public ReadOnly Peer2 As New Peer(2)
End Class

Public Class ServerTests
    Implements IClassFixture(Of ServerFixture)
    Private ReadOnly F As ServerFixture

    Public Sub New(ByVal fixture As ServerFixture)
        F = fixture
    End Sub

    Private Function Find(ByVal ClientNumber As Integer) As ConnectedClient
        ' Returns Nothing when no listed client has that number.
        Return F.Srv.clients.Find(Function(c) c.ClientNumber = ClientNumber)
    End Function

    Private Function Known(ByVal ClientNumber As Integer) As ConnectedClient
        ' Fails the test if the server has not listed the number within the ten-second limit.
        Assert.True(WaitUntil(Function() Find(ClientNumber) IsNot Nothing))
        Return Find(ClientNumber)
    End Function

    <Fact>
    Public Sub ConnectGivesTheClientItsNumber()
        Assert.Equal(1, Known(1).ClientNumber)
        Assert.Equal(2, Known(2).ClientNumber)
    End Sub

    <Fact>
    Public Sub SendCommandSendsImageThenDisplayImageToThatClientAndCountsIt()
        Dim client1 As ConnectedClient = Known(1)
        Known(2)
        ' The count may already be nonzero from other tests on the shared server.
        Dim before As Integer = client1.ImageCount
        Dim image As New String("A"c, 300)
        F.Srv.SendCommand(1, Server.Commands.sendimage, image)
        Assert.True(WaitUntil(Function() F.Peer1.Text.Contains("IMAGE|" & image & vbCrLf & "DISPLAYIMAGE|" & vbCrLf)))
        Assert.Equal(before + 1, client1.ImageCount)
        ' Client 2 must not see the payload, showing that the command went only to client 1.
        Assert.DoesNotContain(image, F.Peer2.Text)
    End Sub

    <Fact>
    Public Sub BackgroundImageEndedGoesOnToTheNextClientUnlessImagesAreStopped()
        Known(1)
        Known(2)
        F.Srv.StopImages = True
        F.Peer1.Cl.sendMessage("BACKGROUNDIMAGEENDED|stopped")
        ' IMAGEENDED clears StopImages, which the next wait relies on.
        F.Peer1.Cl.sendMessage("IMAGEENDED|")
        Assert.True(WaitUntil(Function() Not F.Srv.StopImages))
        ' With the keyword, this message and its carriage return fill one read of 255 bytes,
        ' and its line feed comes in the next read.
        Dim image As New String("C"c, 233)
        F.Peer1.Cl.sendMessage("BACKGROUNDIMAGEENDED|" & image)
        ' The payload goes on from client 1 to client 2, framed as BACKGROUNDIMAGE then
        ' DISPLAYIMAGE.
        Assert.True(WaitUntil(Function() F.Peer2.Text.Contains("BACKGROUNDIMAGE|" & image & vbCrLf & "DISPLAYIMAGE|" & vbCrLf)))
        Assert.DoesNotContain("stopped", F.Peer2.Text)
    End Sub

    <Fact>
    Public Sub EndedImagesBringTheCountDownAndImageEndedClearsStopImages()
        Dim client2 As ConnectedClient = Known(2)
        Dim before As Integer = client2.ImageCount
        F.Srv.StopImages = True
        F.Peer2.Cl.sendMessage("BACKGROUNDIMAGEFINAL|")
        Assert.True(WaitUntil(Function() client2.ImageCount = before - 1))
        ' BACKGROUNDIMAGEFINAL lowers the count but leaves StopImages set, unlike IMAGEENDED.
        Assert.True(F.Srv.StopImages)
        F.Peer2.Cl.sendMessage("IMAGEENDED|")
        Assert.True(WaitUntil(Function() client2.ImageCount = before - 2))
        Assert.False(F.Srv.StopImages)
    End Sub

    <Fact>
    Public Sub DisconnectTakesTheClientOutOfClients()
        ' A separate peer is used, so removing it leaves clients 1 and 2 for the other tests.
        Dim peer3 As New Peer(3)
        Known(3)
        peer3.Cl.sendMessage("DISCONNECT|")
        Assert.True(WaitUntil(Function() Find(3) Is Nothing))
    End Sub
End Class

''' <summary>
'''     The shared Server holds port 23 on every IPv4 address, so these tests use IPv6 loopback.
''' </summary>
Public Class ClientTests
    <Fact>
    Public Sub ConnectReturnsFalseWhereNothingListens()
        Assert.False(New Client().connect("::1", 1))
    End Sub

    <Fact>
    Public Sub ClientIsNoLongerConnectedOnceTheServerClosesItsEnd()
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.IPv6Loopback, 23)
        listener.Start()
        Try
            Dim cl As New Client()
            ' Succeeds against the listener on port 23 even with client number 0.
            Assert.True(cl.connect("::1", 0))
            ' The server side accepts and closes at once, so the client should notice the closed
            ' connection.
            listener.AcceptTcpClient().Close()
            Assert.True(WaitUntil(Function() Not cl.isConnected))
        Finally
            ' Stopping the listener in Finally frees IPv6 port 23 even when an assertion fails.
            listener.Stop()
        End Try
    End Sub
End Class
