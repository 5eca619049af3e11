''' <summary>
''' Plays terminals against a test server and checks the frames that come back. It covers a command
''' answered by the host's handler, and a command forwarded to another connection with its answer
''' returned. It also checks that junk bytes before a header are dropped, that frames split across
''' sends or packed into one send are each answered once whole, and that a plain command is refused
''' with status 200 once encryption is required.
''' </summary>
Public Class CommandTests
   <Fact>
   Public Sub CommandIsAnsweredByTheHost()
      Using oTest As New TestServer
         Dim sReceived As String = ""
         AddHandler oTest.Server.CommandApplication, Sub(iApplicationType As Integer, lConnectionID As Long, ByRef oCommand As MTMSInterface.IMTMSCommand, ByRef oResponse As MTMSInterface.IMTMSResponse)
                                                        ' Records the arguments, so the test can check that
                                                        ' the connection ID, 1, comes from the socket and
                                                        ' not from the frame's Connection field, which is 0.
                                                        sReceived = iApplicationType & " " & lConnectionID & " " & oCommand.Command & " " & Text.Encoding.ASCII.GetString(oCommand.Data)
                                                        oResponse = New MTMSInterface.MTMSResponse(9, {120})
                                                     End Sub
         Dim oTerminal As Terminal = oTest.Connect(1)
         'Command 5 of application 7, data "abc"
         oTerminal.Socket.Send({2, 1, 0, 0, 0, 19, 0, 0, 0, 7, 0, 0, 0, 0, 0, 0, 0, 5, 0, 0, 0, 0, 97, 98, 99, 3})
         ' Length 17 is the 16 header bytes plus the one data byte 120. Application 7 and command
         ' 5 are copied from the command, and status 9 comes from the handler.
         Assert.Equal(New Byte() {2, 2, 0, 0, 0, 17, 0, 0, 0, 7, 0, 0, 0, 0, 0, 0, 0, 5, 0, 0, 0, 9, 120, 3}, oTerminal.ReceiveFrame())
         Assert.Equal("7 1 5 abc", sReceived)
         Assert.Contains("CommandReceive=1", oTest.Stats)
      End Using
   End Sub

   <Fact>
   Public Sub ForwardingSplitFramesBytesBeforeHeaderAndEncryptionRequired()
      Using oTest As New TestServer
         AddHandler oTest.Server.CommandApplication, Sub(iApplicationType As Integer, lConnectionID As Long, ByRef oCommand As MTMSInterface.IMTMSCommand, ByRef oResponse As MTMSInterface.IMTMSResponse) oResponse = New MTMSInterface.MTMSResponse(0, oCommand.Data)
         ' Forwards through Server.Command, so what the first terminal receives is what the second
         ' terminal sends back.
         AddHandler oTest.Server.CommandConnection, Sub(lConnection As Long, iApplicationType As Integer, ByRef oCommand As MTMSInterface.IMTMSCommand, ByRef oResponse As MTMSInterface.IMTMSResponse) oResponse = oTest.Server.Command(lConnection, iApplicationType, oCommand)
         Dim oFirst As Terminal = oTest.Connect(1), oSecond As Terminal = oTest.Connect(2)

         'Forwarded to the second terminal, whose answer comes back
         oFirst.Send(ManCommand.ePacketType.Command, 5, "abc", 2)
         Dim oForwarded As ManCommand = oSecond.Receive()
         Assert.Equal({ManCommand.ePacketType.Command, 5}, {oForwarded.PacketType, oForwarded.Command})
         oSecond.Send(ManCommand.ePacketType.Response, 5, "from two")
         Assert.Equal("from two", Text.Encoding.ASCII.GetString(oFirst.Receive().Data))

         'Bytes before the header are dropped, a frame in two pieces is answered when whole
         oFirst.Socket.Send({120, 121})
         oFirst.Send(ManCommand.ePacketType.Command, 5, "after junk")
         Assert.Equal("after junk", Text.Encoding.ASCII.GetString(oFirst.Receive().Data))
         ' The dropped bytes are logged in hex, 121 showing as 79, and the stats count 2 of them.
         Assert.Contains("Receive Byte before header 79", oTest.Log)
         Assert.Contains("RemoveReceivedBytes=2", oTest.Stats)
         Dim arrFrame() As Byte = New ManCommand With {.PacketType = ManCommand.ePacketType.Command, .Data = {65}}.PacketGet
         ' The first 10 bytes hold the 6-byte header and only 4 of the 18 bytes after it, so no
         ' answer may come until the rest arrives.
         oFirst.Socket.Send(arrFrame.Take(10).ToArray)
         Threading.Thread.Sleep(200)
         oFirst.Socket.Send(arrFrame.Skip(10).ToArray)
         Assert.Equal({65}, oFirst.Receive().Data)
         'Two frames in one send are both answered
         oFirst.Socket.Send(arrFrame.Concat(arrFrame).ToArray)
         Assert.Equal({65}, oFirst.Receive().Data)
         Assert.Equal({65}, oFirst.Receive().Data)

         oTest.Server.Settings.Write("EncryptionRequired", True)
         oTest.Server.Settings.Write("MTMSID", 4711)
         oFirst.Send(ManCommand.ePacketType.Command, 5, "abc")
         Dim oRefused As ManCommand = oFirst.Receive()
         Assert.Equal(200, oRefused.Status)
         ' The refusal carries MTMSID 4711 as 4 big-endian bytes: 18 × 256 + 103.
         Assert.Equal({0, 0, 18, 103}, oRefused.Data)
         Assert.Contains("EncryptionRequired=1", oTest.Stats)
      End Using
   End Sub
End Class
