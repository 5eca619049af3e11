' Runs a TCP server that accepts terminal connections, reads their byte streams and exchanges
' framed ManCommand packets, plain or encrypted, with them. An accept callback admits sockets into
' arrTCPClient. One poll thread reads every client's socket into its receive buffer and queues a
' pool worker, and that worker parses frames through ClientReceived and ReceivePacket and answers
' commands by raising events. Command sends a command from the host side and waits for the reply
' on the same buffer. Per client, ReadyEvent lets only one of Command and ClientReceived parse at
' a time, and WorkerRunningLock lets only one worker be queued or running.
Imports Velvero.MTMS
Imports System.Runtime.InteropServices
Imports System.Net
Partial Public Class TCP
   Implements MTMSInterface.IServer
   Implements MTMSInterface.IStatProvider
   Implements MTMSInterface.ISettingsProvider
   Implements MTMSInterface.ISettings

#Region "Versionname"
   ''' <summary>
   ''' Built once from the executing assembly's file version, keeping only the major and minor
   ''' parts: version 2.5 gives "Server TCP v2.5".
   ''' </summary>
   Private Shared ReadOnly sLongName As String = "Server TCP v" & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location()).FileMajorPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location()).FileMinorPart
   ''' <summary>
   ''' When ApplicationID equals this default, the log short name stays plain; any other ID is
   ''' appended to it.
   ''' </summary>
   Private Const iDefaultApplicationID As Integer = 10001
   Private Const sDefaultShortName As String = "ServerTCP"
#End Region

   ''' <summary>
   ''' Raised synchronously on the worker thread. Handlers fill the ByRef response argument, which
   ''' ClientReceived then sends back to the terminal.
   ''' </summary>
   Public Event CommandApplication As MTMSInterface.IServer.CommandApplicationEventHandler Implements MTMSInterface.IServer.CommandApplication
   Public Event CommandConnection As MTMSInterface.IServer.CommandConnectionEventHandler Implements MTMSInterface.IServer.CommandConnection
   Public Event ConnectionClose As MTMSInterface.IServer.ConnectionCloseEventHandler Implements MTMSInterface.IServer.ConnectionClose
   Public Event ConnectionOpen As MTMSInterface.IServer.ConnectionOpenEventHandler Implements MTMSInterface.IServer.ConnectionOpen
   Public Event CommandConnectionNoResponse As MTMSInterface.IServer.CommandConnectionNoResponseEventHandler Implements MTMSInterface.IServer.CommandConnectionNoResponse

   Private ReadOnly Log As New MTMSTools.LogWriter("ServerTCP.Server", sDefaultShortName)
   Private oServerSocket As System.Net.Sockets.Socket
   ''' <summary>
   ''' Holds every admitted client. Entries are added only in Listen_Callback and removed only in
   ''' ClientQuit, and three parts iterate it: the poll thread, the Command lookup and the stats
   ''' text.
   ''' </summary>
   Private ReadOnly arrTCPClient As New Velvero.MTMSTools.SafeCollection
   ''' <summary>
   ''' Pool for WorkerJobPooled jobs. Its MaxFree value follows the "threadpool" setting.
   ''' </summary>
   Private ReadOnly ThreadPool As New MTMSTools.ThreadPool(0)
   Private ReadOnly Setting As New SettingPrivate
   Private oSecurityKey As MTMSInterface.ISecurityKeyProvider
   Private ReadOnly Stats As New StatsPrivate
   ''' <summary>
   ''' Set before the poll thread starts and cleared by ServerStop. The poll loop checks it on every
   ''' pass.
   ''' </summary>
   Private bApplicationRunning As Boolean
   ''' <summary>
   ''' Delegates are built once and reused for every BeginAccept and every worker queueing, so no
   ''' new delegate is made per call.
   ''' </summary>
   Private ReadOnly CallBackListen As New AsyncCallback(AddressOf Listen_Callback)
   Private ReadOnly WorkerJobCallback As New System.Threading.WaitCallback(AddressOf WorkerJobPooled)
   ''' <summary>
   ''' Scratch buffer of 8192 bytes, used by ClientPollReceive for each socket read before the bytes
   ''' are copied into that client's own ReceiveBuffer.
   ''' </summary>
   Private ReadOnly ClientReceiveBuffer(8191) As Byte

#Region "API Definitions"
   'Needed because socket.connected is not reliable
   'read: Socket.APISelect(0, oClient.Socket.Handle.ToInt32)
   <DllImport("ws2_32.dll", EntryPoint:="select", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
   Private Shared Function APISelect(ByVal nfds As Integer, ByVal readfds() As Int32, ByVal writefds As IntPtr, ByVal exceptfds As IntPtr, ByVal timeout() As Int32) As Integer
   End Function
   ''' <summary>
   ''' Winsock fd_set layout: element 0 is the socket count and the elements after it are socket
   ''' handles. On return, select rewrites the count to the number of ready sockets.
   ''' </summary>
   Private ReadOnly APIPollReadFDS() As Int32 = {1, 0}
   ''' <summary>
   ''' A zeroed timeval {seconds, microseconds}, so select returns at once instead of blocking.
   ''' </summary>
   Private Shared ReadOnly APIPollReadTimeout(1) As Int32
   <DllImport("ws2_32.dll", EntryPoint:="WSAGetLastError", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
   Private Shared Function APIGetLastError() As Integer
   End Function
   ''' <summary>
   ''' 101 slots by default: one count slot plus 100 handles, matching the default MaxClientCount of
   ''' 100.
   ''' </summary>
   Private APIPollDelayFDS(100) As Int32
   ''' <summary>
   ''' timeval {seconds, microseconds}. APIPollDelay overwrites it on every call, so 10000 µs (10
   ''' ms) is only the initial value.
   ''' </summary>
   Private ReadOnly APIPollDelayTimeout() As Int32 = {0, 10000}
#End Region

#Region "ApplicationName"
   Public ReadOnly Property Name() As String Implements MTMSInterface.IServer.Name
      Get
         If Setting.DebugMode Then Return sLongName & " (DebugMode)"
         Return sLongName
      End Get
   End Property
#End Region

#Region "ApplicationID"
   ''' <summary>
   ''' The setter also renames the log source. ID 10001 gives "ServerTCP" and ID 42 gives
   ''' "ServerTCP.42".
   ''' </summary>
   Public Property ApplicationID() As Integer Implements MTMSInterface.IServer.ApplicationID
      Get
         Return Setting.ApplicationID
      End Get
      Set(ByVal Value As Integer)
         Setting.ApplicationID = Value
         If Setting.ApplicationID = iDefaultApplicationID Then
            Log.ShortName = sDefaultShortName
         Else
            Log.ShortName = "ServerTCP." & Setting.ApplicationID
         End If
      End Set
   End Property
#End Region

#Region "Settings"
   'Get a list of supported settings
   Protected Function SettingList() As String()
      Return Setting.List
   End Function
   Private Function SettingList_Impl() As String() Implements MTMSInterface.ISettings.List
      Return SettingList()
   End Function

   'Read the specified setting
   Protected Function SettingRead(ByVal sSetting As String) As Object
      Try
         ' Keys are matched lower-cased, so "Stats" and "STATS" both work. Any key not handled
         ' here falls through to the generic SettingBase store.
         Select Case LCase(sSetting)
            Case "shortname" : Return Log.ShortName
            Case "running" : Return bApplicationRunning
            Case "applicationid" : Return ApplicationID
            Case "stats" : Return Stats2String()
            Case Else
               Return Setting.Read(sSetting)
         End Select
      Catch
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         Return Nothing
      End Try
   End Function
   Private Function SettingRead_Impl(ByVal sSetting As String) As Object Implements MTMSInterface.ISettings.Read
      Return SettingRead(sSetting)
   End Function

   'Set the specified setting
   Private Function SettingWrite(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements MTMSInterface.ISettings.Write
      Try
         ' "log", "security" and "applicationid" reach the Return True after the Select.
         ' "maxclientcount" also resizes the poll handle array. Unknown keys return whatever
         ' SettingBase.Write reports.
         Select Case LCase(sSetting)
            Case "log" : Log.TargetLog = oValue
            Case "security" : oSecurityKey = oValue
            Case "applicationid" : ApplicationID = oValue
            Case "maxclientcount"
               Setting.MaxClientCount = oValue
               ' The poll array is sized to MaxClientCount + 1 entries, one count slot plus one per
               ' handle. For example, 100 clients need 101 slots.
               ReDim APIPollDelayFDS(Setting.MaxClientCount)
               Return True
            Case "threadpool"
               ' Negative sizes are clamped: a value of -3 is stored as 0.
               Setting.ThreadPool = Math.Max(0, CInt(oValue))
               ThreadPool.MaxFree = Setting.ThreadPool
               Return True
            Case Else : Return Setting.Write(sSetting, oValue)
         End Select
         Return True
      Catch
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         Return False
      End Try
   End Function

   'Read the combination of NodeSettings and this server settings
   Private Function ReadXMLSettings(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements MTMSInterface.ISettings.ReadXML
      ' Passes Me, so each XML setting goes through SettingWrite and the special keys above get
      ' their side effects.
      Return MTMSTools.SettingBase.ReadXMLTo(oNodeSettings, Me)
   End Function

   'Get the settings of this server
   Public ReadOnly Property [Settings]() As MTMSInterface.ISettings Implements MTMSInterface.ISettingsProvider.Settings
      Get
         ' The server is its own ISettings implementation.
         Return Me
      End Get
   End Property
#End Region

#Region "Stats"
   'Get a String containing specific information about this server
   Private Function Stats2String() As String
      ' Log statistics come first. If building the client rows throws, the text built so far is
      ' still returned.
      Dim sStats As String = Log.Stats.StatString("Log.")
      Try
         sStats &= vbCrLf & "TCPServer:" & vbCrLf
         'Threadpool information
         sStats &= ThreadPool.StatString("ThreadPool")
         ' Header shows current versus maximum, e.g. "TCPClients(3/100):". A maximum of 0 means no
         ' limit.
         sStats &= "TCPClients(" & arrTCPClient.Count & "/" & Setting.MaxClientCount & "):" & vbCrLf
         For Each oTCPClient As TCPClient In arrTCPClient
            ' One row per client: connection ID, remote IP and port, bytes sent and received, the
            ' last connect, send and receive times, and the number of bytes still buffered. The
            ' padding widths passed are 8, 15, 5, 7 and 7.
            sStats &= MTMSTools.GeneralConvert.TeeLoppuSpace(oTCPClient.ConnectionID, 8) & " " & MTMSTools.GeneralConvert.TeeEtuMerkki(oTCPClient.RemoteIP, " ", 15) & ":" & MTMSTools.GeneralConvert.TeeLoppuSpace(oTCPClient.RemotePort, 5) & " " & MTMSTools.GeneralConvert.TeeEtuMerkki(oTCPClient.TotalSend, " ", 7) & " " & MTMSTools.GeneralConvert.TeeEtuMerkki(oTCPClient.TotalReceived, " ", 7) & " " & oTCPClient.LastConnect & " " & oTCPClient.LastSend & " " & oTCPClient.LastReceive & " " & oTCPClient.ReceiveBuffer.Len & vbCrLf
         Next
         Return sStats & vbCrLf
      Catch
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         Return sStats
      End Try
   End Function
   'Get this server information
   Private ReadOnly Property Stats_Impl() As MTMSInterface.IStatBag Implements MTMSInterface.IStatProvider.Stats
      Get
         Return Stats
      End Get
   End Property
#End Region

#Region "Start/Stop Server"
   Public Function ServerStart() As Boolean Implements MTMSInterface.IServer.ServerStart
      Try
         ' Set first so the poll loop started below does not exit on its first check.
         bApplicationRunning = True
         'Prepare listening socket
         oServerSocket = New System.Net.Sockets.Socket(Sockets.AddressFamily.InterNetwork, Sockets.SocketType.Stream, Sockets.ProtocolType.Tcp)
         'Start the threadpool
         ThreadPool.Start()
         ' An empty or missing ServerIP binds every local IPv4 address. Otherwise the text must
         ' parse as an IP address, or the start fails through the Catch.
         If Setting.ServerIP Is Nothing OrElse Setting.ServerIP = "" Then    'bind to any ip
            oServerSocket.Bind(New System.Net.IPEndPoint(System.Net.IPAddress.Any, Setting.ServerPort))
         Else  'bind to the given ip
            oServerSocket.Bind(New System.Net.IPEndPoint(System.Net.IPAddress.Parse(Setting.ServerIP), Setting.ServerPort))
         End If
         oServerSocket.Listen(Setting.ListenBacklog)        'disable empty accept()
         ' Accepting is asynchronous. Each Listen_Callback queues the next BeginAccept on the same
         ' socket.
         oServerSocket.BeginAccept(CallBackListen, oServerSocket)
         Log.Write("SERVER WAIT for " & Setting.MaxClientCount & " clients")

         Dim oThreadCheckTimeouts As System.Threading.Thread
         ' The timeout thread runs only when CheckTimeouts is enabled. The receive poll thread
         ' below always starts.
         If Setting.CheckTimeouts Then
            oThreadCheckTimeouts = New Threading.Thread(AddressOf ThreadCheckTimeouts)
            oThreadCheckTimeouts.Start()
         End If

         Dim oThreadPollReceive As New System.Threading.Thread(AddressOf ThreadPollReceive)
         oThreadPollReceive.Start()
         Log.Write("Start " & Name)
         Return True
      Catch
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         ' A failed start leaves nothing running: the flag, the thread pool and the socket are undone.
         bApplicationRunning = False
         ThreadPool.Stop()
         If oServerSocket IsNot Nothing Then oServerSocket.Close()
         Return False
      End Try
   End Function
   Public Function ServerStop() As Boolean Implements MTMSInterface.IServer.ServerStop
      Try
         ' Cleared first so the poll thread leaves its loop. Each client is then closed through
         ' ClientQuit, which raises ConnectionClose for it.
         bApplicationRunning = False
         ThreadPool.Stop()
         For Each oClient As TCPClient In arrTCPClient
            'Close socket
            ClientQuit(oClient)
         Next
         oServerSocket.Close()
         Log.Write("Stop " & Name)
         Return True
      Catch
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         Return False
      End Try
   End Function
#End Region

#Region "ThreadPoolReceiveData"
   Private Sub ThreadPollReceive()
      Log.Write("Thread Poll Receive started")
      ' Each pass tries one read on every client. Only when no client delivered data does the
      ' thread wait in select, up to PollDelayReceive ms, for any socket to become readable, so an
      ' idle server does not spin.
      While bApplicationRunning
         Try
            Dim bReceived As Boolean = False
            For Each oTCPClient As TCPClient In arrTCPClient
               If ClientPollReceive(oTCPClient) Then bReceived = True
            Next
            If Not bReceived Then APIPollDelay(arrTCPClient, Setting.PollDelayReceive)
         Catch
            ' Errors are logged and the loop continues, so one bad client does not stop receiving
            ' for the others.
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         End Try
      End While
      Log.Write("Thread Poll Receive stopped")
   End Sub
#End Region

#Region "ConnectionManagement"
   'Handle all incoming new and lost connections.
   Private Shared ReadOnly ClientLinkControl As Byte() = InitClientLinkControl()
   ''' <summary>
   ''' Packet bytes for a LinkControl frame with ACUFrame off, built once for the whole class.
   ''' </summary>
   Private Shared Function InitClientLinkControl() As Byte()
      Dim oCommand As New MTMSTools.ManCommand
      oCommand.PacketType = MTMSTools.ManCommand.ePacketType.LinkControl
      oCommand.ACUFrame = False
      Return oCommand.PacketGet
   End Function
   ''' <summary>
   ''' Runs on an I/O thread for each accepted socket. The checks run in order: listener still open,
   ''' socket connected, pool not full, remote address readable, connection ID assigned. A client is
   ''' added to arrTCPClient only after it passes all of them.
   ''' </summary>
   Private Sub Listen_Callback(ByVal oResult As System.IAsyncResult)
      Try
         Dim oSocket As System.Net.Sockets.Socket = oResult.AsyncState
         ' A handle of zero or less is taken to mean the listen socket was closed. No new
         ' BeginAccept is queued, which ends accepting.
         If oSocket.Handle.ToInt32 <= 0 Then
            oServerSocket = Nothing
            Log.Error("Listen socket closed")
            Return
         End If
         Dim oClientSocket As System.Net.Sockets.Socket = oSocket.EndAccept(oResult)
         ' Re-armed before the new client is checked, so a rejected client never stops the
         ' listener.
         oSocket.BeginAccept(CallBackListen, oSocket)
         If oClientSocket Is Nothing OrElse Not oClientSocket.Connected Then
            Stats.ThreadListenDisconnected += 1
            Return
         End If

         Dim oClient As New TCPClient(oClientSocket)
         Stats.ThreadListenSocket += 1

         ' A limit of 0 disables the check. With the default of 100, the 101st connection is
         ' closed at once.
         If Setting.MaxClientCount > 0 AndAlso arrTCPClient.Count >= Setting.MaxClientCount Then
            Stats.ThreadListenPoolFull += 1
            Log.Write("Client pool full(" & Setting.MaxClientCount & ")")
            ClientQuit(oClient)
            Return
         End If
         Stats.ThreadListenNewConnection += 1

         ' RemoteIP returns "" when the endpoint cannot be read, and such a socket is closed as
         ' dead.
         If oClient.RemoteIP Is Nothing OrElse oClient.RemoteIP.Length <= 0 Then
            Stats.ConnectionsDead += 1
            Log.Write("ConnectionDead")
            ClientQuit(oClient)
            Return
         End If
         'Notify listeners of this new connection
         RaiseEvent ConnectionOpen(oClient.RemoteIP & ":" & oClient.RemotePort, oClient.ConnectionID)
         'Log the new connection
         Stats.Connections += 1
         Log.Write("ConnectionOpen " & oClient.RemoteIP & ":" & oClient.RemotePort, oClient.ConnectionID)
         ' ConnectionOpen has already been raised at this point. A client whose ConnectionID is
         ' still zero or negative is closed, which also raises ConnectionClose for it.
         If oClient.ConnectionID <= 0 Then
            Stats.ThreadListenNoConnectionID += 1
            Log.Write("Client ConnectionID not assigned")
            ClientQuit(oClient)
            Return
         End If
         arrTCPClient.Add(oClient)
         Stats.STATICConnectionsOpen = arrTCPClient.Count
      Catch
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
      End Try
   End Sub
#End Region

#Region ":: CommunicationFunctions"
   'Read from the clients inputbuffer to find a complete ManCommand.
   Private Function ReceivePacket(ByVal oTCP As TCPClient) As MTMSTools.ManCommand
      Try
         'Read all available data
         Do
            ' Each loop pass looks at the buffered bytes without removing them. Bytes are removed
            ' only once a frame or a junk byte is identified.
            Dim oBuffer() As Byte = oTCP.ReceiveBuffer.Peek
            If oBuffer Is Nothing Then Return Nothing
            If Setting.DebugMode Then
               Log.Write("ReceiveBuffer:" & vbCrLf & MTMSTools.GeneralConvert.Bytes2Hex(oBuffer), oTCP.ConnectionID)
            End If

            Dim iPacketLength As Integer
            Dim oPacketType As MTMSTools.ManCommand.ePacketType
            Dim oPacketData() As Byte
            ' The return value is the frame length. A length of 0 means no complete frame yet, so
            ' the method returns Nothing and waits for more data.
            iPacketLength = MTMSTools.ManCommand.ReadFrame(oPacketType, oPacketData, oBuffer)
            If iPacketLength = 0 Then
               Return Nothing
            ElseIf oPacketData Is Nothing Then
               ' No header at the front: exactly one byte is dropped and the loop retries, so the
               ' stream resyncs one byte at a time. For example, two stray bytes before a header
               ' take two passes.
               oTCP.ReceiveBuffer.Read(1)
               Stats.RemoveReceivedBytes += 1
               Log.Write("Receive Byte before header " & MTMSTools.GeneralConvert.Byte2Hex(oBuffer(0)), oTCP.ConnectionID)
            Else 'Valid frame found
               'Remove the packet from inputbuffer
               oTCP.ReceiveBuffer.Read(iPacketLength)
               'Parse the data
               Dim oCommand As New MTMSTools.ManCommand
               ' Secure frames carry the key ID and the terminal ID in the clear at the start of
               ' the payload, so the key can be looked up before decrypting.
               If oPacketType = MTMSTools.ManCommand.ePacketType.SecureCommand OrElse _
                   oPacketType = MTMSTools.ManCommand.ePacketType.SecureResponse OrElse _
                   oPacketType = MTMSTools.ManCommand.ePacketType.SecureCommandLC OrElse _
                   oPacketType = MTMSTools.ManCommand.ePacketType.SecureResponseLC Then
                  ' Bytes 0 to 3 give the key ID and bytes from offset 4 give the terminal ID.
                  Dim iKeyID As Integer = MTMSTools.GeneralConvert.Bytes2Int(oPacketData)
                  Dim iTerminalID As Integer = MTMSTools.GeneralConvert.Bytes2Int(oPacketData, True, 4)
                  If oSecurityKey Is Nothing Then  'Security Key Provider not available
                     Log.Error("No Security Key Provider available", oTCP.ConnectionID)
                     oCommand.Status = 10
                     oCommand.PacketType = MTMSTools.ManCommand.ePacketType.Response
                     Return oCommand
                  End If
                  'Get the key
                  Dim oKey As MTMSInterface.IEncryptionKey = oSecurityKey.EncryptionKeyByConnectionID(iTerminalID, oTCP.ConnectionID, iKeyID)
                  If oKey Is Nothing Then
                     Stats.UnknownEncryptionKey += 1
                     ' Pins the connection to the key ID it asked for before the plain response
                     ' with status 201 is returned.
                     oSecurityKey.SetConnectionKey(oTCP.ConnectionID, iKeyID)  'Only this key will be searched in the future
                     Log.Warning("Unknown encryption key" & vbCrLf & "MTMSID=" & iTerminalID & vbCrLf & "KeyID=" & iKeyID & vbCrLf & "IPAddress=" & oTCP.RemoteIP, oTCP.ConnectionID)
                     oCommand.Status = 201
                     oCommand.PacketType = MTMSTools.ManCommand.ePacketType.Response
                     'Send response to client that connection is encrypted only.
                     Return oCommand
                  Else 'Use the encryption key
                     oCommand.SetEncryptionKey(oKey.KeyID, oKey.Key)
                  End If
                  ' Decryption parses the whole peeked buffer taken before the frame was removed,
                  ' so the frame bytes are still present here.
                  If oCommand.PacketSet(oBuffer) <= 0 Then
                     oSecurityKey.SetConnectionKey(oTCP.ConnectionID, -1)
                     Log.Warning("Decryption failed" & vbCrLf & "MTMSID=" & iTerminalID & vbCrLf & "KeyID=" & iKeyID & vbCrLf & "IPAddress=" & oTCP.RemoteIP, oTCP.ConnectionID)
                     ' Only status 203 gets a reply to the terminal. Other failures drop the frame
                     ' silently, because the frame bytes are already removed.
                     If oCommand.Status = 203 Then  'Decrypt errors are only reported when a key is needed or found: it is no random incoming data.
                        Stats.DecryptionFailed += 1
                        oCommand.PacketType = MTMSTools.ManCommand.ePacketType.Response
                        'Send response to client that decrypting failed
                        Return oCommand
                     End If
                     Return Nothing 'Found data without header or frame error on command, ignore the data
                  End If
                  ' On success the connection is pinned to the key ID it used.
                  oSecurityKey.SetConnectionKey(oTCP.ConnectionID, iKeyID)  'Only this key will be searched in the future
               Else
                  ' A plain frame passes -1 as the connection key, dropping any pin from an
                  ' earlier secure frame.
                  If oSecurityKey IsNot Nothing Then oSecurityKey.SetConnectionKey(oTCP.ConnectionID, -1)
                  If oCommand.PacketSet(oBuffer) <= 0 Then
                     Return Nothing 'Found data without header or frame error on command, ignore the data
                  End If
               End If
               Return oCommand
            End If
         Loop
      Catch
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         Return Nothing
      End Try
   End Function
   'Search for the clientobject of this ConnectionID
   Private Function GetClientByConnectionID(ByVal lConnectionID As Long) As TCPClient
      Try
         If arrTCPClient Is Nothing Then Return Nothing
         For Each oClient As TCPClient In arrTCPClient
            If oClient.ConnectionID = lConnectionID Then Return oClient
         Next
         Return Nothing
      Catch
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         Return Nothing
      End Try
   End Function

   'Validate if the connection is available
   Public Function IsConnection(ByVal lConnectionID As Long) As Boolean Implements MTMSInterface.IServer.IsConnection
      ' True only while the client is in arrTCPClient. ClientQuit removes it there.
      Return Not GetClientByConnectionID(lConnectionID) Is Nothing
   End Function

   'Send the command to the client and validate if return is correct, then return the response
   Public Function Command(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As MTMSInterface.IMTMSCommand, Optional ByVal bReceiveReply As Boolean = True) As MTMSInterface.IMTMSResponse Implements MTMSInterface.IServer.Command
      Dim oClient As TCPClient
      Try
         'Search client to command
         oClient = GetClientByConnectionID(lConnectionID)
         If oClient Is Nothing Then
            Return Nothing 'Client not found
         Else
            ' ResponseTimeout is in milliseconds: 10000 means a 10 s wait.
            Dim lClientStartTime As Long = Now.Ticks \ TimeSpan.TicksPerMillisecond
            ' ReadyEvent is the per-client lock shared with ClientReceived. If a worker holds it
            ' for more than 5 s, the command fails without sending anything.
            If Not oClient.ReadyEvent.WaitOne(5000, False) Then
               Log.Write("Command: ReceiveMode Timeout", lConnectionID)
               Return MTMSInterface.MTMSResponse.Status_FAILED
            End If
            ' Setting the worker flag by hand stops ClientPollReceive from queueing workers, so
            ' this method alone parses incoming frames until it clears the flag.
            oClient.WorkerRunningLock = 1
            ' The buffer is read empty before sending, so bytes that are already waiting are not
            ' taken as this command's reply.
            oClient.ReceiveBuffer.Read()

            Dim oClientPacket As New MTMSTools.ManCommand
            oClientPacket.ACUFrame = False
            oClientPacket.ApplicationType = iApplicationID
            oClientPacket.Command = oCommand.Command
            oClientPacket.Data = oCommand.Data

            Dim oKey As MTMSInterface.IEncryptionKey
            ' Without a key provider, or with an Unknown security level for the connection, the
            ' command goes out as a plain Command.
            If oSecurityKey Is Nothing OrElse oSecurityKey.ConnectionSecurityLevel(lConnectionID) = MTMSInterface.SecurityLevel.Unknown Then
               oClientPacket.PacketType = MTMSTools.ManCommand.ePacketType.Command
               Stats.CommandSend += 1
            Else
               oClientPacket.TerminalID = oSecurityKey.TerminalByConnectionID(lConnectionID)
               oKey = oSecurityKey.EncryptionKeyByConnectionID(oClientPacket.TerminalID, lConnectionID)
               ' With no key for the terminal, the command also falls back to plain, and the
               ' existing comment gives the reason.
               If oKey Is Nothing Then 'Key not found, this client is probably new and resends this command
                  oClientPacket.PacketType = MTMSTools.ManCommand.ePacketType.Command
                  Stats.CommandSend += 1
               Else
                  oClientPacket.PacketType = MTMSTools.ManCommand.ePacketType.SecureCommand
                  oClientPacket.SetEncryptionKey(oKey.KeyID, oKey.Key)
                  Stats.SecureCommandSend += 1
               End If
            End If

            'Send the command
            If Not ClientSend(oClient, oClientPacket.PacketGet) Then 'Failed
               Stats.CommandSendFailed += 1
               oClient.WorkerRunningLock = 0
               oClient.ReadyEvent.Set()
               Return MTMSInterface.MTMSResponse.Status_FAILED 'Client not connected
            End If
            'ClientWait for a valid response
            Dim oReceived As MTMSTools.ManCommand
            ' The response window starts after the send, not at the 5 s lock wait above.
            lClientStartTime = Now.Ticks \ TimeSpan.TicksPerMillisecond
            ' Example: with ResponseTimeout 10000, a response 4 s after the send is returned,
            ' while silence for 10 s returns Status_FAILED.
            While (Now.Ticks \ TimeSpan.TicksPerMillisecond) - lClientStartTime < Setting.ResponseTimeout
               oReceived = ReceivePacket(oClient)
               If oReceived Is Nothing Then
                  ' ReceiveEvent is set by the poll thread whenever bytes arrive, so this wakes
                  ' early on new data and otherwise rechecks after at most 1 s.
                  oClient.ReceiveEvent.WaitOne(1000, False)
               ElseIf oReceived.PacketType = MTMSTools.ManCommand.ePacketType.LinkControl Then
                  ' A LinkControl frame restarts the full window. A link control at 8 s gives the
                  ' reply another 10 s from then.
                  lClientStartTime = Now.Ticks \ TimeSpan.TicksPerMillisecond
                  Stats.LinkControlReceive += 1
               Else
                  'Valid command response found.
                  Stats.ResponseReceive += 1
                  oClient.WorkerRunningLock = 0
                  oClient.ReadyEvent.Set()
                  ' Frames that arrived behind the response are left to a worker.
                  If oClient.ReceiveBuffer.Len > 0 AndAlso System.Threading.Interlocked.Exchange(oClient.WorkerRunningLock, 1) = 0 Then ThreadPool.Execute(WorkerJobCallback, oClient)
                  Return New MTMSInterface.MTMSResponse(oReceived.Status, oReceived.Data)
               End If
            End While
            'Timeout
            oClient.WorkerRunningLock = 0
            oClient.ReadyEvent.Set()
            Stats.ResponseReceiveTimeout += 1
            Log.Write("Command: Receive Response Timeout", lConnectionID)
            Return MTMSInterface.MTMSResponse.Status_FAILED
         End If
      Catch
         ' The client lock and the worker flag must be released here too, or later commands wait
         ' 5 s and fail, and the terminal's own commands are never handled.
         If oClient IsNot Nothing Then
            oClient.WorkerRunningLock = 0
            oClient.ReadyEvent.Set()
         End If
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         Return MTMSInterface.MTMSResponse.Status_FAILED
      End Try
   End Function
#End Region

#Region "Receive"
   'Incoming socket
   Private Sub ClientReceived(ByVal oTCP As TCPClient)
      Try
         'Client known or new packet
         If oTCP.ReceiveBuffer.Len = 0 OrElse Not oTCP.ReadyEvent.WaitOne(0, False) Then Return
         Dim oCommand As MTMSTools.ManCommand = ReceivePacket(oTCP)
         ' Every exit path after taking the lock must set ReadyEvent again, or Command waits 5 s
         ' and fails.
         If oCommand Is Nothing Then
            oTCP.ReadyEvent.Set()
            Return
         End If
         If oCommand.PacketType = MTMSTools.ManCommand.ePacketType.Command Then
            Stats.CommandReceive += 1
            ' When encryption is required, plain commands are not passed to the application. The
            ' reply has status 200 with the configured MTMSID as its data.
            If Setting.EncryptionRequired Then
               Stats.EncryptionRequired += 1
               oCommand.PacketType = MTMSTools.ManCommand.ePacketType.Response
               oCommand.Status = 200
               oCommand.Data = MTMSTools.GeneralConvert.Int2Bytes(Setting.MTMSID)
            Else
               'Notify application of command.
               Dim oCommand_Impl As MTMSInterface.IMTMSCommand = New MTMSInterface.MTMSCommand(oCommand.Command, oCommand.Data)
               Dim oResponse_Impl As MTMSInterface.IMTMSResponse
               ' TimeOut is held in ticks for the handler's duration: ClientTimeout 5000 ms adds
               ' 50,000,000 ticks. It is reset to 0 once the handler returns.
               oTCP.TimeOut = Now.Ticks + Setting.ClientTimeout * TimeSpan.TicksPerMillisecond
               ' A Connection value of 0 addresses an application on this server, with this
               ' client's ID. Any other value is passed on as a target connection.
               If oCommand.Connection = 0 Then
                  RaiseEvent CommandApplication(oCommand.ApplicationType, oTCP.ConnectionID, oCommand_Impl, oResponse_Impl)
               Else
                  RaiseEvent CommandConnection(oCommand.Connection, oCommand.ApplicationType, oCommand_Impl, oResponse_Impl)
               End If
               oTCP.TimeOut = 0
               'Send the response
               oCommand.PacketType = MTMSTools.ManCommand.ePacketType.Response
               oCommand.Status = oResponse_Impl.Status
               oCommand.Data = oResponse_Impl.Data
            End If
            Stats.ResponseSend += 1
            ClientSend(oTCP, oCommand.PacketGet)
         ElseIf oCommand.PacketType = MTMSTools.ManCommand.ePacketType.SecureCommand OrElse oCommand.PacketType = MTMSTools.ManCommand.ePacketType.SecureCommandLC Then
            Stats.SecureCommandReceive += 1
            'Notify application of secure command.
            Dim oCommand_Impl As MTMSInterface.IMTMSCommand = New MTMSInterface.MTMSCommand(oCommand.Command, oCommand.Data)
            Dim oResponse_Impl As MTMSInterface.IMTMSResponse
            oTCP.TimeOut = Now.Ticks + Setting.ClientTimeout * TimeSpan.TicksPerMillisecond
            If oCommand.Connection = 0 Then
               RaiseEvent CommandApplication(oCommand.ApplicationType, oTCP.ConnectionID, oCommand_Impl, oResponse_Impl)
            Else
               RaiseEvent CommandConnection(oCommand.Connection, oCommand.ApplicationType, oCommand_Impl, oResponse_Impl)
            End If
            oTCP.TimeOut = 0
            'Send the secure response
            If oCommand.PacketType = MTMSTools.ManCommand.ePacketType.SecureCommand Then
               oCommand.PacketType = MTMSTools.ManCommand.ePacketType.SecureResponse
            Else
               oCommand.PacketType = MTMSTools.ManCommand.ePacketType.SecureResponseLC
            End If
            oCommand.Status = oResponse_Impl.Status
            oCommand.Data = oResponse_Impl.Data
            Stats.SecureResponseSend += 1
            ClientSend(oTCP, oCommand.PacketGet)
         ElseIf oCommand.PacketType = MTMSTools.ManCommand.ePacketType.Response Then
            ' A Response here is the ready-made status reply from ReceivePacket (no key provider,
            ' unknown key or failed decryption), and it is sent back unchanged.
            Stats.ResponseSend += 1
            'Send commandresponse because needed and not handled on ClientPollReceive.
            ClientSend(oTCP, oCommand.PacketGet)
         Else
            Log.Write("ClientReceived: Unknown packet", oTCP.ConnectionID)
            Stats.UnknownPacket += 1
         End If
         oTCP.ReadyEvent.Set()
      Catch
         ' On an exception the lock is released before the client is closed.
         oTCP.ReadyEvent.Set()
         ClientQuit(oTCP)
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
      End Try
   End Sub

   'Add a TCPclient object to the list
   Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements MTMSInterface.IServer.AddClient
   End Function

   'WorkerDispatch
   Private Sub WorkerJobPooled(ByVal oData As Object)
      ' Runs on a pool thread while WorkerRunningLock is 1. Each loop pass handles one frame
      ' through ClientReceived.
      Dim oClient As TCPClient
      Dim lReceived As Long
      Try
         oClient = oData
         lReceived = oClient.TotalReceived
         'only triggered by mutual exclusion bit that there was something to get
         While Not oClient.Socket Is Nothing AndAlso oClient.ReceiveBuffer.Len > 0
            ' TotalReceived is snapshotted at the start of each pass so the Finally can tell
            ' whether data arrived during handling.
            lReceived = oClient.TotalReceived
            Dim iByteheld As Integer = oClient.ReceiveBuffer.Len
            ClientReceived(oClient) 'handle a ManCommand in the stack
            ' No bytes consumed means an incomplete frame, or a lock held by Command, so the loop
            ' stops instead of spinning.
            If iByteheld = oClient.ReceiveBuffer.Len Then Return 'False alert stop looping because nothing found
         End While
      Finally
         ' The flag is cleared before the recheck. A poll that lands in between then queues its
         ' own worker, and the Exchange below keeps it to one.
         oClient.WorkerRunningLock = 0
         ' Data received since the last pass began may have found the flag still set and queued no worker.
         If oClient.Socket IsNot Nothing AndAlso System.Threading.Interlocked.Read(oClient.TotalReceived) <> lReceived AndAlso System.Threading.Interlocked.Exchange(oClient.WorkerRunningLock, 1) = 0 Then ThreadPool.Execute(WorkerJobCallback, oClient)
      End Try
   End Sub
#End Region

#Region "Poll"
   'True when the socket is readable, without waiting
   Private Function APIPollRead(ByVal iSocketHandleInt32 As Int32) As Boolean
      Try
         ' The one-socket set is refilled on every call because select overwrites the count.
         APIPollReadFDS(0) = 1
         APIPollReadFDS(1) = iSocketHandleInt32
         ' Winsock ignores the first argument of select. A negative return is an error and counts
         ' as not readable.
         If APISelect(0, APIPollReadFDS, IntPtr.Zero, IntPtr.Zero, APIPollReadTimeout) < 0 Then
            Log.Write("APIPollRead WSAError " & APIGetLastError())
            Return False
         End If
         ' A count above 0 means readable. With no data available, readable signals that the peer
         ' closed the connection.
         Return APIPollReadFDS(0) > 0
      Catch
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         Return False
      End Try
   End Function
   'Timeout in milliseconds
   Private Function APIPollDelay(ByVal arrClients As Velvero.MTMSTools.SafeCollection, ByVal iTimeoutMs As Integer) As Boolean
      ' Waits up to iTimeoutMs until any client socket is readable. The result is not used by
      ' ThreadPollReceive, which just starts its next pass afterwards.
      Try
         Dim iCount As Integer
         For Each oClient As TCPClient In arrClients
            iCount += 1
            ' Slot 0 holds the count, so handles start at index 1. The array grows when there are
            ' more clients than slots, as with MaxClientCount 0 (no limit).
            If iCount >= APIPollDelayFDS.Length Then ReDim Preserve APIPollDelayFDS(iCount)
            APIPollDelayFDS(iCount) = oClient.Socket.Handle.ToInt32
         Next
         ' With no clients there is nothing to select on, so the thread just sleeps for the delay.
         If iCount = 0 Then
            System.Threading.Thread.Sleep(iTimeoutMs)
            Return True
         End If
         APIPollDelayFDS(0) = iCount
         ' Milliseconds are split into a timeval: 1500 ms becomes 1 s and 500,000 µs, and 10 ms
         ' becomes 0 s and 10,000 µs.
         APIPollDelayTimeout(0) = iTimeoutMs \ 1000
         APIPollDelayTimeout(1) = (iTimeoutMs Mod 1000) * 1000
         'Poll
         If APISelect(0, APIPollDelayFDS, IntPtr.Zero, IntPtr.Zero, APIPollDelayTimeout) < 0 Then
            Log.Write("APIPollDelay WSAError " & APIGetLastError())
            Return False
         End If
         Return APIPollDelayFDS(0) > 0
      Catch
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         ' The sleep after an error keeps the poll loop from spinning.
         System.Threading.Thread.Sleep(iTimeoutMs)
         Return False
      End Try
   End Function
#End Region

#Region ":: ClientFunctions"
   'Store data on inputbuffer, start worker if needed, statistics
   Private Function ClientPollReceive(ByVal oTCP As TCPClient) As Boolean
      Try
         ' A Nothing socket means ClientQuit has already run, possibly on another thread, and the
         ' entry is skipped.
         If oTCP.Socket Is Nothing Then Return False 'Closed socket
         If oTCP.Socket.Handle.ToInt32 <= 0 OrElse Not oTCP.Socket.Connected Then 'Disconnected socket
            ClientQuit(oTCP)
            Return False
         End If

         Dim iLen As Integer = oTCP.Socket.Available
         If iLen <= 0 Then 'No data
            'check if not disconnected
            If APIPollRead(oTCP.Socket.Handle.ToInt32) Then
               If oTCP.Socket.Available = 0 Then
                  ClientQuit(oTCP)
               End If
            End If
            Return False
         End If

         ' Each read is capped at the 8192-byte scratch buffer. With 20000 bytes available, 8192
         ' are read now and the rest on later passes.
         If iLen > ClientReceiveBuffer.Length Then iLen = ClientReceiveBuffer.Length
         iLen = oTCP.Socket.Receive(ClientReceiveBuffer, iLen, System.Net.Sockets.SocketFlags.None)
         ' A zero-byte Receive means the connection closed.
         If iLen = 0 Then
            ClientQuit(oTCP)
            Return False
         End If
         'Connection open and data received
         oTCP.TotalReceived += iLen
         If Setting.DebugMode Then
            Log.Write("(" & oTCP.ConnectionID & ")TCPClient.Received:" & vbCrLf & MTMSTools.GeneralConvert.Bytes2Hex(ClientReceiveBuffer, iLen))
         End If
         'Store data in input buffer
         oTCP.ReceiveBuffer.Write(ClientReceiveBuffer, iLen)
         'Next make sure the threadpool treats this client
         oTCP.ReceiveEvent.Set()      'Trigger listen thread with a command as long as data is in inputbuffer
         ' Only the caller that flips the flag from 0 to 1 queues a worker, so there is at most
         ' one worker per client. While Command holds the flag at 1, none is queued.
         If System.Threading.Interlocked.Exchange(oTCP.WorkerRunningLock, 1) = 0 Then
            ThreadPool.Execute(WorkerJobCallback, oTCP)
         End If
         oTCP.LastReceive = Now
         Return True
      Catch
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         ClientQuit(oTCP)
         Return False
      End Try
   End Function
   'Send data to client, statistics
   Private Function ClientSend(ByVal oTCP As TCPClient, ByVal oData() As Byte) As Boolean
      Try
         If oTCP.Socket Is Nothing Then Return False 'Closed socket
         If oData Is Nothing OrElse oData.Length <= 0 Then Return True 'Nothing to send

         Dim iStart As Integer = 0
         ' Sends in chunks of at most SendSize. A 2500-byte packet with SendSize 1024 goes out as
         ' 1024, 1024 and 452 bytes.
         Do While iStart < oData.Length
            Dim iSendLen As Integer = Setting.SendSize
            If (oData.Length - iStart) < Setting.SendSize Then iSendLen = (oData.Length - iStart)

            If Setting.DebugMode Then
               Log.Write("(" & oTCP.ConnectionID & ")TCPClient.Send:" & vbCrLf & MTMSTools.GeneralConvert.Bytes2Hex(oData))
            End If

            ' A short send is treated as a broken link: the client is closed and the method
            ' returns False.
            If oTCP.Socket.Send(oData, iStart, iSendLen, System.Net.Sockets.SocketFlags.None) <> iSendLen Then
               Log.Write("(" & oTCP.ConnectionID & ")TCPClient.Send Failed")
               ClientQuit(oTCP)  'unable to send all data
               Return False
            End If
            iStart += iSendLen
            oTCP.TotalSend += iSendLen
            oTCP.LastSend = Now
         Loop
         Return True
      Catch  'Client disconnected
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         Return False
      End Try
   End Function

   'Close client socket
   Private Sub ClientQuit(ByVal oTCP As TCPClient)
      Try
         ' Locks on the client object so concurrent closers run one after another. The Socket
         ' check makes every close after the first a no-op, so ConnectionClose is raised once per
         ' client.
         SyncLock oTCP
            If oTCP.Socket IsNot Nothing Then
               RaiseEvent ConnectionClose(oTCP.RemoteIP & ":" & oTCP.RemotePort, oTCP.ConnectionID)
               Log.Write("ConnectionClose " & oTCP.RemoteIP & ":" & oTCP.RemotePort, oTCP.ConnectionID)
               ' Removal comes before the shutdown so the poll thread stops picking up this
               ' client.
               arrTCPClient.Remove(oTCP)
               Stats.STATICConnectionsOpen = arrTCPClient.Count
               oTCP.Socket.Shutdown(System.Net.Sockets.SocketShutdown.Both)
               oTCP.Socket.Close()
               ' Setting Socket to Nothing is the closed marker that ClientPollReceive, ClientSend
               ' and WorkerJobPooled all test.
               oTCP.Socket = Nothing
            End If
         End SyncLock
      Catch
         Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
      End Try
   End Sub
#End Region


#Region "PrivateClasses"
   'ApplicationSettings
   Private Class SettingPrivate
      Inherits MTMSTools.SettingBase

      Protected Friend ApplicationID As Integer = iDefaultApplicationID
      Protected Friend DebugMode As Boolean '(bool),Running debug output
      Protected Friend MaxClientCount As Integer = 100    '(Integer),MaxClients allowed to connect
      ''' <summary>
      ''' Upper bound, in ms, of the select wait when a poll pass received nothing.
      ''' </summary>
      Protected Friend PollDelayReceive As Integer = 10 '(Integer),(ms)Poll delay for receive data
      Protected Friend ServerPort As Integer = 7777
      Protected Friend ServerIP As String
      ''' <summary>
      ''' Measured from the send and restarted by each LinkControl frame received.
      ''' </summary>
      Protected Friend ResponseTimeout As Integer = 10000 '(ms)Time to wait for a command's response.
      Protected Friend ClientTimeout As Integer = 5000 'ConnectionTimeout for a running command
      Protected Friend CheckTimeouts As Boolean '(Boolean),Enables the job that clears clients
      Protected Friend ConnectionTimeout As Integer = 1200 'Connection timeout before remove (minutes)
      Protected Friend ListenBacklog As Integer = 100
      Protected Friend EncryptionRequired As Boolean 'Server is not accepting plain commands, only encrypted ones
      Protected Friend MTMSID As Integer 'Returned when encryption is needed.
      Protected Friend ThreadPool As Integer  '(Integer),Thread pool size
      ''' <summary>
      ''' Chunk size used by ClientSend. Packets larger than this take several Send calls.
      ''' </summary>
      Protected Friend SendSize As Integer = 1024  'Max data bytes sent in one Send call
   End Class
   'ApplicationStatistics
   Private Class StatsPrivate
      Inherits MTMSTools.StatBagBase

      Protected Friend Connections As Long  'Amount of connects
      Protected Friend ConnectionsDead As Long  'We lost them on the line
      Protected Friend CommandSend As Long
      Protected Friend SecureCommandSend As Long
      Protected Friend CommandSendFailed As Long  'unable to send it
      Protected Friend CommandReceive As Long
      Protected Friend SecureCommandReceive As Long
      Protected Friend ResponseSend As Long
      Protected Friend SecureResponseSend As Long
      Protected Friend ResponseReceive As Long
      Protected Friend ResponseReceiveTimeout As Long 'Timed out waiting for response
      Protected Friend LinkControlSend As Long
      Protected Friend LinkControlReceive As Long
      Protected Friend RemoveReceivedBytes As Long
      Protected Friend EncryptionRequired As Long
      Protected Friend UnknownEncryptionKey As Long
      Protected Friend DecryptionFailed As Long
      Protected Friend UnknownPacket As Long
      Protected Friend CheckTimeouts As Long
      Protected Friend CheckTimeoutsCleanDeadConnection As Long
      Protected Friend ThreadListenDisconnected As Long
      Protected Friend ThreadListenSocket As Long
      Protected Friend ThreadListenNewConnection As Long
      Protected Friend ThreadListenNoConnectionID As Long
      Protected Friend ThreadListenPoolFull As Long 'Max clients already connected to server.
      ''' <summary>
      ''' Set to arrTCPClient.Count after each add or removal, not incremented.
      ''' </summary>
      Protected Friend STATICConnectionsOpen As Long  'Gets updated on connection changes.
   End Class
   'ClientObject
   Private Class TCPClient
      Protected Friend Socket As System.Net.Sockets.Socket
      Protected Friend ReadOnly ReceiveBuffer As New MTMSTools.BufferAllocated(8192) '(MTMSTools.BufferAllocated),Receive buffer
      ''' <summary>
      ''' Starts signaled, so the first taker proceeds. As an AutoResetEvent it admits one holder at
      ''' a time, and the holder must call Set when done.
      ''' </summary>
      Protected Friend ReadOnly ReadyEvent As New System.Threading.AutoResetEvent(True) 'Worker start trigger when ready.
      ''' <summary>
      ''' Starts signaled, so Command's first wait returns at once and then rereads the buffer.
      ''' </summary>
      Protected Friend ReadOnly ReceiveEvent As New System.Threading.AutoResetEvent(True) 'Receipt trigger when bytes are available in the buffer.
      Protected Friend LastSend As Date = Now, LastReceive As Date = Now, LastConnect As Date = Now '(Date)
      Protected Friend TotalReceived As Long = 0, TotalSend As Long = 0  '(Long),Data bytes sent
      Protected Friend ConnectionID As Long '(Long),Reference code to connection ID
      ''' <summary>
      ''' Ticks deadline for a running command handler, 0 when none is running.
      ''' </summary>
      Protected Friend TimeOut As Long = 0
      ''' <summary>
      ''' 0 means no worker. Values are changed with Interlocked.Exchange in the poll and worker
      ''' paths, but Command assigns it directly.
      ''' </summary>
      Protected Friend WorkerRunningLock As Integer '(Integer),Indicates a worker is treating the client

      Protected Friend Sub New(ByVal oSocket As System.Net.Sockets.Socket)
         Socket = oSocket
      End Sub

      ''' <summary>
      ''' Returns "" instead of throwing when the socket is closed or its endpoint is unreadable.
      ''' RemotePort returns 0 in the same case.
      ''' </summary>
      Protected Friend ReadOnly Property RemoteIP() As String
         Get
            Try
               Return CType(Socket.RemoteEndPoint, IPEndPoint).Address.ToString
            Catch
               Return ""
            End Try
         End Get
      End Property
      Protected Friend ReadOnly Property RemotePort() As Integer
         Get
            Try
               Return CType(Socket.RemoteEndPoint, IPEndPoint).Port
            Catch
               Return 0
            End Try
         End Get
      End Property

      'Return last received or send
      Public ReadOnly Property LastActivity() As Date
         Get
            ' The later of the last send and the last receive. On a tie, LastReceive is returned.
            If LastSend > LastReceive Then
               Return LastSend
            End If
            Return LastReceive
         End Get
      End Property
   End Class
#End Region
End Class
