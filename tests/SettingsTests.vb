''' <summary>
''' Checks how server settings are read from an XML node, how they are read and written by name, and
''' what the server reports in its log and stats. The first test drives a bare server object through
''' ReadXML and the Read and Write calls, including rejected names and values. The second starts a
''' TestServer, sends one command over a Terminal, and then reads the special names shortname,
''' running and stats. It also checks a frame logged in hex and how shortname changes when
''' applicationid is rewritten.
''' </summary>
Public Class SettingsTests
   <Fact>
   Public Sub SettingsNodeIsReadIntoTheServer()
      Dim oServer As New Server.TCP
      Dim oXML As New Xml.XmlDocument
      ' The test expects a ThreadPool of -3 to read back as 0.
      oXML.LoadXml("<ServerTCP><ServerPort>7777</ServerPort><MaxClientCount>5</MaxClientCount><ThreadPool>-3</ThreadPool><DebugMode>True</DebugMode></ServerTCP>")
      Assert.True(oServer.Settings.ReadXML(oXML.DocumentElement))
      ' Names are matched regardless of case, so "serverport" finds ServerPort.
      Assert.Equal(Of Object)(7777, oServer.Settings.Read("serverport"))
      Assert.Equal(Of Object)(5, oServer.Settings.Read("MaxClientCount"))
      Assert.Equal(Of Object)(0, oServer.Settings.Read("ThreadPool"))
      Assert.EndsWith(" (DebugMode)", oServer.Name)
      Assert.Contains("ConnectionTimeout", oServer.Settings.List)
      Assert.Null(oServer.Settings.Read("NoSuch"))
      ' Writes of an unknown name, or of a value of the wrong type, return False.
      Assert.False(oServer.Settings.Write("NoSuch", 1))
      Assert.False(oServer.Settings.Write("ServerPort", "port"))
      oXML.LoadXml("<ServerTCP><NoSuch>1</NoSuch></ServerTCP>")
      ' A node holding any unknown element makes ReadXML return False.
      Assert.False(oServer.Settings.ReadXML(oXML.DocumentElement))
   End Sub

   <Fact>
   Public Sub SpecialNamesLogNameAndStats()
      Using oTest As New TestServer("<ApplicationID>10002</ApplicationID><DebugMode>True</DebugMode>")
         Dim oSettings As MTMSInterface.ISettings = oTest.Server.Settings
         ' With application ID 10002 the short name gains ".10002", and that name prefixes the log
         ' lines.
         Assert.Equal(Of Object)("ServerTCP.10002", oSettings.Read("shortname"))
         Assert.Equal(Of Object)(10002, oSettings.Read("applicationid"))
         Assert.Equal(Of Object)(True, oSettings.Read("running"))
         Assert.Contains("ServerTCP.10002 Write: SERVER WAIT for 100 clients", oTest.Log)

         AddHandler oTest.Server.CommandApplication, Sub(iApplicationType As Integer, lConnectionID As Long, ByRef oCommand As MTMSInterface.IMTMSCommand, ByRef oResponse As MTMSInterface.IMTMSResponse) oResponse = New MTMSInterface.MTMSResponse(0, Nothing)
         Dim oTerminal As Terminal = oTest.Connect(1)
         oTerminal.Send(ManCommand.ePacketType.Command, 5, "abc")
         oTerminal.Receive()
         'The client's line: ID, address, port, bytes sent, bytes received
         Dim sClient As String = "1              127.0.0.1:" & CStr(oTerminal.Port).PadRight(5) & "      23      26 "
         ' Stats are written after the reply, so they are polled rather than read at once.
         TestServer.WaitFor(Function() CStr(oSettings.Read("stats")).Contains(sClient))
         Dim sStats As String = oSettings.Read("stats")
         Assert.Contains("TCPClients(1/100):", sStats)
         ' One job ran, for the one command sent.
         Assert.Contains("ThreadPool.JobsRun=1", sStats)
         Assert.Contains("TCPClient.Received:" & vbCrLf & "0201000000130000000000000000000000050000000061626303", oTest.Log)
         Assert.Contains("TCP.CommandReceive=1", CType(oTest.Server, MTMSInterface.IStatProvider).Stats.StatString("TCP."))

         ' After 10001 is written, the short name loses its suffix.
         oSettings.Write("applicationid", 10001)
         Assert.Equal(Of Object)("ServerTCP", oSettings.Read("shortname"))
      End Using
   End Sub
End Class
