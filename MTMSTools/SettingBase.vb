'The fields of the derived class are the settings, read and written by name.
Public MustInherit Class SettingBase
   Private Const SettingFields As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.IgnoreCase

   Public Function List() As String()
      Return Me.GetType.GetFields(SettingFields).Select(Function(oField) oField.Name).ToArray
   End Function

   'The setting's value, Nothing for an unknown name
   Public Function Read(ByVal sName As String) As Object
      Dim oField As Reflection.FieldInfo = Me.GetType.GetField(sName, SettingFields)
      If oField Is Nothing Then Return Nothing
      Return oField.GetValue(Me)
   End Function

   'False for an unknown name or a value that does not convert to the setting's type
   Public Function Write(ByVal sName As String, ByVal oValue As Object) As Boolean
      Dim oField As Reflection.FieldInfo = Me.GetType.GetField(sName, SettingFields)
      If oField Is Nothing Then Return False
      Try
         oField.SetValue(Me, CTypeDynamic(oValue, oField.FieldType))
         Return True
      Catch
         Return False
      End Try
   End Function

   'Write each child element of oNode as the setting of its name, True when all were taken
   Public Shared Function ReadXMLTo(ByVal oNode As System.Xml.XmlNode, ByVal oSettings As MTMS.MTMSInterface.ISettings) As Boolean
      Dim bAll As Boolean = True
      For Each oElement As System.Xml.XmlNode In oNode.ChildNodes
         If oElement.NodeType = System.Xml.XmlNodeType.Element AndAlso Not oSettings.Write(oElement.Name, oElement.InnerText) Then bAll = False
      Next
      Return bAll
   End Function
End Class
