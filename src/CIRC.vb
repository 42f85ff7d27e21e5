' Provides two independent helpers with no shared state. The first is a Json.NET contract resolver
' that marks every member whose declared type is EventLog as ignored, so serialization skips it.
' The second is a Stream extension that returns the stream's contents as a byte array.
Imports System.Configuration.Install
Imports System.Reflection
Imports log4net
Imports System.Security.Cryptography
Imports System.IO
Imports System.ServiceProcess
Imports System.Management
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Friend Class IgnoreEventLogResolver
    Inherits DefaultContractResolver

    Protected Overrides Function CreateProperty(member As MemberInfo, memberSerialization As MemberSerialization) As JsonProperty
        Dim prop As JsonProperty = MyBase.CreateProperty(member, memberSerialization)
        ' Only an exact type match is ignored, so a member declared as Object that holds an
        ' EventLog is still serialized.
        If prop.PropertyType = GetType(EventLog) Then
            prop.Ignored = True
        End If
        Return prop
    End Function
End Class

Public Module StreamExtensions
    <System.Runtime.CompilerServices.Extension()>
    Function ReadAllBytes(instream As System.IO.Stream) As Byte()
        ' MemoryStream.ToArray returns the whole buffer regardless of Position, while CopyTo below
        ' reads only from the current position onward.
        If TypeOf instream Is MemoryStream Then
            Return DirectCast(instream, MemoryStream).ToArray()
        End If

        Using memoryStream As New MemoryStream()
            instream.CopyTo(memoryStream)
            Return memoryStream.ToArray()
        End Using
    End Function
End Module
