''' <summary>System log types used without the class name.</summary>
Public Module syslogtypes
    Public Const SYSLOG_ERROR As classsyslog.types = classsyslog.types.LOGENTRY_ERROR
    Public Const SYSLOG_DEBUG As classsyslog.types = classsyslog.types.LOGENTRY_INFO
End Module
