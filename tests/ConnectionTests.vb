''' <summary>
''' Checks the connection life cycle. ConnectionOpen is raised for each accepted socket, and
''' ConnectionClose just once per connection, with its ID and address. ServerStop closes what
''' remains, and a connection is closed when the pool is full or it gets ID 0.
''' </summary>
Public Class ConnectionTests
   <Fact>
   Public Sub TerminalsGetTheirIDsAndAreClosedOnce()
      Using oTest As New TestServer
         ' Concurrent queues, as the handlers may run on server threads while the test reads the
         ' queues.
         Dim arrOpened As New Concurrent.ConcurrentQueue(Of String), arrClosed As New Concurrent.ConcurrentQueue(Of String)
         AddHandler oTest.Server.ConnectionOpen, Sub(sAddress As String, ByRef lConnectionID As Long) arrOpened.Enqueue(sAddress)
         AddHandler oTest.Server.ConnectionClose, Sub(sAddress As String, lConnectionID As Long) arrClosed.Enqueue(lConnectionID & " " & sAddress)
         Dim oFirst As Terminal = oTest.Connect(1)
         Dim oSecond As Terminal = oTest.Connect(2)
         Dim sFirst As String = "127.0.0.1:" & oFirst.Port, sSecond As String = "127.0.0.1:" & oSecond.Port
         Assert.Equal({sFirst, sSecond}, arrOpened)
         ' LogWriter puts the connection ID in parentheses before the kind, so this line belongs
         ' to connection 2.
         Assert.Contains("(2) Write: ConnectionOpen " & sSecond, oTest.Log)

         oFirst.Socket.Close()
         TestServer.WaitFor(Function() Not oTest.Server.IsConnection(1))
         ' Gives a second ConnectionClose time to show up before checking that there was just one.
         Threading.Thread.Sleep(200)
         Assert.Equal({"1 " & sFirst}, arrClosed)
         Assert.True(oTest.Server.IsConnection(2))

         oTest.Server.ServerStop()
         Assert.True(oSecond.Closed())
         Assert.Equal({"1 " & sFirst, "2 " & sSecond}, arrClosed)
      End Using
   End Sub

   <Fact>
   Public Sub FullPoolAndMissingIDCloseTheConnection()
      Using oTest As New TestServer("<MaxClientCount>1</MaxClientCount>")
         Dim oFirst As Terminal = oTest.Connect(1)
         Assert.True(New Terminal(oTest.Port).Closed())
         Assert.Contains("Client pool full(1)", oTest.Log)
         Assert.Contains("ThreadListenPoolFull=1", oTest.Stats)

         oFirst.Socket.Close()
         TestServer.WaitFor(Function() Not oTest.Server.IsConnection(1))
         ' With NextID 0 the new connection gets ID 0, which the asserts below show the server
         ' refuses as unassigned.
         oTest.NextID = 0
         Assert.True(New Terminal(oTest.Port).Closed())
         Assert.Contains("Client ConnectionID not assigned", oTest.Log)
         Assert.Contains("ThreadListenNoConnectionID=1", oTest.Stats)

         'MaxClientCount 0 takes any number, and the poll loop still waits in select
         oTest.NextID = 3
         oTest.Server.Settings.Write("MaxClientCount", 0)
         oTest.Connect(3)
         Threading.Thread.Sleep(200)
         Assert.DoesNotContain("APIPollDelay", oTest.Log)
      End Using
   End Sub
End Class
