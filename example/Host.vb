'The host's part, as the program that loads this server would play it: starts the TCP server with
'the settings file named on the command line, gives each connection its ID, answers the terminals'
'commands and keeps their keys. An empty line prints the stats; quit, or the end of input, stops.
Module Host
   Private WithEvents oServer As New Server.TCP
   Private lLastConnectionID As Long

   Sub Main(ByVal args() As String)
      Dim oXML As New System.Xml.XmlDocument
      oXML.Load(args(0))
      oServer.Settings.Write("log", Console.Out)
      oServer.Settings.ReadXML(oXML.DocumentElement.SelectSingleNode("ServerTCP"))
      Dim oKeys As System.Xml.XmlNodeList = oXML.DocumentElement.SelectNodes("Key")
      If oKeys.Count > 0 Then oServer.Settings.Write("security", New KeyStore(oKeys))
      oServer.ServerStart()
      Dim sLine As String = Console.ReadLine
      While sLine IsNot Nothing AndAlso sLine <> "quit"
         If sLine = "" Then Console.WriteLine(oServer.Settings.Read("stats"))
         sLine = Console.ReadLine
      End While
      oServer.ServerStop()
   End Sub

   Private Sub Server_ConnectionOpen(ByVal sAddress As String, ByRef lConnectionID As Long) Handles oServer.ConnectionOpen
      lConnectionID = Threading.Interlocked.Increment(lLastConnectionID)
   End Sub

   'Answer status 0 with the command's own data
   Private Sub Server_CommandApplication(ByVal iApplicationType As Integer, ByVal lConnectionID As Long, ByRef oCommand As MTMSInterface.IMTMSCommand, ByRef oResponse As MTMSInterface.IMTMSResponse) Handles oServer.CommandApplication
      oResponse = New MTMSInterface.MTMSResponse(0, oCommand.Data)
   End Sub

   'Forward the command to the terminal of that connection and hand its answer back
   Private Sub Server_CommandConnection(ByVal lConnection As Long, ByVal iApplicationType As Integer, ByRef oCommand As MTMSInterface.IMTMSCommand, ByRef oResponse As MTMSInterface.IMTMSResponse) Handles oServer.CommandConnection
      oResponse = oServer.Command(lConnection, iApplicationType, oCommand)
      If oResponse Is Nothing Then oResponse = MTMSInterface.MTMSResponse.Status_FAILED
   End Sub

   'The terminals' keys of the settings file (<Key Terminal="1001" ID="1">hex</Key>), and each
   'connection's terminal and pinned key
   Private Class KeyStore
      Implements MTMSInterface.ISecurityKeyProvider

      Private ReadOnly oKeys As New Dictionary(Of String, EncryptionKey)
      Private ReadOnly oTerminals As New Concurrent.ConcurrentDictionary(Of Long, Integer)
      Private ReadOnly oPinned As New Concurrent.ConcurrentDictionary(Of Long, Integer)

      Public Sub New(ByVal oNodes As System.Xml.XmlNodeList)
         For Each oNode As System.Xml.XmlElement In oNodes
            oKeys(oNode.GetAttribute("Terminal") & "/" & oNode.GetAttribute("ID")) = New EncryptionKey(oNode.GetAttribute("ID"), Convert.FromHexString(oNode.InnerText))
         Next
      End Sub

      Public Function EncryptionKeyByConnectionID(ByVal iTerminalID As Integer, ByVal lConnectionID As Long, Optional ByVal iKeyID As Integer = -1) As MTMSInterface.IEncryptionKey Implements MTMSInterface.ISecurityKeyProvider.EncryptionKeyByConnectionID
         oTerminals(lConnectionID) = iTerminalID
         If iKeyID = -1 AndAlso Not oPinned.TryGetValue(lConnectionID, iKeyID) Then Return Nothing
         Dim oKey As EncryptionKey = Nothing
         oKeys.TryGetValue(iTerminalID & "/" & iKeyID, oKey)
         Return oKey
      End Function

      Public Sub SetConnectionKey(ByVal lConnectionID As Long, ByVal iKeyID As Integer) Implements MTMSInterface.ISecurityKeyProvider.SetConnectionKey
         If iKeyID = -1 Then oPinned.TryRemove(lConnectionID, iKeyID) Else oPinned(lConnectionID) = iKeyID
      End Sub

      Public Function ConnectionSecurityLevel(ByVal lConnectionID As Long) As MTMSInterface.SecurityLevel Implements MTMSInterface.ISecurityKeyProvider.ConnectionSecurityLevel
         If oPinned.ContainsKey(lConnectionID) Then Return MTMSInterface.SecurityLevel.Encrypted
         Return MTMSInterface.SecurityLevel.Unknown
      End Function

      Public Function TerminalByConnectionID(ByVal lConnectionID As Long) As Integer Implements MTMSInterface.ISecurityKeyProvider.TerminalByConnectionID
         Dim iTerminalID As Integer
         oTerminals.TryGetValue(lConnectionID, iTerminalID)
         Return iTerminalID
      End Function
   End Class

   Private Class EncryptionKey
      Implements MTMSInterface.IEncryptionKey

      Public ReadOnly Property KeyID() As Integer Implements MTMSInterface.IEncryptionKey.KeyID
      Public ReadOnly Property Key() As Byte() Implements MTMSInterface.IEncryptionKey.Key

      Public Sub New(ByVal iKeyID As Integer, ByVal arrKey() As Byte)
         KeyID = iKeyID
         Key = arrKey
      End Sub
   End Class
End Module
