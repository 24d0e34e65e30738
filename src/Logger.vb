Imports NLog

''' <summary>
''' Adds block markers to NLog's logger.
''' </summary>
Public Class Logger
    Inherits NLog.Logger

    ''' <summary>
    ''' Writes the start marker twice, first at Debug and then at Info, so targets filtered to
    ''' either level see it.
    ''' </summary>
    <DebuggerStepThrough>
    Public Sub NewBlock(blockId As String)
        Dim blockMsg As String = $"-----> Start of Block {blockId}"

        Dim logEventInfo = New LogEventInfo(LogLevel.Info, Name, blockMsg)
        Dim logEventInfoDebug = New LogEventInfo(LogLevel.Debug, Name, blockMsg)
        ' Giving NLog this type as the stack boundary makes call-site info name NewBlock's caller
        ' instead of this class.
        Dim callerStackBoundaryType As Type = GetType(Logger)

        Log(callerStackBoundaryType, logEventInfoDebug)
        Log(callerStackBoundaryType, logEventInfo)
    End Sub

    <DebuggerStepThrough>
    Public Sub EndBlock()
        ' The end marker has no block id, so every block closes with the same text.
        Dim blockMsg As String = "<----- End of Block"
        Dim logEventInfo = New LogEventInfo(LogLevel.Info, Name, blockMsg)
        Dim logEventInfoDebug = New LogEventInfo(LogLevel.Debug, Name, blockMsg)
        Dim callerStackBoundaryType As Type = GetType(Logger)

        Log(callerStackBoundaryType, logEventInfoDebug)
        Log(callerStackBoundaryType, logEventInfo)
    End Sub

End Class
