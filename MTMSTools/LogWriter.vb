'Writes one line an entry: time, short name, the connection ID when not 0, the kind, the text.
Public Class LogWriter
   Private ReadOnly sName As String
   Public ShortName As String
   'Where the lines go, standard output while none is set
   Public TargetLog As System.IO.TextWriter
   Public ReadOnly Stats As New StatsPrivate

   Public Sub New(ByVal sName As String, ByVal sShortName As String)
      Me.sName = sName
      ShortName = sShortName
   End Sub

   Public Sub Write(ByVal sText As String, Optional ByVal lConnectionID As Long = 0)
      Stats.Write += 1
      WriteLine("Write", sText, lConnectionID)
   End Sub

   Public Sub Warning(ByVal sText As String, Optional ByVal lConnectionID As Long = 0)
      Stats.Warning += 1
      WriteLine("Warning", sText, lConnectionID)
   End Sub

   Public Sub [Error](ByVal sText As String, Optional ByVal lConnectionID As Long = 0)
      Stats.Error += 1
      WriteLine("Error", sText, lConnectionID)
   End Sub

   'Log the exception that the calling Catch handles
   Public Sub AppError(ByVal sMethod As String)
      Stats.AppError += 1
      WriteLine("AppError", sName & "." & sMethod & ": " & Err.Description, 0)
   End Sub

   Private Sub WriteLine(ByVal sKind As String, ByVal sText As String, ByVal lConnectionID As Long)
      Dim sLine As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & ShortName
      If lConnectionID <> 0 Then sLine &= " (" & lConnectionID & ")"
      SyncLock Stats
         Call If(TargetLog, Console.Out).WriteLine(sLine & " " & sKind & ": " & sText)
      End SyncLock
   End Sub

   'The count of lines of each kind
   Public Class StatsPrivate
      Inherits StatBagBase

      Protected Friend Write As Long
      Protected Friend Warning As Long
      Protected Friend [Error] As Long
      Protected Friend AppError As Long
   End Class
End Class
