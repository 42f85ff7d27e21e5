' Turns a delay unit's censor or fill schedule list into JSON text, presumably for the HTTP side
' of the partial Http class. The two functions build the same three-level nesting: an outer array
' holding one object whose "DelayUnit" array holds one object with the unit's guid and its
' schedule entries. They differ only in which list they read and the key name for the entries.
Imports HttpMultipartParser
Imports ProfanityDelayService.VideoServer


Partial Public Class Http

#Region "Variables"
#End Region

#Region "Functions"
    ''' <summary>
    ''' For two censor schedules the result has the shape
    ''' [{"DelayUnit":[{"guid":"…","censorschedule":[{"ID":0,…},{"ID":1,…}]}]}]. With an empty list,
    ''' "censorschedule" is an empty array, but the guid wrapper is still emitted.
    ''' </summary>
    Private Function buildJsonArray_CensorSchedules(DelayUnit As DelayUnit) As String

        'gather a list of schedules
        Dim resultObj As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray()
        Dim resultSetsArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray()
        Dim data As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray()

        ' "ID" is the entry's index in the list, not a stored key. Removing or reordering
        ' schedules shifts the IDs of later entries, so the per-entry "guid" is the stable
        ' identifier.
        For i As Integer = 0 To DelayUnit.CensorSchedule.Count - 1
            data.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("ID", i),
                                                      New Newtonsoft.Json.Linq.JProperty("Name", DelayUnit.CensorSchedule(i).name),
                                                      New Newtonsoft.Json.Linq.JProperty("Filename", DelayUnit.CensorSchedule(i).filename),
                                                      New Newtonsoft.Json.Linq.JProperty("DaysOfWeek", DelayUnit.CensorSchedule(i).DaysofWeek),
                                                      New Newtonsoft.Json.Linq.JProperty("StartTime", DelayUnit.CensorSchedule(i).starttime),
                                                      New Newtonsoft.Json.Linq.JProperty("EndTime", DelayUnit.CensorSchedule(i).endtime),
                                                      New Newtonsoft.Json.Linq.JProperty("guid", DelayUnit.CensorSchedule(i).guid)))
        Next
        ' Each outer array always receives exactly one element, so callers reading this JSON index
        ' element 0 at both levels.
        resultSetsArray.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("guid", DelayUnit.DelayUnitGuid.ToString()),
                                                                New Newtonsoft.Json.Linq.JProperty("censorschedule", data)))
        resultObj.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("DelayUnit", resultSetsArray)))
        ' JToken.ToString() with no arguments emits indented JSON.
        Return resultObj.ToString()


    End Function
    ''' <summary>
    ''' Mirrors the censor builder but reads FillSchedule and names the entry array "fillschedule".
    ''' Keep the two layouts in step when editing either one.
    ''' </summary>
    Private Function buildJsonArray_FillSchedules(DelayUnit As DelayUnit) As String

        'gather a list of schedules
        Dim resultObj As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray()
        Dim resultSetsArray As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray()
        Dim data As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray()

        ' Here too, IDs are list positions starting at 0, and an empty list skips the loop.
        For i As Integer = 0 To DelayUnit.FillSchedule.Count - 1
            data.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("ID", i),
                                                      New Newtonsoft.Json.Linq.JProperty("Name", DelayUnit.FillSchedule(i).name),
                                                      New Newtonsoft.Json.Linq.JProperty("Filename", DelayUnit.FillSchedule(i).filename),
                                                      New Newtonsoft.Json.Linq.JProperty("DaysOfWeek", DelayUnit.FillSchedule(i).DaysofWeek),
                                                      New Newtonsoft.Json.Linq.JProperty("StartTime", DelayUnit.FillSchedule(i).starttime),
                                                       New Newtonsoft.Json.Linq.JProperty("EndTime", DelayUnit.FillSchedule(i).endtime),
                                                       New Newtonsoft.Json.Linq.JProperty("guid", DelayUnit.FillSchedule(i).guid)))
        Next
        resultSetsArray.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("guid", DelayUnit.DelayUnitGuid.ToString()),
                                                                New Newtonsoft.Json.Linq.JProperty("fillschedule", data)))
        resultObj.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("DelayUnit", resultSetsArray)))
        Return resultObj.ToString()


    End Function

#End Region

#Region "Subs"


#End Region


End Class
