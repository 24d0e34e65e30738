Public Class LogOptions
    Public Property LogPath As LogConfig.PathType
    Public Property CustomLogPath As String = Nothing
    Public Property Suffix As String = Nothing
    Public Property CompanyName As String = Nothing
    Public Property ProductName As String = Nothing
    ''' <summary>
    ''' Days that .log files are kept; unset, the 90-day default of the other constructor.
    ''' </summary>
    Public Property FileKeepInterval As Integer = LogConfig.FILE_KEEP_RANGE
End Class
