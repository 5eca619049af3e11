''' <summary>
''' Drives Server.Command from the host side while the test plays the terminal. The terminal
''' receives the command and its answer comes back. An unknown connection gives Nothing and a failed
''' call gives Status -1. With short timeouts, a silent terminal fails the wait and link control
''' from the terminal keeps it going. Link control also goes to the terminal while a slow handler
''' runs, and an idle terminal is closed.
''' </summary>
Public Class HostCommandTests
   Private Shared Function SendCommand(ByVal oTest As TestServer, ByVal lConnectionID As Long) As Task(Of MTMSInterface.IMTMSResponse)
      ' Command blocks until the answer or a timeout, so it runs on a task while the test answers
      ' as the terminal.
      Return Task.Run(Function() oTest.Server.Command(lConnectionID, 7, New MTMSInterface.MTMSCommand(9, Text.Encoding.ASCII.GetBytes("hi"))))
   End Function

   <Fact>
   Public Sub CommandReturnsTheTerminalsAnswer()
      Using oTest As New TestServer
         AddHandler oTest.Server.CommandApplication, Sub(iApplicationType As Integer, lConnectionID As Long, ByRef oReceived As MTMSInterface.IMTMSCommand, ByRef oResponse As MTMSInterface.IMTMSResponse) oResponse = New MTMSInterface.MTMSResponse(0, oReceived.Data)
         Dim oTerminal As Terminal = oTest.Connect(1)
         Dim oCommand As Task(Of MTMSInterface.IMTMSResponse) = SendCommand(oTest, 1)
         Dim oSent As ManCommand = oTerminal.Receive()
         Assert.Equal({ManCommand.ePacketType.Command, 7, 9}, {oSent.PacketType, oSent.ApplicationType, oSent.Command})
         Assert.Equal("hi", Text.Encoding.ASCII.GetString(oSent.Data))
         'The answer, with the terminal's own command behind it in the same send
         Dim arrOwn() As Byte = New ManCommand With {.PacketType = ManCommand.ePacketType.Command, .Data = {65}}.PacketGet
         ' The response and the next frame arrive in one send, so the response must be matched to
         ' the waiting call and the rest still handled as a command.
         oTerminal.Socket.Send(New ManCommand With {.PacketType = ManCommand.ePacketType.Response, .Command = 9, .Data = {111, 107}}.PacketGet.Concat(arrOwn).ToArray)
         Assert.Equal("ok", Text.Encoding.ASCII.GetString(oCommand.Result.Data))
         Assert.Equal({65}, oTerminal.Receive().Data)
         Assert.Null(SendCommand(oTest, 99).Result)
         Assert.False(oTest.Server.IsConnection(99))

         'A command that fails inside Command leaves the terminal's own commands answered
         Assert.Equal(-1, oTest.Server.Command(1, 7, Nothing).Status)
         oTerminal.Send(ManCommand.ePacketType.Command, 5, "mine")
         Assert.Equal("mine", Text.Encoding.ASCII.GetString(oTerminal.Receive().Data))
      End Using
   End Sub

   <Fact>
   Public Sub TimeoutsAndLinkControl()
      ' ClientTimeout is in milliseconds, as ThreadCheckTimeouts scales it by TicksPerMillisecond,
      ' and ConnectionTimeout is in minutes; ResponseTimeout 600 sets the wait used below.
      Using oTest As New TestServer("<ResponseTimeout>600</ResponseTimeout><CheckTimeouts>True</CheckTimeouts><ClientTimeout>100</ClientTimeout><ConnectionTimeout>60</ConnectionTimeout>")
         Dim oTerminal As Terminal = oTest.Connect(1)
         'No answer: the command fails, and the next one works
         Dim oCommand As Task(Of MTMSInterface.IMTMSResponse) = SendCommand(oTest, 1)
         oTerminal.Receive()
         Assert.Equal(-1, oCommand.Result.Status)
         Assert.Contains("Command: Receive Response Timeout", oTest.Log)
         oCommand = SendCommand(oTest, 1)
         oTerminal.Receive()
         oTerminal.Send(ManCommand.ePacketType.Response, 9, "late")
         Assert.Equal("late", Text.Encoding.ASCII.GetString(oCommand.Result.Data))

         'Link control from the terminal restarts the wait
         oCommand = SendCommand(oTest, 1)
         oTerminal.Receive()
         ' Each 400 ms gap stays under the 600 ms wait, but the 1600 ms in all is longer, so the
         ' answer only counts because each link control restarts the wait.
         For i As Integer = 1 To 3
            Threading.Thread.Sleep(400)
            oTerminal.Send(ManCommand.ePacketType.LinkControl, 0, "")
         Next
         Threading.Thread.Sleep(400)
         oTerminal.Send(ManCommand.ePacketType.Response, 9, "kept")
         Assert.Equal("kept", Text.Encoding.ASCII.GetString(oCommand.Result.Data))

         'Link control to the terminal while the host's handler runs past ClientTimeout
         AddHandler oTest.Server.CommandApplication, Sub(iApplicationType As Integer, lConnectionID As Long, ByRef oReceived As MTMSInterface.IMTMSCommand, ByRef oResponse As MTMSInterface.IMTMSResponse)
                                                        ' 2200 ms is far past ClientTimeout 100.
                                                        ' ThreadCheckTimeouts checks about once a second and
                                                        ' sends a link control each time the deadline has
                                                        ' passed.
                                                        Threading.Thread.Sleep(2200)
                                                        oResponse = New MTMSInterface.MTMSResponse(0, Nothing)
                                                     End Sub
         oTerminal.Send(ManCommand.ePacketType.Command, 5, "slow")
         Assert.Equal(ManCommand.ePacketType.LinkControl, oTerminal.Receive().PacketType)
         Dim oAnswer As ManCommand = oTerminal.Receive()
         ' How many link controls come before the response depends on the check timing, so any
         ' number of them are skipped.
         While oAnswer.PacketType = ManCommand.ePacketType.LinkControl
            oAnswer = oTerminal.Receive()
         End While
         Assert.Equal(ManCommand.ePacketType.Response, oAnswer.PacketType)

         'An idle terminal is closed
         oTest.Server.Settings.Write("ConnectionTimeout", 0)
         Assert.True(oTerminal.Closed())
         Assert.False(oTest.Server.IsConnection(1))
         TestServer.WaitFor(Function() oTest.Stats.Contains("CheckTimeoutsCleanDeadConnection=1"))
      End Using
   End Sub
End Class
