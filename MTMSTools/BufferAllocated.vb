'Bytes held in order, in an array that grows as needed. One thread may write while another reads.
Public Class BufferAllocated
   Private arrBuffer() As Byte
   Private iHeld As Integer

   Public Sub New(ByVal iSize As Integer)
      ReDim arrBuffer(iSize - 1)
   End Sub

   Public ReadOnly Property Len() As Integer
      Get
         SyncLock Me
            Return iHeld
         End SyncLock
      End Get
   End Property

   'Append the first iLen bytes of arrData
   Public Sub Write(ByVal arrData() As Byte, ByVal iLen As Integer)
      SyncLock Me
         If iHeld + iLen > arrBuffer.Length Then ReDim Preserve arrBuffer(Math.Max(arrBuffer.Length * 2, iHeld + iLen) - 1)
         Array.Copy(arrData, 0, arrBuffer, iHeld, iLen)
         iHeld += iLen
      End SyncLock
   End Sub

   'A copy of all held bytes, Nothing when empty
   Public Function Peek() As Byte()
      SyncLock Me
         If iHeld = 0 Then Return Nothing
         Return arrBuffer.Take(iHeld).ToArray
      End SyncLock
   End Function

   'Remove and return the first iLen bytes, all of them when iLen is left out
   Public Function Read(Optional ByVal iLen As Integer = -1) As Byte()
      SyncLock Me
         If iLen < 0 OrElse iLen > iHeld Then iLen = iHeld
         Dim arrData() As Byte = arrBuffer.Take(iLen).ToArray
         Array.Copy(arrBuffer, iLen, arrBuffer, 0, iHeld - iLen)
         iHeld -= iLen
         Return arrData
      End SyncLock
   End Function
End Class
