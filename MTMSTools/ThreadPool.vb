'Runs each job on a worker thread: a waiting worker takes it, else a new worker starts. After a job
'a worker waits for the next only while fewer than MaxFree workers wait.
Public Class ThreadPool
   Implements MTMS.MTMSInterface.IStatBag

   Public MaxFree As Integer
   Private bRunning As Boolean
   Private ReadOnly oJobs As New Queue(Of Object())
   Private ReadOnly Stats As New StatsPrivate

   Public Sub New(ByVal iMaxFree As Integer)
      MaxFree = iMaxFree
   End Sub

   Public Sub Start()
      SyncLock oJobs
         bRunning = True
      End SyncLock
   End Sub

   'End the waiting workers. Execute runs nothing until the next Start.
   Public Sub [Stop]()
      SyncLock oJobs
         bRunning = False
         oJobs.Clear()
         Threading.Monitor.PulseAll(oJobs)
      End SyncLock
   End Sub

   Public Sub Execute(ByVal oCallback As Threading.WaitCallback, ByVal oState As Object)
      SyncLock oJobs
         If Not bRunning Then Return
         If oJobs.Count < Stats.WorkersWaiting Then
            oJobs.Enqueue({oCallback, oState})
            Threading.Monitor.Pulse(oJobs)
            Return
         End If
         Stats.WorkersStarted += 1
      End SyncLock
      Dim oWorker As New Threading.Thread(AddressOf Worker)
      oWorker.IsBackground = True
      oWorker.Start(New Object() {oCallback, oState})
   End Sub

   Private Sub Worker(ByVal oJob As Object)
      Do
         Threading.Interlocked.Increment(Stats.JobsRun)
         CType(oJob(0), Threading.WaitCallback).Invoke(oJob(1))
         SyncLock oJobs
            If Not bRunning OrElse Stats.WorkersWaiting >= MaxFree Then Return
            Stats.WorkersWaiting += 1
            While bRunning AndAlso oJobs.Count = 0
               Threading.Monitor.Wait(oJobs)
            End While
            Stats.WorkersWaiting -= 1
            If Not bRunning Then Return
            oJob = oJobs.Dequeue
         End SyncLock
      Loop
   End Sub

   Public Function StatString(ByVal sPrefix As String) As String Implements MTMS.MTMSInterface.IStatBag.StatString
      Return Stats.StatString(sPrefix & ".")
   End Function

   Private Class StatsPrivate
      Inherits StatBagBase

      Protected Friend JobsRun As Long
      Protected Friend WorkersStarted As Long
      Protected Friend WorkersWaiting As Integer
   End Class
End Class
