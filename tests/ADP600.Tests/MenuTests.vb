''' <summary>The statistics run and the system log's event filter, as their screens compute them.</summary>
Public Class MenuTests
    <Fact>
    Public Sub StatisticsRunGivesMeanSdMinMaxAndSpread()
        StartProgram()
        optics.statresults.count = 0
        For Each reading As Double In New Double() {10.0, 12.0, 14.0, 12.0}
            Dim r As New classresult(methods.items(METHOD_NORMAL), New Double(6) {})
            r.average.reading = reading
            r.average.numformat = &H33
            r.average.temp(0) = 20.0 + reading / 100
            optics.statresults.add(r)
        Next
        Assert.Equal(4, optics.statresults.count)
        Dim s As New classresult.classstat(optics.statresults.readings.ToArray)
        Assert.Equal(12.0, s.mean, 6)
        Assert.Equal(Math.Sqrt(8 / 3), s.stddev, 6)
        Assert.Equal(10.0, s.min, 6)
        Assert.Equal(14.0, s.max, 6)
        Assert.Equal(4.0, s.spread, 6)
        ' A new run starts when the count is cleared, as Clear and Finish do.
        optics.statresults.count = 0
        optics.statresults.add(New classresult(methods.items(METHOD_NORMAL), New Double(6) {}))
        Assert.Equal(1, optics.statresults.readings.Count)
        optics.statresults.count = 0
    End Sub

    <Fact>
    Public Sub SyslogFilterTogglesEventTypesAndKeepsOne()
        ' 63 shows all six types; switching Error (row 2) off leaves types 1, 2, 4, 5, 6.
        Dim filter As Long = frmMenuDataSyslogOptionsFilter.togglefilter(63, 2)
        Assert.Equal(59L, filter)
        Assert.DoesNotContain("type=3", syslog.wheretext(filter))
        Assert.Equal(63L, frmMenuDataSyslogOptionsFilter.togglefilter(filter, 2))
        ' The last type left on cannot be switched off: an empty filter would show nothing.
        Assert.Equal(4L, frmMenuDataSyslogOptionsFilter.togglefilter(4, 2))
    End Sub
End Class
