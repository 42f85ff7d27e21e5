''' <summary>
''' A second meter path (min/max of left and right, see MaxSampleEventArgs). DelayUnit declares
''' one; its meters run through SampleChannel instead, so it has no members yet.
''' </summary>
Public Class SampleAggregator
End Class
