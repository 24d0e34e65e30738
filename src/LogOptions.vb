Public Class LogOptions
    Public Property LogPath As LogConfig.PathType
    Public Property CustomLogPath As String = Nothing
    Public Property Suffix As String = Nothing
    Public Property CompanyName As String = Nothing
    Public Property ProductName As String = Nothing
    ''' <summary>
    ''' An unset Integer is 0, and 0 is passed on as the keep range. The 90-day default applies
    ''' only to the other constructor.
    ''' </summary>
    Public Property FileKeepInterval As Integer = Nothing
End Class
