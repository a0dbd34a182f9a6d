Namespace stats
    Public Class classUsageTimers
    End Class
    Public Class classStatsReading
    End Class
End Namespace
