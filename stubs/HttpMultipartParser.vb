' Stand-in for the HttpMultipartParser library (multipart/form-data uploads): hands the body on to MimeKit's MIME parser.
' Members:
'   HttpMultipartParser.MultipartFormDataParser
'     New(stream As Stream)                                  boundary taken from the body's first line ("--boundary")
'     Shared Parse(stream As Stream) As MultipartFormDataParser
'     ReadOnly Files As List(Of FilePart)                    parts with a filename, in body order
'     GetParameterValue(name As String) As String            first other part of that name (UTF-8 text), Nothing when absent
'   HttpMultipartParser.FilePart: FileName As String, Data As Stream (a MemoryStream at position 0)
' The whole body is read into memory first. A body MimeKit cannot read as multipart throws InvalidDataException.
Imports System.IO
Imports System.Text

Namespace HttpMultipartParser

    Public Class FilePart
        Public Property FileName As String
        Public Property Data As Stream
    End Class

    Public Class MultipartFormDataParser
        Public ReadOnly Property Files As New List(Of FilePart)
        Private ReadOnly _parameters As New Dictionary(Of String, String)

        Public Shared Function Parse(stream As Stream) As MultipartFormDataParser
            Return New MultipartFormDataParser(stream)
        End Function

        Public Sub New(stream As Stream)
            Dim body As New MemoryStream()
            stream.CopyTo(body)
            Dim boundary As String = FirstLineBoundary(body.ToArray())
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
                    Files.Add(New FilePart With {.FileName = fileName, .Data = data})
                ElseIf name IsNot Nothing AndAlso Not _parameters.ContainsKey(name) Then
                    _parameters(name) = Encoding.UTF8.GetString(data.ToArray())
                End If
            Next
        End Sub

        Public Function GetParameterValue(name As String) As String
            Dim value As String = Nothing
            _parameters.TryGetValue(name, value)
            Return value
        End Function

        Private Shared Function FirstLineBoundary(body As Byte()) As String
            Dim lineEnd As Integer = Array.IndexOf(body, CByte(10))
            Dim line As String = Encoding.ASCII.GetString(body, 0, If(lineEnd < 0, body.Length, lineEnd)).TrimEnd(ChrW(13))
            Return If(line.StartsWith("--"), line.Substring(2).Trim(), Nothing)
        End Function
    End Class

End Namespace
