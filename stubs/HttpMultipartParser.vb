' Stand-in for the HttpMultipartParser library (multipart/form-data uploads): hands the body on to MimeKit's MIME parser.
' Members:
'   HttpMultipartParser.MultipartFormDataParser
'     New(stream As Stream)                                  boundary taken from the body's first line ("--boundary")
'     New(stream As Stream, contentType As String)           a Content-Type value ("multipart/form-data; boundary=...")
'                                                            or the bare boundary
'     Shared Parse(stream As Stream) As MultipartFormDataParser
'     Shared Parse(stream As Stream, contentType As String) As MultipartFormDataParser
'     ReadOnly Files As List(Of FilePart)                    parts with a filename, in body order
'     ReadOnly Parameters As List(Of ParameterPart)          the other parts, in body order
'     GetParameterValue(name As String) As String            first parameter of that name, Nothing when absent
'   HttpMultipartParser.FilePart: Name, FileName, ContentType As String, Data As Stream (a MemoryStream at position 0)
'   HttpMultipartParser.ParameterPart: Name, Data As String (UTF-8 text)
' The whole body is read into memory first. A body MimeKit cannot read as multipart throws InvalidDataException.
Imports System.IO
Imports System.Text

Namespace HttpMultipartParser

    Public Class FilePart
        Public Property Name As String
        Public Property FileName As String
        Public Property ContentType As String
        Public Property Data As Stream
    End Class

    Public Class ParameterPart
        Public Property Name As String
        Public Property Data As String
    End Class

    Public Class MultipartFormDataParser
        Public ReadOnly Property Files As New List(Of FilePart)
        Public ReadOnly Property Parameters As New List(Of ParameterPart)

        Public Shared Function Parse(stream As Stream) As MultipartFormDataParser
            Return New MultipartFormDataParser(stream)
        End Function

        Public Shared Function Parse(stream As Stream, contentType As String) As MultipartFormDataParser
            Return New MultipartFormDataParser(stream, contentType)
        End Function

        Public Sub New(stream As Stream)
            Me.New(stream, Nothing)
        End Sub

        Public Sub New(stream As Stream, contentType As String)
            Dim body As New MemoryStream()
            stream.CopyTo(body)
            Dim boundary As String
            If String.IsNullOrEmpty(contentType) Then
                boundary = FirstLineBoundary(body.ToArray())
            ElseIf contentType.IndexOf("boundary=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                boundary = MimeKit.ContentType.Parse(contentType).Boundary
            Else
                boundary = contentType
            End If
            If String.IsNullOrEmpty(boundary) Then Throw New InvalidDataException("No multipart boundary")
            Dim type As New MimeKit.ContentType("multipart", "form-data") With {.Boundary = boundary}
            body.Position = 0
            Dim multipart As MimeKit.Multipart = TryCast(MimeKit.MimeEntity.Load(type, body), MimeKit.Multipart)
            If multipart Is Nothing Then Throw New InvalidDataException("Not a multipart body")
            For Each entity As MimeKit.MimeEntity In multipart
                Dim part As MimeKit.MimePart = TryCast(entity, MimeKit.MimePart)
                If part Is Nothing Then Continue For
                Dim name As String = Nothing
                Dim fileName As String = Nothing
                If part.ContentDisposition IsNot Nothing Then
                    part.ContentDisposition.Parameters.TryGetValue("name", name)
                    fileName = part.ContentDisposition.FileName
                End If
                Dim data As New MemoryStream()
                If part.Content IsNot Nothing Then part.Content.DecodeTo(data)
                data.Position = 0
                If fileName IsNot Nothing Then
                    Files.Add(New FilePart With {.Name = name, .FileName = fileName, .ContentType = part.ContentType.MimeType, .Data = data})
                Else
                    Parameters.Add(New ParameterPart With {.Name = name, .Data = Encoding.UTF8.GetString(data.ToArray())})
                End If
            Next
        End Sub

        Public Function GetParameterValue(name As String) As String
            Dim p As ParameterPart = Parameters.FirstOrDefault(Function(x) x.Name = name)
            Return If(p Is Nothing, Nothing, p.Data)
        End Function

        Private Shared Function FirstLineBoundary(body As Byte()) As String
            Dim lineEnd As Integer = Array.IndexOf(body, CByte(10))
            Dim line As String = Encoding.ASCII.GetString(body, 0, If(lineEnd < 0, body.Length, lineEnd)).TrimEnd(ChrW(13))
            Return If(line.StartsWith("--"), line.Substring(2).Trim(), Nothing)
        End Function
    End Class

End Namespace
