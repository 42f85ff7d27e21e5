''' <summary>
''' Transport of a data port or data sender. The numbers are the ones Settings.xml stores.
''' </summary>
Public Enum dataType
    tcp = 0
    udp = 1
End Enum

''' <summary>
''' The receiving side of a data channel (tcpDataReceive, udpDataReceive).
''' </summary>
Public Interface dChannelReceive
    Event dataReceived(data() As Byte, length As Integer)
    Sub closeConnection()
    Property port As Integer
    Property isConnected As Object
    ReadOnly Property type As dataType
    Property accessList As List(Of accessList)
    Property loggingEnabled As Boolean
    Sub connect()
    Sub disconnect()
    Sub addACL(acl As accessList)
    Sub removeAcl(acl As accessList)
End Interface

''' <summary>
''' One destination of a data channel (tcpDataClientSend, udpDataClientSend).
''' </summary>
Public Interface dChannelSend
    Property enabled As Boolean
    Property isConnected As Boolean
    Property loggingEnabled As Boolean
    ReadOnly Property dataTypeString As String
    Property initMsgString As String
    Property address As String
    Property id As String
    Property name As String
    ReadOnly Property type As dataType
    Property port As Integer
    Property ctlid As Integer
    Property initMsg As Byte()
    Sub connect()
    Sub disconnect()
    Sub send(data() As Byte)
End Interface
