''' <summary>
''' Runs a test host over loopback TCP with a stub key provider that knows only key 1 of terminal
''' 1001, and checks secure packets end to end. The provider's Pinned map records the key ID the
''' host ties to each connection. EchoServer answers every application command with its own data, so
''' each secure round trip can be checked by decrypting the reply. The tests then check the error
''' statuses for a missing provider, an unknown key ID and a wrong key. They also check that
''' host-initiated commands follow the pinned key: sent secure while key 1 is pinned, and plain once
''' a plain packet arrives.
''' </summary>
Public Class SecureTests
   ''' <summary>
   ''' Bytes 1 to 16, shared by the provider and every terminal call, so both ends encrypt and
   ''' decrypt with the same key.
   ''' </summary>
   Private Shared ReadOnly arrKey() As Byte = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray

   'The host's key store: key 1 of terminal 1001, and the key pinned to each connection
   Private Class KeyProvider
      Implements MTMSInterface.ISecurityKeyProvider, MTMSInterface.IEncryptionKey

      ''' <summary>
      ''' Connection ID to pinned key ID; the test expects -1 here after a decryption failure, which
      ''' ConnectionSecurityLevel reads as unpinned.
      ''' </summary>
      Public ReadOnly Pinned As New Concurrent.ConcurrentDictionary(Of Long, Integer)

      Public Function EncryptionKeyByConnectionID(ByVal iTerminalID As Integer, ByVal lConnectionID As Long, Optional ByVal iKeyID As Integer = -1) As MTMSInterface.IEncryptionKey Implements MTMSInterface.ISecurityKeyProvider.EncryptionKeyByConnectionID
         ' With no key ID given, the pinned one is used; if nothing is pinned, TryGetValue sets
         ' iKeyID to 0, so the lookup below returns Nothing.
         If iKeyID = -1 Then Pinned.TryGetValue(lConnectionID, iKeyID)
         ' The provider is itself the single key it hands out.
         If iTerminalID = 1001 AndAlso iKeyID = 1 Then Return Me
         Return Nothing
      End Function
      Public Sub SetConnectionKey(ByVal lConnectionID As Long, ByVal iKeyID As Integer) Implements MTMSInterface.ISecurityKeyProvider.SetConnectionKey
         Pinned(lConnectionID) = iKeyID
      End Sub
      Public Function ConnectionSecurityLevel(ByVal lConnectionID As Long) As MTMSInterface.SecurityLevel Implements MTMSInterface.ISecurityKeyProvider.ConnectionSecurityLevel
         ' A missing entry and a -1 entry both read as Unknown; any other value counts as
         ' Encrypted.
         Return If(Pinned.GetValueOrDefault(lConnectionID, -1) = -1, MTMSInterface.SecurityLevel.Unknown, MTMSInterface.SecurityLevel.Encrypted)
      End Function
      Public Function TerminalByConnectionID(ByVal lConnectionID As Long) As Integer Implements MTMSInterface.ISecurityKeyProvider.TerminalByConnectionID
         ' Every connection maps to terminal 1001, the TerminalID that Terminal.Send stamps on
         ' each packet.
         Return 1001
      End Function
      Public ReadOnly Property KeyID() As Integer Implements MTMSInterface.IEncryptionKey.KeyID
         Get
            Return 1
         End Get
      End Property
      Public ReadOnly Property Key() As Byte() Implements MTMSInterface.IEncryptionKey.Key
         Get
            Return arrKey
         End Get
      End Property
   End Class

   ''' <summary>
   ''' With Nothing, no "security" setting is written, which lets a test run the host without a
   ''' provider.
   ''' </summary>
   Private Shared Function EchoServer(ByVal oProvider As KeyProvider) As TestServer
      Dim oTest As New TestServer
      If oProvider IsNot Nothing Then oTest.Server.Settings.Write("security", oProvider)
      ' Status 0 with the command's own data, so a decrypted reply must equal what was sent.
      AddHandler oTest.Server.CommandApplication, Sub(iApplicationType As Integer, lConnectionID As Long, ByRef oCommand As MTMSInterface.IMTMSCommand, ByRef oResponse As MTMSInterface.IMTMSResponse) oResponse = New MTMSInterface.MTMSResponse(0, oCommand.Data)
      Return oTest
   End Function

   <Fact>
   Public Sub SecureCommandIsAnsweredUnderItsKey()
      Dim oProvider As New KeyProvider
      Using oTest As TestServer = EchoServer(oProvider)
         Dim oTerminal As Terminal = oTest.Connect(1)
         oTerminal.Send(ManCommand.ePacketType.SecureCommand, 5, "abc", 0, arrKey)
         Dim oResponse As ManCommand = oTerminal.Receive(arrKey)
         Assert.Equal({ManCommand.ePacketType.SecureResponse, 0, 1001}, {oResponse.PacketType, oResponse.Status, oResponse.TerminalID})
         Assert.Equal("abc", Text.Encoding.ASCII.GetString(oResponse.Data))
         ' The first good secure command leaves connection 1 pinned to key 1.
         Assert.Equal(1, oProvider.Pinned(1))
         oTerminal.Send(ManCommand.ePacketType.SecureCommandLC, 5, "lc", 0, arrKey)
         Assert.Equal(ManCommand.ePacketType.SecureResponseLC, oTerminal.Receive(arrKey).PacketType)
      End Using
   End Sub

   <Fact>
   Public Sub ErrorAnswersAndCommandUnderThePinnedKey()
      ' Without a provider the host answers a secure command with a plain Response of status 10,
      ' so it is read without a key.
      Using oTest As TestServer = EchoServer(Nothing)
         Dim oTerminal As Terminal = oTest.Connect(1)
         oTerminal.Send(ManCommand.ePacketType.SecureCommand, 5, "abc", 0, arrKey)
         Dim oNoProvider As ManCommand = oTerminal.Receive()
         Assert.Equal({ManCommand.ePacketType.Response, 10}, {oNoProvider.PacketType, oNoProvider.Status})
      End Using
      Dim oProvider As New KeyProvider
      Using oTest As TestServer = EchoServer(oProvider)
         Dim oTerminal As Terminal = oTest.Connect(1)
         ' Key ID 9 is unknown to the provider: the test expects status 201, yet 9 is still
         ' pinned.
         oTerminal.Send(ManCommand.ePacketType.SecureCommand, 5, "abc", 0, arrKey, 9)
         Assert.Equal(201, oTerminal.Receive().Status)
         Assert.Equal(9, oProvider.Pinned(1))
         ' A different 16-byte key under key ID 1 fails decryption with status 203 and resets the
         ' pin to -1.
         oTerminal.Send(ManCommand.ePacketType.SecureCommand, 5, "abc", 0, New Byte(15) {})
         Assert.Equal(203, oTerminal.Receive().Status)
         Assert.Equal(-1, oProvider.Pinned(1))
         Assert.Contains("UnknownEncryptionKey=1", oTest.Stats)
         Assert.Contains("DecryptionFailed=1", oTest.Stats)

         'With key 1 pinned, the host's command goes out secure and the secure answer is read
         oTerminal.Send(ManCommand.ePacketType.SecureCommand, 5, "abc", 0, arrKey)
         oTerminal.Receive(arrKey)
         ' Run on the pool because the call returns only after the terminal answers, and this
         ' thread must receive and answer the command.
         Dim oCommand As Task(Of MTMSInterface.IMTMSResponse) = Task.Run(Function() oTest.Server.Command(1, 7, New MTMSInterface.MTMSCommand(6, {1})))
         Dim oSent As ManCommand = oTerminal.Receive(arrKey)
         Assert.Equal({ManCommand.ePacketType.SecureCommand, 6}, {oSent.PacketType, oSent.Command})
         ' The task's result carries the decrypted payload of this secure answer.
         oTerminal.Send(ManCommand.ePacketType.SecureResponse, 6, "secret", 0, arrKey)
         Assert.Equal("secret", Text.Encoding.ASCII.GetString(oCommand.Result.Data))

         'A plain packet unpins the key: commands go out plain again
         oTerminal.Send(ManCommand.ePacketType.Command, 5, "plain")
         ' Drains the echo of the plain command before the host's next command is read.
         oTerminal.Receive()
         oCommand = Task.Run(Function() oTest.Server.Command(1, 7, New MTMSInterface.MTMSCommand(6, {1})))
         Assert.Equal(ManCommand.ePacketType.Command, oTerminal.Receive().PacketType)
         ' A plain Response with status 0 completes the waiting command task.
         oTerminal.Send(ManCommand.ePacketType.Response, 6, "")
         Assert.Equal(0, oCommand.Result.Status)
      End Using
   End Sub
End Class
