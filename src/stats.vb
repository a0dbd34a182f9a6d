Namespace stats
    ''' <summary>Usage timers (held, not yet counted by any screen).</summary>
    Public Class classUsageTimers
    End Class

    ''' <summary>Counts the scans measured and keeps the range of their phases.</summary>
    Public Class classStatsReading
        Public count As Long
        Public minphase As Double = Double.MaxValue
        Public maxphase As Double = Double.MinValue

        Public Sub recordreading(ByVal phase As Double)
            count += 1
            minphase = Math.Min(minphase, phase)
            maxphase = Math.Max(maxphase, phase)
        End Sub
    End Class
End Namespace
