'A thread-safe list. For Each runs over a copy taken when the loop starts, so a loop may remove
'the item it is on.
Public Class SafeCollection
   Implements IEnumerable

   Private ReadOnly arrItems As New ArrayList

   Public Sub Add(ByVal oItem As Object)
      SyncLock arrItems
         arrItems.Add(oItem)
      End SyncLock
   End Sub

   Public Sub Remove(ByVal oItem As Object)
      SyncLock arrItems
         arrItems.Remove(oItem)
      End SyncLock
   End Sub

   Public ReadOnly Property Count() As Integer
      Get
         SyncLock arrItems
            Return arrItems.Count
         End SyncLock
      End Get
   End Property

   Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      SyncLock arrItems
         Return arrItems.ToArray.GetEnumerator
      End SyncLock
   End Function
End Class
