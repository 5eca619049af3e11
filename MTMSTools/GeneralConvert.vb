Public Class GeneralConvert
   'Pad on the right with spaces to iLen
   Public Shared Function TeeLoppuSpace(ByVal sText As String, ByVal iLen As Integer) As String
      Return sText.PadRight(iLen)
   End Function

   'Pad on the left with sChar to iLen
   Public Shared Function TeeEtuMerkki(ByVal sText As String, ByVal sChar As String, ByVal iLen As Integer) As String
      Return sText.PadLeft(iLen, sChar(0))
   End Function

   'The hex of the first iLen bytes, all of them when iLen is left out
   Public Shared Function Bytes2Hex(ByVal arrData() As Byte, Optional ByVal iLen As Integer = -1) As String
      If iLen < 0 Then iLen = arrData.Length
      Return Convert.ToHexString(arrData, 0, iLen)
   End Function

   Public Shared Function Byte2Hex(ByVal b As Byte) As String
      Return b.ToString("X2")
   End Function

   '4 bytes, big-endian
   Public Shared Function Int2Bytes(ByVal i As Integer) As Byte()
      Return BitConverter.GetBytes(Net.IPAddress.HostToNetworkOrder(i))
   End Function

   'The Int32 of the 4 bytes at iStart
   Public Shared Function Bytes2Int(ByVal arrData() As Byte, Optional ByVal bBigEndian As Boolean = True, Optional ByVal iStart As Integer = 0) As Integer
      Dim i As Integer = BitConverter.ToInt32(arrData, iStart)
      If bBigEndian Then Return Net.IPAddress.NetworkToHostOrder(i)
      Return i
   End Function
End Class
