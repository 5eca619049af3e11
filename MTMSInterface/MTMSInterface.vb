'The interfaces through which a host program loads a server and talks to it.

Public Interface IServer
   ''' <summary>
   ''' Raised for a command the host answers itself: the handler sets oResponse, whose Status and
   ''' Data go back to the terminal in a Response frame, and lConnectionID is the ID of the
   ''' connection the frame came in on.
   ''' </summary>
   Event CommandApplication(ByVal iApplicationType As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
   ''' <summary>
   ''' Raised for a command addressed to the connection lConnection; a handler can pass it on with
   ''' Command and hand that answer back through oResponse.
   ''' </summary>
   Event CommandConnection(ByVal lConnection As Long, ByVal iApplicationType As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
   'The handler gives the new connection its ID through lConnectionID
   Event ConnectionOpen(ByVal sAddress As String, ByRef lConnectionID As Long)
   ''' <summary>
   ''' Raised once for each closed connection, with the ID that its ConnectionOpen handler gave it.
   ''' </summary>
   Event ConnectionClose(ByVal sAddress As String, ByVal lConnectionID As Long)
   Event CommandConnectionNoResponse(ByVal lConnection As Long, ByVal iApplicationType As Integer, ByRef oCommand As IMTMSCommand)

   ReadOnly Property Name() As String
   Property ApplicationID() As Integer
   Function ServerStart() As Boolean
   ''' <summary>
   ''' Closes the open connections, raising ConnectionClose for each one not closed before.
   ''' </summary>
   Function ServerStop() As Boolean
   Function IsConnection(ByVal lConnectionID As Long) As Boolean
   ''' <summary>
   ''' Sends oCommand to the terminal of lConnectionID and waits for its answer: Nothing for an
   ''' unknown connection, and a Status of -1 when no answer comes in time or the command fails.
   ''' </summary>
   Function Command(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, Optional ByVal bReceiveReply As Boolean = True) As IMTMSResponse
   Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean
End Interface

Public Interface ISettings
   Function List() As String()
   Function Read(ByVal sSetting As String) As Object
   Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean
   Function ReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean
End Interface

Public Interface ISettingsProvider
   ReadOnly Property Settings() As ISettings
End Interface

Public Interface IStatBag
   ''' <summary>
   ''' One line for each statistic: the prefix, the name, an equals sign and the value, so callers
   ''' can search for text such as CommandReceive=1.
   ''' </summary>
   Function StatString(ByVal sPrefix As String) As String
End Interface

Public Interface IStatProvider
   ReadOnly Property Stats() As IStatBag
End Interface

Public Interface IMTMSCommand
   ReadOnly Property Command() As Integer
   ReadOnly Property Data() As Byte()
End Interface

Public Interface IMTMSResponse
   ReadOnly Property Status() As Integer
   ReadOnly Property Data() As Byte()
End Interface

Public Class MTMSCommand
   Implements IMTMSCommand

   Public ReadOnly Property Command() As Integer Implements IMTMSCommand.Command
   Public ReadOnly Property Data() As Byte() Implements IMTMSCommand.Data

   Public Sub New(ByVal iCommand As Integer, ByVal arrData() As Byte)
      Command = iCommand
      Data = arrData
   End Sub
End Class

Public Class MTMSResponse
   Implements IMTMSResponse

   'The answer of a command that failed
   Public Shared ReadOnly Status_FAILED As New MTMSResponse(-1, Nothing)

   Public ReadOnly Property Status() As Integer Implements IMTMSResponse.Status
   Public ReadOnly Property Data() As Byte() Implements IMTMSResponse.Data

   Public Sub New(ByVal iStatus As Integer, ByVal arrData() As Byte)
      Status = iStatus
      Data = arrData
   End Sub
End Class

Public Enum SecurityLevel
   Unknown
   Encrypted
End Enum

Public Interface IEncryptionKey
   ReadOnly Property KeyID() As Integer
   ReadOnly Property Key() As Byte()
End Interface

''' <summary>
''' In the host's KeyStore, looking up a key also records the connection's terminal, which
''' TerminalByConnectionID then returns, and 0 for a connection never looked up.
''' </summary>
Public Interface ISecurityKeyProvider
   'iKeyID -1 takes the key pinned to the connection
   Function EncryptionKeyByConnectionID(ByVal iTerminalID As Integer, ByVal lConnectionID As Long, Optional ByVal iKeyID As Integer = -1) As IEncryptionKey
   'iKeyID -1 unpins the connection's key
   Sub SetConnectionKey(ByVal lConnectionID As Long, ByVal iKeyID As Integer)
   ''' <summary>
   ''' KeyStore answers Encrypted only while a key is pinned to the connection, and Unknown
   ''' otherwise.
   ''' </summary>
   Function ConnectionSecurityLevel(ByVal lConnectionID As Long) As SecurityLevel
   Function TerminalByConnectionID(ByVal lConnectionID As Long) As Integer
End Interface
