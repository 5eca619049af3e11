Partial Public Class TCP
#Region "ThreadCheckTimeouts"
   'About once a second: a link-control packet to each client whose command handler runs past
   'ClientTimeout, and close the clients idle for more than ConnectionTimeout minutes.
   Private Sub ThreadCheckTimeouts()
      Log.Write("Thread Check Timeouts started")
      While bApplicationRunning
         Try
            Stats.CheckTimeouts += 1
            For Each oTCPClient As TCPClient In arrTCPClient
               Dim lTimeOut As Long = oTCPClient.TimeOut
               If lTimeOut <> 0 AndAlso Now.Ticks > lTimeOut Then
                  ClientSend(oTCPClient, ClientLinkControl)
                  Stats.LinkControlSend += 1
                  ' Moved on only while the handler still runs, which sets TimeOut to 0 when done.
                  System.Threading.Interlocked.CompareExchange(oTCPClient.TimeOut, lTimeOut + Setting.ClientTimeout * TimeSpan.TicksPerMillisecond, lTimeOut)
               End If
               If Now.Subtract(oTCPClient.LastActivity).TotalMinutes > Setting.ConnectionTimeout Then
                  ClientQuit(oTCPClient)
                  Stats.CheckTimeoutsCleanDeadConnection += 1
               End If
            Next
         Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
         End Try
         System.Threading.Thread.Sleep(1000)
      End While
      Log.Write("Thread Check Timeouts stopped")
   End Sub
#End Region
End Class
