'The fields of the derived class are the statistics: StatString gives one line for each.
Public MustInherit Class StatBagBase
   Implements MTMS.MTMSInterface.IStatBag

   Public Function StatString(ByVal sPrefix As String) As String Implements MTMS.MTMSInterface.IStatBag.StatString
      Dim sStats As String = ""
      For Each oField As Reflection.FieldInfo In Me.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
         sStats &= sPrefix & oField.Name & "=" & oField.GetValue(Me) & vbCrLf
      Next
      Return sStats
   End Function
End Class
