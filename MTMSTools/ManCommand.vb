'A packet on the wire. Frame: &H02, the packet type (1 byte), the payload length N (4 bytes
'big-endian), N payload bytes, &H03.
'Plain payload: ApplicationType, Connection, Command, Status (4 bytes big-endian each), then Data.
'Secure payload: KeyID, TerminalID (4 bytes each, in clear), then the plain payload encrypted with
'AES-GCM: a 12-byte nonce, the 16-byte tag, the ciphertext.
Public Class ManCommand
   Public Enum ePacketType
      Command = 1
      Response = 2
      SecureCommand = 3
      SecureResponse = 4
      SecureCommandLC = 5
      SecureResponseLC = 6
      LinkControl = 7
   End Enum

   Public PacketType As ePacketType
   'Set by callers: this frame layout has no ACU variant
   Public ACUFrame As Boolean
   Public ApplicationType As Integer
   Public Connection As Integer
   Public Command As Integer
   Public Status As Integer
   Public TerminalID As Integer
   Public Data As Byte()
   Private iKeyID As Integer
   Private arrKey As Byte()

   Public Sub SetEncryptionKey(ByVal iKeyID As Integer, ByVal arrKey() As Byte)
      Me.iKeyID = iKeyID
      Me.arrKey = arrKey
   End Sub

   Private Function IsSecure() As Boolean
      Return PacketType >= ePacketType.SecureCommand AndAlso PacketType <= ePacketType.SecureResponseLC
   End Function

   'The frame's bytes, a secure type encrypted with the key set
   Public Function PacketGet() As Byte()
      Dim arrPayload() As Byte = Join(GeneralConvert.Int2Bytes(ApplicationType), GeneralConvert.Int2Bytes(Connection), GeneralConvert.Int2Bytes(Command), GeneralConvert.Int2Bytes(Status), If(Data, New Byte() {}))
      If IsSecure() Then
         Dim arrNonce() As Byte = Security.Cryptography.RandomNumberGenerator.GetBytes(12)
         Dim arrTag(15) As Byte, arrCipher(arrPayload.Length - 1) As Byte
         Using oAes As New Security.Cryptography.AesGcm(arrKey, 16)
            oAes.Encrypt(arrNonce, arrPayload, arrCipher, arrTag)
         End Using
         arrPayload = Join(GeneralConvert.Int2Bytes(iKeyID), GeneralConvert.Int2Bytes(TerminalID), arrNonce, arrTag, arrCipher)
      End If
      Return Join(New Byte() {2, PacketType}, GeneralConvert.Int2Bytes(arrPayload.Length), arrPayload, New Byte() {3})
   End Function

   'Read the frame at the start of oBuffer into the fields and return its length. 0 when it is no
   'whole frame or its payload is too short, and with Status 203 when a secure frame won't decrypt.
   Public Function PacketSet(ByVal oBuffer() As Byte) As Integer
      Dim arrPayload() As Byte = Nothing
      Dim iLength As Integer = ReadFrame(PacketType, arrPayload, oBuffer)
      If arrPayload Is Nothing Then Return 0
      If IsSecure() Then
         If arrPayload.Length < 36 Then Return 0
         TerminalID = GeneralConvert.Bytes2Int(arrPayload, True, 4)
         Dim arrPlain(arrPayload.Length - 37) As Byte
         Try
            Using oAes As New Security.Cryptography.AesGcm(arrKey, 16)
               oAes.Decrypt(arrPayload.Skip(8).Take(12).ToArray, arrPayload.Skip(36).ToArray, arrPayload.Skip(20).Take(16).ToArray, arrPlain)
            End Using
         Catch
            Status = 203
            Return 0
         End Try
         arrPayload = arrPlain
      End If
      If arrPayload.Length < 16 Then Return 0
      ApplicationType = GeneralConvert.Bytes2Int(arrPayload, True, 0)
      Connection = GeneralConvert.Bytes2Int(arrPayload, True, 4)
      Command = GeneralConvert.Bytes2Int(arrPayload, True, 8)
      Status = GeneralConvert.Bytes2Int(arrPayload, True, 12)
      Data = arrPayload.Skip(16).ToArray
      Return iLength
   End Function

   'The frame at the start of oBuffer: its length with its type and payload, 0 while it is not
   'whole, 1 with oPacketData Nothing when oBuffer starts with no valid frame.
   Public Shared Function ReadFrame(ByRef oPacketType As ePacketType, ByRef oPacketData() As Byte, ByVal oBuffer() As Byte) As Integer
      oPacketData = Nothing
      If oBuffer Is Nothing OrElse oBuffer.Length = 0 Then Return 0
      If oBuffer(0) <> 2 Then Return 1
      If oBuffer.Length < 6 Then Return 0
      Dim iLength As Integer = GeneralConvert.Bytes2Int(oBuffer, True, 2)
      If iLength < 0 Then Return 1
      If oBuffer.Length - 7 < iLength Then Return 0
      If oBuffer(iLength + 6) <> 3 Then Return 1
      oPacketType = oBuffer(1)
      oPacketData = oBuffer.Skip(6).Take(iLength).ToArray
      Return iLength + 7
   End Function

   Private Shared Function Join(ByVal ParamArray arrParts()() As Byte) As Byte()
      Return arrParts.SelectMany(Function(arrPart) arrPart).ToArray
   End Function
End Class
