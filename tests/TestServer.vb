'The host's part in the tests: a TCP server on a free port of 127.0.0.1, its log kept in a string,
'giving the connections the IDs NextID, NextID + 1, … (none while NextID is 0).
Public Class TestServer
   Implements IDisposable

   ''' <summary>
   ''' The server under test; the tests attach handlers to it and read its settings.
   ''' </summary>
   Public ReadOnly Server As New Server.TCP
   Public ReadOnly Port As Integer
   Public NextID As Long = 1
   ''' <summary>
   ''' Filled from server threads through the Synchronized wrapper and read whole by Log.
   ''' </summary>
   Private ReadOnly oLog As New IO.StringWriter

   Public Sub New(Optional ByVal sSettings As String = "")
      ' Port 0 makes the system pick a free port; stopping the listener frees it for the server to
      ' bind.
      Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
      oListener.Start()
      Port = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
      oListener.Stop()
      Dim oXML As New Xml.XmlDocument
      oXML.LoadXml("<ServerTCP><ServerIP>127.0.0.1</ServerIP><ServerPort>" & Port & "</ServerPort>" & sSettings & "</ServerTCP>")
      Server.Settings.Write("log", IO.TextWriter.Synchronized(oLog))
      Assert.True(Server.Settings.ReadXML(oXML.DocumentElement))
      AddHandler Server.ConnectionOpen, Sub(sAddress As String, ByRef lConnectionID As Long)
                                           ' Increment returns the new value, so minus one gives
                                           ' the old: with NextID 1, the connection gets ID 1 and
                                           ' NextID becomes 2.
                                           If NextID > 0 Then lConnectionID = Threading.Interlocked.Increment(NextID) - 1
                                        End Sub
      Assert.True(Server.ServerStart())
   End Sub

   Public ReadOnly Property Log() As String
      Get
         Return oLog.ToString
      End Get
   End Property

   Public Function Stats() As String
      ' Unlike the "TCP." prefix used elsewhere, an empty prefix is passed here, and the tests
      ' look for entries such as DecryptionFailed in the result.
      Return CType(Server, MTMSInterface.IStatProvider).Stats.StatString("")
   End Function

   'Connect a terminal and wait until the server holds it as lConnectionID
   Public Function Connect(ByVal lConnectionID As Long) As Terminal
      Dim oTerminal As New Terminal(Port)
      ' The socket connects before the server has registered the connection, so sending earlier
      ' could reach a connection without its ID.
      WaitFor(Function() Server.IsConnection(lConnectionID))
      Return oTerminal
   End Function

   ''' <summary>
   ''' Polls every 20 ms; after 5 s the Assert fails the test instead of waiting forever.
   ''' </summary>
   Public Shared Sub WaitFor(ByVal oCondition As Func(Of Boolean))
      Dim oWatch As Stopwatch = Stopwatch.StartNew
      While Not oCondition()
         Assert.True(oWatch.ElapsedMilliseconds < 5000, "waited 5 s in vain")
         Threading.Thread.Sleep(20)
      End While
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      Server.ServerStop()
   End Sub
End Class

'A terminal: sends and receives frames over a socket to the server
Public Class Terminal
   Public ReadOnly Socket As New Net.Sockets.Socket(Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

   Public Sub New(ByVal iPort As Integer)
      ' A missing answer then ends in a timeout rather than a hung test.
      Socket.ReceiveTimeout = 5000
      Socket.Connect(Net.IPAddress.Loopback, iPort)
   End Sub

   Public ReadOnly Property Port() As Integer
      Get
         ' The terminal's local port, which is how the server's stats line names this client.
         Return CType(Socket.LocalEndPoint, Net.IPEndPoint).Port
      End Get
   End Property

   Public Sub Send(ByVal ePacketType As ManCommand.ePacketType, ByVal iCommand As Integer, ByVal sData As String, Optional ByVal iConnection As Integer = 0, Optional ByVal arrKey() As Byte = Nothing, Optional ByVal iKeyID As Integer = 1)
      ' TerminalID 1001 is the terminal the test KeyProvider knows.
      Dim oCommand As New ManCommand With {.PacketType = ePacketType, .Command = iCommand, .Data = Text.Encoding.ASCII.GetBytes(sData), .Connection = iConnection, .TerminalID = 1001}
      oCommand.SetEncryptionKey(iKeyID, arrKey)
      Socket.Send(oCommand.PacketGet)
   End Sub

   'The next frame as raw bytes
   Public Function ReceiveFrame() As Byte()
      Dim arrFrame() As Byte = ReceiveBytes(6)
      ' The header's length field at offset 2, plus one, gives the rest of the frame: the logged
      ' frame has 00000013 there, so 6 + 19 + 1 = 26 bytes.
      Return arrFrame.Concat(ReceiveBytes(GeneralConvert.Bytes2Int(arrFrame, True, 2) + 1)).ToArray
   End Function

   Public Function Receive(Optional ByVal arrKey() As Byte = Nothing) As ManCommand
      Dim oCommand As New ManCommand
      oCommand.SetEncryptionKey(1, arrKey)
      ' The test treats a positive result from PacketSet as a frame parsed under the given key.
      Assert.True(oCommand.PacketSet(ReceiveFrame()) > 0)
      Return oCommand
   End Function

   'True when the server closed the connection
   Public Function Closed() As Boolean
      ' A receive of zero bytes means the peer closed; otherwise this blocks until a byte arrives
      ' or the 5 s timeout expires.
      Return Socket.Receive(New Byte(0) {}) = 0
   End Function

   Private Function ReceiveBytes(ByVal iLen As Integer) As Byte()
      Dim arrData(iLen - 1) As Byte, iHeld As Integer
      ' Socket.Receive can return fewer bytes than asked, so reads repeat until iLen bytes are
      ' held.
      While iHeld < iLen
         Dim iRead As Integer = Socket.Receive(arrData, iHeld, iLen - iHeld, Net.Sockets.SocketFlags.None)
         Assert.True(iRead > 0, "the server closed the connection")
         iHeld += iRead
      End While
      Return arrData
   End Function
End Class
