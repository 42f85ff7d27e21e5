' Stand-in for the Ember+ library (EmberLib and BerLib), which is not served. It does the S101 framing
' (BOF 0xFE, EOF 0xFF, escape 0xFD with XOR 0x20, CRC-CCITT) and the keep-alive request and answer, and
' reads and writes Glow in BER as the Ember+ specification defines it, but only the part the service
' uses: Root, RootElementCollection, QualifiedNode and QualifiedParameter (and the nested Node and
' Parameter a consumer may send), ElementCollection and Command (subscribe, unsubscribe, getDirectory);
' node identifier and description, parameter identifier, value (boolean, integer, UTF8String) and
' access. Other elements and fields are skipped. It is NOT a full Glow codec: no matrix, function,
' stream or template. Only the types and members the service calls are here.
Imports System.IO
Imports System.Text

Namespace BerLib

    ''' <summary>Single-byte tag, BER length (short or long form; indefinite on read), content.</summary>
    Public NotInheritable Class BerTlv

        Public Shared Sub Write(output As Stream, tag As Integer, content As Byte())
            output.WriteByte(CByte(tag))
            If content.Length < &H80 Then
                output.WriteByte(CByte(content.Length))
            Else
                Dim len As Byte() = BitConverter.GetBytes(content.Length)
                Dim n As Integer = If(content.Length > &HFFFFFF, 4, If(content.Length > &HFFFF, 3, If(content.Length > &HFF, 2, 1)))
                output.WriteByte(CByte(&H80 Or n))
                For i As Integer = n - 1 To 0 Step -1
                    output.WriteByte(len(i))
                Next
            End If
            output.Write(content, 0, content.Length)
        End Sub

        Public Shared Function Tlv(tag As Integer, content As Byte()) As Byte()
            Dim ms As New MemoryStream
            Write(ms, tag, content)
            Return ms.ToArray()
        End Function

        ''' <summary>Reads one TLV at pos and moves pos past it; throws on data that ends early.</summary>
        Public Shared Function Read(data As Byte(), ByRef pos As Integer, ByRef tag As Integer) As Byte()
            tag = data(pos)
            Dim length As Integer = data(pos + 1)
            pos += 2
            If length = &H80 Then
                ' indefinite form (constructed values): the TLVs inside run to the end-of-contents 00 00
                Dim start As Integer = pos, inner As Integer
                While data(pos) <> 0 OrElse data(pos + 1) <> 0
                    Read(data, pos, inner)
                End While
                pos += 2
                Return data.Skip(start).Take(pos - 2 - start).ToArray()
            ElseIf (length And &H80) <> 0 Then
                Dim n As Integer = length And &H7F
                length = 0
                For i As Integer = 1 To n
                    length = (length << 8) Or data(pos)
                    pos += 1
                Next
            End If
            If length < 0 OrElse pos + length > data.Length Then Throw New InvalidDataException("TLV length past the end of the data")
            Dim content(length - 1) As Byte
            Array.Copy(data, pos, content, 0, length)
            pos += length
            Return content
        End Function

        ''' <summary>The TLVs one after another in data, each as its tag and content.</summary>
        Public Shared Function ReadAll(data As Byte()) As List(Of (Tag As Integer, Content As Byte()))
            Dim list As New List(Of (Tag As Integer, Content As Byte()))
            Dim pos As Integer = 0, tag As Integer
            While pos < data.Length
                Dim content As Byte() = Read(data, pos, tag)
                list.Add((tag, content))
            End While
            Return list
        End Function

        ''' <summary>An INTEGER TLV, in the fewest bytes of two's complement.</summary>
        Public Shared Function IntegerTlv(value As Integer) As Byte()
            Dim b As Byte() = BitConverter.GetBytes(value).Reverse().ToArray()
            Dim n As Integer = 0
            While n < 3 AndAlso ((b(n) = 0 AndAlso b(n + 1) < &H80) OrElse (b(n) = &HFF AndAlso b(n + 1) >= &H80))
                n += 1
            End While
            Return Tlv(2, b.Skip(n).ToArray())
        End Function

        Public Shared Function ReadInteger(content As Byte()) As Integer
            Dim value As Integer = If(content(0) >= &H80, -1, 0)
            For Each b As Byte In content
                value = (value << 8) Or b
            Next
            Return value
        End Function
    End Class

End Namespace

Namespace EmberLib

    Public Class AsyncDomReader

        Public Class RootReadyArgs : Inherits EventArgs
            Public Property Root As Object
            Public Sub New(root As Object)
                Me.Root = root
            End Sub
        End Class
    End Class

End Namespace

Namespace EmberLib.Framing

    ''' <summary>S101 constants, CRC and frame writer.</summary>
    Public NotInheritable Class S101
        Public Const BOF As Byte = &HFE
        Public Const EOF As Byte = &HFF
        Public Const CE As Byte = &HFD
        Public Const XorCE As Byte = &H20
        ''' <summary>Bytes from here up are escaped inside a frame.</summary>
        Public Const Invalid As Byte = &HF8
        Public Const MessageEmber As Byte = &HE
        Public Const CommandEmber As Byte = 0
        Public Const CommandKeepAliveRequest As Byte = 1
        Public Const CommandKeepAliveResponse As Byte = 2
        Public Const Version As Byte = 1
        Public Const FlagFirst As Byte = &H80
        Public Const FlagLast As Byte = &H40
        Public Const DtdGlow As Byte = 1
        ''' <summary>What the CRC over data plus its own two bytes leaves when nothing is corrupt.</summary>
        Public Const CrcGood As UShort = &HF0B8

        ''' <summary>CRC-CCITT, reflected polynomial 0x8408, initial 0xFFFF (the receiver's check value).</summary>
        Public Shared Function Crc(data As Byte(), offset As Integer, count As Integer) As UShort
            Dim value As Integer = &HFFFF
            For i As Integer = offset To offset + count - 1
                value = value Xor data(i)
                For b As Integer = 1 To 8
                    If (value And 1) <> 0 Then
                        value = (value >> 1) Xor &H8408
                    Else
                        value >>= 1
                    End If
                Next
            Next
            Return CUShort(value)
        End Function

        ''' <summary>BOF, the data and its complemented CRC (low byte first) with every byte from 0xF8 escaped, EOF.</summary>
        Public Shared Function Frame(data As Byte(), count As Integer) As Byte()
            Dim crcValue As Integer = (Not Crc(data, 0, count)) And &HFFFF
            Dim ms As New MemoryStream
            ms.WriteByte(BOF)
            For i As Integer = 0 To count + 1
                Dim b As Byte = If(i < count, data(i), If(i = count, CByte(crcValue And &HFF), CByte(crcValue >> 8)))
                If b >= Invalid Then
                    ms.WriteByte(CE)
                    ms.WriteByte(b Xor XorCE)
                Else
                    ms.WriteByte(b)
                End If
            Next
            ms.WriteByte(EOF)
            Return ms.ToArray()
        End Function

        Public Shared Function KeepAlive(command As Byte, slot As Byte) As Byte()
            Dim data As Byte() = {slot, MessageEmber, command, Version}
            Return Frame(data, data.Length)
        End Function
    End Class

    ''' <summary>
    ''' Unframes S101: a frame runs from BOF to EOF, a BOF restarts it, CE escapes the next byte. A frame
    ''' whose CRC does not check is dropped with FramingError. Keep-alive requests are answered through
    ''' the handler; EmBER messages go to OnMessage.
    ''' </summary>
    Public Class FramingReader : Implements IDisposable

        Public Class FramingErrorArgs : Inherits EventArgs
            Public Property Message As String
            Public Sub New(message As String)
                Me.Message = message
            End Sub
        End Class

        Public Class KeepAliveRequestReceivedArgs : Inherits EventArgs
            Public Property Response As Byte()
            Public Property ResponseLength As Integer
        End Class

        Public Event FramingError As EventHandler(Of FramingErrorArgs)

        Private _keepAliveRequestReceived As EventHandler(Of KeepAliveRequestReceivedArgs)
        Private _frame As New MemoryStream
        Private _inFrame As Boolean
        Private _escaped As Boolean

        Public Sub New(keepAliveRequestReceived As EventHandler(Of KeepAliveRequestReceivedArgs))
            _keepAliveRequestReceived = keepAliveRequestReceived
        End Sub

        Public Sub ReadBytes(buffer As Byte(), offset As Integer, count As Integer)
            For i As Integer = offset To offset + count - 1
                Dim b As Byte = buffer(i)
                If b = S101.BOF Then
                    _frame.SetLength(0)
                    _inFrame = True
                    _escaped = False
                ElseIf Not _inFrame Then
                    ' bytes between frames are ignored
                ElseIf b = S101.EOF Then
                    _inFrame = False
                    ReadFrame(_frame.ToArray())
                ElseIf b = S101.CE Then
                    _escaped = True
                ElseIf _escaped Then
                    _frame.WriteByte(b Xor S101.XorCE)
                    _escaped = False
                Else
                    _frame.WriteByte(b)
                End If
            Next
        End Sub

        Private Sub ReadFrame(frame As Byte())
            If frame.Length < 6 OrElse S101.Crc(frame, 0, frame.Length) <> S101.CrcGood Then
                RaiseEvent FramingError(Me, New FramingErrorArgs("S101 frame dropped: bad CRC or too short"))
                Return
            End If
            Dim count As Integer = frame.Length - 2
            If frame(1) <> S101.MessageEmber OrElse count < 4 Then
                RaiseEvent FramingError(Me, New FramingErrorArgs("S101 frame dropped: not an EmBER message"))
                Return
            End If
            Select Case frame(2)
                Case S101.CommandKeepAliveRequest
                    Dim response As Byte() = S101.KeepAlive(S101.CommandKeepAliveResponse, frame(0))
                    If _keepAliveRequestReceived IsNot Nothing Then
                        _keepAliveRequestReceived(Me, New KeepAliveRequestReceivedArgs With {.Response = response, .ResponseLength = response.Length})
                    End If
                Case S101.CommandEmber
                    Dim data(count - 1) As Byte
                    Array.Copy(frame, data, count)
                    OnMessage(data)
            End Select
        End Sub

        ''' <summary>An EmBER message without its CRC: slot, message type, command, version, flags, DTD, app bytes, payload.</summary>
        Protected Overridable Sub OnMessage(message As Byte())
        End Sub

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            _keepAliveRequestReceived = Nothing
        End Sub
    End Class

End Namespace

Namespace EmberLib.Glow.Types

    ''' <summary>Glow command numbers.</summary>
    Public NotInheritable Class GlowCommandType
        Public Const Subscribe As Integer = 30
        Public Const Unsubscribe As Integer = 31
        Public Const GetDirectory As Integer = 32
    End Class

End Namespace

Namespace EmberLib.Glow

    ''' <summary>
    ''' A Glow element: the root collection, a qualified node, a qualified parameter or a command,
    ''' with the fields of all of them (each kind writes those it has) and its child elements.
    ''' </summary>
    Public Class GlowContainer
        ' Glow application tags (constructed): Root [APP 0], Parameter [APP 1], Command [APP 2], Node [APP 3],
        ' ElementCollection [APP 4], QualifiedParameter [APP 9], QualifiedNode [APP 10], RootElementCollection [APP 11]
        Public Const TagRoot As Integer = &H60
        Public Const TagCommand As Integer = &H62
        Public Const TagQualifiedParameter As Integer = &H69
        Public Const TagQualifiedNode As Integer = &H6A
        Private Const TagParameter As Integer = &H61
        Private Const TagNode As Integer = &H63
        Private Const TagElementCollection As Integer = &H64
        Private Const TagRootElementCollection As Integer = &H6B

        Public ReadOnly Property Tag As Integer
        Public Property Path As Integer()
        Public Property Identifier As String
        Public Property Description As String
        ''' <summary>Boolean, Integer or String.</summary>
        Public Property Value As Object
        ''' <summary>The command number (GlowCommandType).</summary>
        Public Property Number As Integer
        ''' <summary>Parameter access: 1 read, 3 readWrite; 0 is not written (a consumer then takes read).</summary>
        Public Property Access As Integer
        Public ReadOnly Property Children As New List(Of GlowContainer)

        Protected Sub New(tag As Integer)
            Me.Tag = tag
        End Sub

        Public Sub Encode(output As Framing.GlowOutput)
            Dim data As Byte() = ToBytes(False)
            output.Write(data, 0, data.Length)
        End Sub

        ''' <summary>
        ''' The root holds its elements in RootElementCollection, each in [0]. A node or parameter is
        ''' written qualified (path [0] RELATIVE-OID), or as a child nested (Node or Parameter, number [0]
        ''' the last arc of its path); contents [1] is a SET of explicit fields, children [2] an
        ''' ElementCollection.
        ''' </summary>
        Private Function ToBytes(nested As Boolean) As Byte()
            Dim elements As Byte() = Children.SelectMany(Function(c) BerLib.BerTlv.Tlv(&HA0, c.ToBytes(Tag <> TagRoot))).ToArray()
            If Tag = TagRoot Then Return BerLib.BerTlv.Tlv(TagRoot, BerLib.BerTlv.Tlv(TagRootElementCollection, elements))
            Dim fields As New List(Of Byte)
            If Tag = TagCommand Then
                fields.AddRange(BerLib.BerTlv.Tlv(&HA0, BerLib.BerTlv.IntegerTlv(Number)))
            ElseIf nested Then
                fields.AddRange(BerLib.BerTlv.Tlv(&HA0, BerLib.BerTlv.IntegerTlv(Path.Last())))
            Else
                Dim oid As New List(Of Byte)
                For Each arc As Integer In Path
                    ' base 128, most significant first; the high bit says another byte follows
                    For i As Integer = 28 To 0 Step -7
                        If arc >> i > 0 OrElse i = 0 Then oid.Add(CByte(((arc >> i) And &H7F) Or If(i > 0, &H80, 0)))
                    Next
                Next
                fields.AddRange(BerLib.BerTlv.Tlv(&HA0, BerLib.BerTlv.Tlv(13, oid.ToArray())))
            End If
            Dim contents As New List(Of Byte)
            If Identifier IsNot Nothing Then contents.AddRange(BerLib.BerTlv.Tlv(&HA0, BerLib.BerTlv.Tlv(12, Encoding.UTF8.GetBytes(Identifier))))
            If Description IsNot Nothing Then contents.AddRange(BerLib.BerTlv.Tlv(&HA1, BerLib.BerTlv.Tlv(12, Encoding.UTF8.GetBytes(Description))))
            If Value IsNot Nothing Then
                contents.AddRange(BerLib.BerTlv.Tlv(&HA2, If(TypeOf Value Is Boolean, BerLib.BerTlv.Tlv(1, {If(CBool(Value), CByte(&HFF), CByte(0))}),
                    If(TypeOf Value Is Integer, BerLib.BerTlv.IntegerTlv(CInt(Value)), BerLib.BerTlv.Tlv(12, Encoding.UTF8.GetBytes(Value.ToString()))))))
            End If
            If Access <> 0 Then contents.AddRange(BerLib.BerTlv.Tlv(&HA5, BerLib.BerTlv.IntegerTlv(Access)))
            If contents.Count > 0 Then fields.AddRange(BerLib.BerTlv.Tlv(&HA1, BerLib.BerTlv.Tlv(&H31, contents.ToArray())))
            If Children.Count > 0 Then fields.AddRange(BerLib.BerTlv.Tlv(&HA2, BerLib.BerTlv.Tlv(TagElementCollection, elements)))
            Return BerLib.BerTlv.Tlv(If(Not nested OrElse Tag = TagCommand, Tag, If(Tag = TagQualifiedNode, TagNode, TagParameter)), fields.ToArray())
        End Function

        ''' <summary>Decodes the element at pos (a Root) and its children; Nothing for an element it does not know.</summary>
        Public Shared Function Decode(data As Byte(), ByRef pos As Integer) As GlowContainer
            Dim tag As Integer
            Dim content As Byte() = BerLib.BerTlv.Read(data, pos, tag)
            Return If(tag = TagRoot, Decode(tag, content, New Integer() {}, True), Nothing)
        End Function

        ''' <summary>
        ''' A nested Node or Parameter becomes a qualified one with its full path (parent's path and its
        ''' number). Where hoist is set (the root, and nested Nodes below it), a nested Node that holds
        ''' no command hands its children on in its place, so the elements that carry a command or a
        ''' value reach the root. Unknown elements and fields are skipped.
        ''' </summary>
        Private Shared Function Decode(tag As Integer, content As Byte(), parent As Integer(), hoist As Boolean) As GlowContainer
            Dim glow As GlowContainer
            Select Case tag
                Case TagRoot : glow = New GlowRootElementCollection()
                Case TagCommand : glow = New GlowCommand(0)
                Case TagQualifiedParameter, TagParameter : glow = New GlowQualifiedParameter(parent)
                Case TagQualifiedNode, TagNode : glow = New GlowQualifiedNode(parent)
                Case Else : Return Nothing
            End Select
            For Each field In BerLib.BerTlv.ReadAll(content)
                Dim v = If(tag = TagRoot, field, BerLib.BerTlv.ReadAll(field.Content)(0))
                If tag = TagCommand Then
                    If field.Tag = &HA0 Then glow.Number = BerLib.BerTlv.ReadInteger(v.Content)
                ElseIf v.Tag = TagRootElementCollection OrElse v.Tag = TagElementCollection Then
                    For Each item In BerLib.BerTlv.ReadAll(v.Content)
                        Dim e = BerLib.BerTlv.ReadAll(item.Content)(0)
                        Dim child As GlowContainer = Decode(e.Tag, e.Content, If(glow.Path, parent), hoist AndAlso e.Tag = TagNode)
                        If child IsNot Nothing AndAlso hoist AndAlso e.Tag = TagNode AndAlso Not child.Children.Exists(Function(c) c.Tag = TagCommand) Then
                            glow.Children.AddRange(child.Children)
                        ElseIf child IsNot Nothing Then
                            glow.Children.Add(child)
                        End If
                    Next
                ElseIf v.Tag = &H31 Then
                    For Each c In BerLib.BerTlv.ReadAll(v.Content)
                        Dim x = BerLib.BerTlv.ReadAll(c.Content)(0)
                        Select Case c.Tag
                            Case &HA0 : glow.Identifier = Encoding.UTF8.GetString(x.Content)
                            Case &HA1 : glow.Description = Encoding.UTF8.GetString(x.Content)
                            Case &HA5 : glow.Access = BerLib.BerTlv.ReadInteger(x.Content)
                            Case &HA2
                                Select Case x.Tag
                                    Case 1 : glow.Value = x.Content(0) <> 0
                                    Case 2 : glow.Value = BerLib.BerTlv.ReadInteger(x.Content)
                                    Case 12 : glow.Value = Encoding.UTF8.GetString(x.Content)
                                End Select
                        End Select
                    Next
                ElseIf field.Tag = &HA0 AndAlso v.Tag = 13 Then
                    Dim path As New List(Of Integer), arc As Integer = 0
                    For Each b As Byte In v.Content
                        arc = (arc << 7) Or (b And &H7F)
                        If b < &H80 Then path.Add(arc) : arc = 0
                    Next
                    glow.Path = path.ToArray()
                ElseIf field.Tag = &HA0 Then
                    glow.Path = parent.Concat({BerLib.BerTlv.ReadInteger(v.Content)}).ToArray()
                End If
            Next
            Return glow
        End Function
    End Class

    Public Class GlowRootElementCollection : Inherits GlowContainer
        Public Sub New()
            MyBase.New(TagRoot)
        End Sub
    End Class

    Public Class GlowQualifiedNode : Inherits GlowContainer
        Public Sub New(path As Integer())
            MyBase.New(TagQualifiedNode)
            Me.Path = path
        End Sub
    End Class

    Public Class GlowQualifiedParameter : Inherits GlowContainer
        Public Sub New(path As Integer())
            MyBase.New(TagQualifiedParameter)
            Me.Path = path
        End Sub
    End Class

    Public Class GlowCommand : Inherits GlowContainer
        Public Sub New(number As Integer)
            MyBase.New(TagCommand)
            Me.Number = number
        End Sub
    End Class

End Namespace

Namespace EmberLib.Glow.Framing

    ''' <summary>
    ''' Collects EmBER packages from S101 messages (flags first/last) and raises the root handler with
    ''' the decoded GlowContainer; content it cannot decode raises Error, a package that is no Root is skipped.
    ''' </summary>
    Public Class GlowReader : Inherits EmberLib.Framing.FramingReader

        Public Class ErrorArgs : Inherits EventArgs
            Public Property ErrorCode As Integer
            Public Property Message As String
            Public Sub New(errorCode As Integer, message As String)
                Me.ErrorCode = errorCode
                Me.Message = message
            End Sub
        End Class

        Public Event [Error] As EventHandler(Of ErrorArgs)

        Private _rootReady As EventHandler(Of AsyncDomReader.RootReadyArgs)
        Private _package As New MemoryStream

        Public Sub New(rootReady As EventHandler(Of AsyncDomReader.RootReadyArgs), keepAliveRequestReceived As EventHandler(Of EmberLib.Framing.FramingReader.KeepAliveRequestReceivedArgs))
            MyBase.New(keepAliveRequestReceived)
            _rootReady = rootReady
        End Sub

        Protected Overrides Sub OnMessage(message As Byte())
            If message.Length < 7 OrElse message(5) <> EmberLib.Framing.S101.DtdGlow Then
                RaiseEvent [Error](Me, New ErrorArgs(1, "not a Glow package"))
                Return
            End If
            Dim flags As Byte = message(4)
            Dim start As Integer = 7 + message(6)
            If (flags And EmberLib.Framing.S101.FlagFirst) <> 0 Then _package.SetLength(0)
            If start < message.Length Then _package.Write(message, start, message.Length - start)
            If (flags And EmberLib.Framing.S101.FlagLast) = 0 Then Return
            Dim data As Byte() = _package.ToArray()
            _package.SetLength(0)
            Dim root As GlowContainer
            Try
                root = GlowContainer.Decode(data, 0)
            Catch ex As Exception
                RaiseEvent [Error](Me, New ErrorArgs(2, "Glow decode failed: " & ex.Message))
                Return
            End Try
            If root IsNot Nothing AndAlso _rootReady IsNot Nothing Then _rootReady(Me, New AsyncDomReader.RootReadyArgs(root))
        End Sub

        Public Overrides Sub Dispose()
            _rootReady = Nothing
            MyBase.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Splits what is written into EmBER packages of at most maxPackageLength payload bytes, frames
    ''' each with S101 and hands it to the handler; Finish hands on the last one.
    ''' </summary>
    Public Class GlowOutput

        Public Class PackageReadyArgs : Inherits EventArgs
            Public Property FramedPackage As Byte()
            Public Property FramedPackageLength As Integer
        End Class

        Private _maxPackageLength As Integer
        Private _slot As Byte
        Private _packageReady As EventHandler(Of PackageReadyArgs)
        Private _buffer As New MemoryStream
        Private _first As Boolean = True

        ''' <summary>isProvider is kept for the callers; the stand-in frames the same either way.</summary>
        Public Sub New(isProvider As Boolean, maxPackageLength As Integer, slot As Integer, packageReady As EventHandler(Of PackageReadyArgs))
            _maxPackageLength = maxPackageLength
            _slot = CByte(slot)
            _packageReady = packageReady
        End Sub

        Public Sub Write(data As Byte(), offset As Integer, count As Integer)
            For i As Integer = offset To offset + count - 1
                _buffer.WriteByte(data(i))
                If _buffer.Length >= _maxPackageLength Then Flush(False)
            Next
        End Sub

        Public Sub Finish()
            Flush(True)
        End Sub

        Private Sub Flush(last As Boolean)
            Dim flags As Byte = If(_first, EmberLib.Framing.S101.FlagFirst, CByte(0)) Or If(last, EmberLib.Framing.S101.FlagLast, CByte(0))
            Dim header As Byte() = {_slot, EmberLib.Framing.S101.MessageEmber, EmberLib.Framing.S101.CommandEmber, EmberLib.Framing.S101.Version, flags, EmberLib.Framing.S101.DtdGlow, 2, 1, 2}
            Dim data As Byte() = header.Concat(_buffer.ToArray()).ToArray()
            _buffer.SetLength(0)
            _first = False
            Dim framed As Byte() = EmberLib.Framing.S101.Frame(data, data.Length)
            If _packageReady IsNot Nothing Then _packageReady(Me, New PackageReadyArgs With {.FramedPackage = framed, .FramedPackageLength = framed.Length})
        End Sub
    End Class

End Namespace
