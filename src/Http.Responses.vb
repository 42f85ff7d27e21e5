' Builds the bodies that the partial Http class sends back to clients: a log list, a licence flag,
' per-unit delay status, and an audio file's length and sample rate. It also writes raw HTTP
' response headers by hand to a StreamWriter and then sends file or text bytes through a separate
' BinaryWriter. In each send the headers are flushed before the body is written, and the reader is
' closed last.
Imports System.IO
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports NAudio.Wave
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization
Imports HttpMultipartParser
Imports System.Net.Sockets
Imports WebSocketSharp
Imports WebSocketSharp.Net
Imports WebSocketSharp.Server

Partial Public Class Http
    ''' <summary>
    ''' Read by buildJsonArray_delaytime, so it must hold a list before that method is called.
    ''' </summary>
    Public DelayUnits As List(Of DelayUnit)
    Public isLicenced As Boolean
    Public debug As String

    Private Function buildJsonArray_Logs() As String
        Dim json_array As JArray = New JArray()
        Dim logs As List(Of String) = Helpers.GetLogs()
        Dim json_array_logs As JArray = New JArray()
        ' Each log line becomes an object keyed by its index, e.g. two logs a and b give
        ' [{"Logs":[{"0":"a"},{"1":"b"}]}].
        For i = 0 To logs.Count - 1
            json_array_logs.Add(New JObject(New JProperty(CStr(i), logs(i))))
        Next
        json_array.Add(New JObject(New JProperty("Logs", json_array_logs)))
        Return json_array.ToString()
    End Function

    ''' <summary>
    ''' Any failure opening or reading the file yields a zero length and the error text in
    ''' samplerate instead of throwing.
    ''' </summary>
    Public Shared Function GetWavFileDuration(ByVal fileName As String) As JsonWaveFormat
        Dim wf As New JsonWaveFormat
        Try
            Dim wfr As New AudioFileReader(fileName)
            wf.length = wfr.TotalTime
            wf.samplerate = wfr.WaveFormat.SampleRate.ToString()
            wfr.Dispose()
            wfr = Nothing
        Catch ex As Exception
            wf.length = New TimeSpan(0)
            wf.samplerate = "Error no Chunk Data"
        End Try
        Return wf
    End Function


    Private Function buildJsonArray_licence() As String
        Try

            ' Licensed gives an empty name; unlicensed, or any exception while building, gives
            ' "Not License".
            If isLicenced = True Then
                Dim json As String = New JObject(
                        New JProperty("name", "")).ToString
                Return json
            Else
                Dim json As String = New JObject(
                        New JProperty("name", "Not License")).ToString
                Return json
            End If
        Catch ex As Exception
            Dim json As String = New JObject(
                        New JProperty("name", "Not License")).ToString
            Return json
        End Try
    End Function


    Private Function buildJsonArray_delaytime() As String
        Dim json_array As JArray = New JArray()
        ' One object per delay unit in list order; offset, delay times and guid are sent as
        ' strings, while state, delaysafe and the dB levels are passed as their own values.
        For i = 0 To Me.DelayUnits.Count - 1
            json_array.Add(New JObject(
        New JProperty("offset", Me.DelayUnits(i).InternalDelayOffsetMS.ToString()),
        New JProperty("currentdelaytime", Me.DelayUnits(i).GetDelayTime().ToString()),
        New JProperty("delaytime", Me.DelayUnits(i).DelaySize.ToString()),
        New JProperty("guid", Me.DelayUnits(i).DelayUnitGuid.ToString()),
        New JProperty("state", Me.DelayUnits(i).DelayStatus),
        New JProperty("delaysafe", Me.DelayUnits(i).DelaySafe),
        New JProperty("leftdb", Me.DelayUnits(i).outLeftDB),
        New JProperty("rightdb", Me.DelayUnits(i).outRightDB)
        ))
        Next
        Return New JObject(
        New JProperty("delayunits", json_array)).ToString


    End Function

    Public Sub SendOptionsHeader(ByVal sw As StreamWriter)
        ' A 204 carries no body, so the response ends with the blank line below.
        Dim version As String = "HTTP/1.1 204 No Content"
        sw.WriteLine(version)
        sw.WriteLine("Allow:  OPTIONS, GET, DELETE, POST")

        sw.WriteLine("x-ec-custom-error: 1")
        sw.WriteLine()
    End Sub

    Private Sub sendSettingsFile(ByVal r As IO.BinaryReader, ByVal filetoopen As String, ByVal p As IO.BinaryWriter, ByVal sw As StreamWriter, ByVal font As Boolean, Optional ByVal contenttype As String = "")

        ' The blank line ends the headers, and Flush pushes them out before the body goes through
        ' p, keeping the headers ahead of the bytes.
        sw.WriteLine("HTTP/1.0 200 OK")

        sw.WriteLine("Content-Type: text/xml")

        sw.WriteLine("Content-Disposition: attachment; filename=""settings.xml""")
        sw.WriteLine("Connection: close")
        sw.WriteLine("")
        sw.Flush()

        ' The whole file is read into memory and sent unchanged.
        Dim allBytes As Byte() = System.IO.File.ReadAllBytes(filetoopen)
        p.Write(allBytes)
        p.Flush()


        r.Close()
    End Sub

    Private Sub sendDebug(ByVal r As IO.BinaryReader, ByVal text As String, ByVal p As IO.BinaryWriter, ByVal sw As StreamWriter, ByVal font As Boolean, Optional ByVal contenttype As String = "")

        sw.WriteLine("HTTP/1.0 200 OK")

        sw.WriteLine("Content-Type: text/plain; charset=utf-16le")

        sw.WriteLine("Content-Disposition: attachment; filename=""debug.txt""")
        sw.WriteLine("Connection: close")
        sw.WriteLine("")
        sw.Flush()

        ' Encoding.Unicode is UTF-16 little-endian, matching the charset header; GetBytes adds no
        ' byte-order mark.
        Dim allBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(text)
        p.Write(allBytes)
        p.Flush()


        r.Close()
    End Sub

End Class
