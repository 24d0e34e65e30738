Imports SelviRex.Modules.Logging

''' <summary>
''' Example: dotnet run --project example -- &lt;folder&gt;
''' </summary>
Module Program
    Sub Main(args As String())
        ' The folder must come as the first command-line argument, since args(0) throws
        ' IndexOutOfRangeException when none is given.
        Dim config As New LogConfig(LogConfig.PathType.CustomPath, args(0), "Svc", ProductName:="Example")
        ' Debug is switched on before the job runs, so the job's Debug call is written as well.
        ' The tests show Debug entries are left out of the files while Debug is off.
        config.Debug = True

        Dim job As New ImportJob(config)
        job.Run()

        Console.WriteLine($"LogFile: {config.LogFile}")
        Console.WriteLine($"LogDirectory: {config.LogDirectory}")
        ' Logs holds the entries kept in memory, at every level from Trace to Fatal, including the
        ' startup messages.
        For Each entry In config.Logs
            Console.WriteLine(entry)
        Next

        ' Flush pushes buffered entries into the files before Shutdown closes every target.
        config.LogFactory.Flush()
        config.LogFactory.Shutdown()
    End Sub
End Module

Public Class ImportJob
    Private ReadOnly _logger As Logger
    Private ReadOnly _importLogger As Logger

    Public Sub New(config As LogConfig)
        _logger = config.GetLogger()
        ' GetLoggerFor still names the logger after the calling class. The module name only sends
        ' its entries to separate Import files, including an Import error file.
        _importLogger = config.GetLoggerFor("Import")
    End Sub

    Public Sub Run()
        ' The NewBlock and EndBlock calls are a pair: they write a "Start of Block Run" line and
        ' an "End of Block" line around the entries logged in between.
        _logger.NewBlock("Run")
        _logger.Info("Import starts")
        _logger.Debug("Reading 3 rows")
        _importLogger.Warn("Row 2 is empty")
        Try
            ' The exception is thrown and caught here only so that Error receives a real
            ' exception, whose message goes to the import error file.
            Throw New InvalidOperationException("Row 3 cannot be read")
        Catch ex As Exception
            _importLogger.Error(ex)
        End Try
        _logger.EndBlock()
    End Sub
End Class
