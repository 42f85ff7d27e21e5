' Wraps one Ember+ socket connection. Bytes passed to Read go into a GlowReader, and each decoded
' GlowContainer root is handed to the registry's ReadGlow along with the delay units and logger.
' Write encodes a container into framed packages that are sent straight to the socket, and
' keep-alive requests are answered on that socket too. A failed send asks the owning GlowListener
' to close this client. _sync guards short snapshots of the reader, socket and host, so Dispose
' can detach them while other threads use them.
Imports BerLib
Imports EmberLib
Imports EmberLib.Framing
Imports EmberLib.Glow
Imports EmberLib.Glow.Framing
Imports EmberLib.Glow.Types
Imports System.Net.Sockets
Imports log4net

Public Class EmberClient : Implements IDisposable


    Public Property Host As GlowListener

    Public Property Socket As Socket

    Public Property MaxPackageLength As Integer

    Public Property Registry As RegistryProvider


    Public subscribedlist As New List(Of SubscribedLeaf)

    Private _reader As GlowReader

    Private _sync As Object = New Object()

    Public delayunits As List(Of DelayUnit)

    Public logger As ILog
    Public Sub New(host As GlowListener, socket As Socket, maxPackageLength As Integer, registry As RegistryProvider, delayunits As List(Of DelayUnit), ByVal logger As ILog)
        Me.Host = host
        Me.Socket = socket
        Me.MaxPackageLength = maxPackageLength
        Me.Registry = registry
        Me.delayunits = delayunits
        Me.logger = logger
        ' Both callbacks and both error handlers are attached before any bytes can arrive through
        ' Read.
        Me._reader = New GlowReader(AddressOf GlowReader_RootReady, AddressOf GlowReader_KeepAliveRequestReceived)
        AddHandler Me._reader.Error, AddressOf GlowReader_Error
        AddHandler Me._reader.FramingError, AddressOf GlowReader_FramingError
    End Sub

    ''' <summary>
    ''' After Dispose clears _reader, the snapshot is Nothing and incoming bytes are dropped rather
    ''' than reaching a disposed reader.
    ''' </summary>
    Public Sub Read(buffer As Byte(), count As Integer)
        Dim reader As GlowReader
        SyncLock Me._sync
            reader = Me._reader
        End SyncLock
        If reader IsNot Nothing Then
            reader.ReadBytes(buffer, 0, count)
        End If
    End Sub

    ''' <summary>
    ''' Each call builds a fresh GlowOutput whose callback sends every framed package. Finish is
    ''' called after Encode to complete the output.
    ''' </summary>
    Public Sub Write(glow As GlowContainer)
        Dim output = Me.CreateOutput()

        glow.Encode(output)

        output.Finish()
    End Sub

    ''' <summary>
    ''' A root that is not a GlowContainer is only written to the console.
    ''' </summary>
    Private Sub GlowReader_RootReady(sender As Object, e As AsyncDomReader.RootReadyArgs)
        Dim root = TryCast(e.Root, GlowContainer)

        If root IsNot Nothing Then
            Me.Registry.ReadGlow(root, Me, Me.delayunits, Me.logger)
            Return
        End If
        Console.WriteLine("Unexpected Ember Root: {0} ({1})", e.Root, e.Root.[GetType]())
    End Sub

    Private Sub GlowReader_Error(sender As Object, e As GlowReader.ErrorArgs)
        Console.WriteLine("GlowReader error {0}: {1}", e.ErrorCode, e.Message)
    End Sub

    Private Sub GlowReader_FramingError(sender As Object, e As FramingReader.FramingErrorArgs)
        Console.WriteLine("GlowReader framing error: {0}", e.Message)
    End Sub

    ''' <summary>
    ''' The framing layer supplies the response bytes. If the send fails, the error is logged when a
    ''' logger exists, and the host closes this client.
    ''' </summary>
    Private Sub GlowReader_KeepAliveRequestReceived(sender As Object, e As FramingReader.KeepAliveRequestReceivedArgs)
        Dim currentSocket As Socket
        SyncLock Me._sync
            currentSocket = Me.Socket
        End SyncLock
        If currentSocket IsNot Nothing Then
            Try
                currentSocket.Send(e.Response, e.ResponseLength, SocketFlags.None)
            Catch ex As SocketException
                If Not IsNothing(logger) Then logger.Error("[EMBER+ TX ERROR] keep-alive send failed - " & ex.Message)
                If Me.Host IsNot Nothing Then
                    Me.Host.CloseClient(Me)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Host is snapshotted together with Socket. After Dispose sets Host to Nothing, a failed send
    ''' therefore no longer calls CloseClient. Unlike the keep-alive path, failures here are not
    ''' logged.
    ''' </summary>
    Private Function CreateOutput() As GlowOutput
        Return New GlowOutput(True, Me.MaxPackageLength, 0, Sub(sender, e)
                                                                Dim currentSocket As Socket
                                                                Dim currentHost As GlowListener
                                                                SyncLock Me._sync
                                                                    currentSocket = Me.Socket
                                                                    currentHost = Me.Host
                                                                End SyncLock
                                                                If currentSocket IsNot Nothing Then
                                                                    Try
                                                                        e.FramedPackage(e.FramedPackageLength - 1) = &HFF
                                                                        currentSocket.Send(e.FramedPackage, e.FramedPackageLength, SocketFlags.None)
                                                                    Catch ex As SocketException
                                                                        If currentHost IsNot Nothing Then
                                                                            currentHost.CloseClient(Me)
                                                                        End If
                                                                    End Try
                                                                End If
                                                            End Sub)
    End Function

    ''' <summary>
    ''' Hex digit pairs are parsed at each even index. For example, "0AFF" reads indices 0 and 2,
    ''' giving &amp;H0A and &amp;HFF. An odd length makes the last Substring throw.
    ''' </summary>
    Public Shared Function StringToByteArray(ByVal hex As String) As Byte()

        Return Enumerable.Range(0, hex.Length).Where(Function(x) x Mod 2 = 0).[Select](Function(x) Convert.ToByte(hex.Substring(x, 2), 16)).ToArray()

    End Function

    ''' <summary>
    ''' The references are taken and cleared under the lock, then closed outside it. Socket is not
    ''' cleared, and an exception from Close is swallowed so the reader still gets disposed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim currentSocket As Socket
        Dim reader As GlowReader
        SyncLock Me._sync
            currentSocket = Me.Socket
            reader = Me._reader
            Me._reader = Nothing
            Me.Host = Nothing
        End SyncLock
        If currentSocket IsNot Nothing Then
            Try
                currentSocket.Close()
            Catch ex As Exception
            End Try
        End If
        If reader IsNot Nothing Then
            reader.Dispose()
        End If
    End Sub
End Class
