' Builds and owns an NLog LogFactory whose configuration writes dated log files into one folder
' and keeps a copy of every line in memory. The constructor settles the folder (AppData, Temp or a
' custom path), falling back to the temp folder when it cannot be created or written. It then
' builds targets and rules through GetConfig, creates the factory, logs a start line and deletes
' old .log files. Callers get loggers from the GetLogger overloads, which name them after the
' calling class found on the stack trace. Setting Debug rebuilds the rules on the same _config and
' reconfigures loggers already handed out.
Imports System.IO
Imports NLog
Imports NLog.Targets
Imports NLog.Layouts
Imports NLog.Config

Public Class LogConfig

#Region "Config"
    ''' <summary>
    ''' Only the debug file target uses these two timeouts and AUTO_FLUSH; NLog reads them as
    ''' seconds.
    ''' </summary>
    Private Const OPEN_FILE_CACHE_TIMEOUT As Integer = 30
    Private Const OPEN_FILE_FLUSH_TIMEOUT As Integer = 5

    Private Const AUTO_FLUSH As Boolean = False

    ''' <summary>
    ''' Default and error files are opened and closed per write, while the debug file keeps its
    ''' handle open.
    ''' </summary>
    Private Const KEEP_FILES_OPEN As Boolean = False
    Private Const KEEP_FILES_OPEN_DEBUG As Boolean = True

    ''' <summary>
    ''' All file targets use this value; in NLog 0 sets no archive count limit, so old files are
    ''' removed by ClearOldLogfiles instead.
    ''' </summary>
    Private Const MAX_ARCHIVE_FILES_DEFAULT As Integer = 0
    Private Const MAX_ARCHIVE_FILES_DEBUG_DETAIL As Integer = 0

    Private Const ARCHIVE_EVERY As FileArchivePeriod = FileArchivePeriod.Day

    ''' <summary>
    ''' With product "Main", suffix "-Svc" and module property "-Db" this renders as
    ''' "&lt;shortdate&gt;-Main-Svc-Db.log"; without a module the property renders empty, giving
    ''' "&lt;shortdate&gt;-Main-Svc.log".
    ''' </summary>
    Private Const FILE_NAME_FORMAT_DEFAULT As String = "${shortdate}-${var:product}${var:suffix}${event-properties:item=ModuleName}.log"
    Private Const FILE_NAME_FORMAT_DEBUG As String = "${shortdate}-${var:product}${var:suffix}${event-properties:item=ModuleName}-Debug.log"
    Private Const FILE_NAME_FORMAT_ERROR As String = "${shortdate}-${var:product}${var:suffix}${event-properties:item=ModuleName}-Error.log"

    ''' <summary>
    ''' These names are the keys used by AddTarget, the rules and FindTargetByName, so a rename must
    ''' stay consistent across all of them.
    ''' </summary>
    Private Const TARGET_DEFAULT As String = "defaultTarget"
    Private Const TARGET_ERROR_EX As String = "errorExceptionTarget"
    Private Const TARGET_ERROR As String = "errorTarget"
    Private Const TARGET_DEBUG As String = "debugTarget"
    Private Const TARGET_MEMORY As String = "memoryTarget"

    Private Const LOG_FORMAT_BASE As String = "${time}|${logger:shortName=True}|${level:uppercase=true}"
    Private Const LOG_FORMAT_CALLSITE As String = "${callsite:className=false:fileName=true:includeSourcePath=false:methodName=true}"
    ''' <summary>
    ''' Renders the exception message and stack trace, plus the messages of up to three inner
    ''' exceptions.
    ''' </summary>
    Private Const LOG_FORMAT_EXCEPTION As String = "${exception:format=Message,StackTrace:innerFormat=Message:maxInnerExceptionLevel=3}"

    Private Const LOG_FORMAT_DEFAULT As String = LOG_FORMAT_BASE & " >> ${message}"
    ''' <summary>
    ''' Error-level lines carry the base fields and the rendered exception; the ${message} text is
    ''' not part of this layout.
    ''' </summary>
    Private Const LOG_FORMAT_ERROR As String = LOG_FORMAT_BASE & " >> " & LOG_FORMAT_EXCEPTION
    Private Const LOG_FORMAT_DEBUG As String = LOG_FORMAT_BASE & " >> " & LOG_FORMAT_CALLSITE & " -> ${message}"
#End Region

    ''' <summary>
    ''' CurrentDirectory is rejected by the constructor with an ArgumentException.
    ''' </summary>
    Public Enum PathType
        AppData
        CurrentDirectory
        CustomPath
        Temp
    End Enum


    Private Const FILE_NAME_ACCESS_TEST As String = "accessTest.txt"
    Private Const FOLDER_NAME_LOG As String = "Log"
    ''' <summary>
    ''' Friend so LogOptions can use the same day count as its default.
    ''' </summary>
    Friend Const FILE_KEEP_RANGE As Integer = 90

    Public ReadOnly Property LogFactory As LogFactory

    Public ReadOnly Property LogFile As String

    Public ReadOnly Property LogDirectory As String

    ''' <summary>
    ''' The temp folder is the fallback whenever the requested folder cannot be created or written.
    ''' </summary>
    Private ReadOnly _failSafePath As String = Path.GetTempPath()
    Private ReadOnly _basePath As String = _failSafePath

    ''' <summary>
    ''' The same object is handed to LogFactory.Configuration, so rule changes made here in
    ''' ReloadConfig affect the live factory.
    ''' </summary>
    Private _config As NLog.Config.LoggingConfiguration
    Private _isDebug As Boolean = False

    Public Property Debug As Boolean
        Get
            Return _isDebug
        End Get
        Set(value As Boolean)
            _isDebug = value
            ' Runs on every assignment, even when the value is unchanged, and clears and re-adds
            ' all rules each time.
            ReloadConfig(value)
        End Set
    End Property

    Public ReadOnly Property Logs As List(Of String)
        Get
            Dim targetMemory = _config.FindTargetByName(Of MemoryTarget)(TARGET_MEMORY)
            If targetMemory IsNot Nothing Then
                ' ToList copies the buffer, so later ClearLogs calls do not empty a list already
                ' returned.
                Return targetMemory.Logs.ToList
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property NLogConfig As NLog.Config.LoggingConfiguration
        Get
            Return _config
        End Get
    End Property

    Public Sub New(Options As LogOptions)
        ' Passes FileKeepInterval through, which defaults to FILE_KEEP_RANGE when never set.
        Me.New(Options.LogPath, Options.CustomLogPath, Options.Suffix, Options.CompanyName, Options.ProductName, Options.FileKeepInterval)
    End Sub

    Public Sub New(LogPath As PathType,
                   Optional CustomLogPath As String = Nothing,
                   Optional Suffix As String = Nothing,
                   Optional CompanyName As String = Nothing,
                   Optional ProductName As String = Nothing,
                   Optional FileKeepRangeInDays As Integer = FILE_KEEP_RANGE)

        ' AppData needs both names because they become folder levels under LocalApplicationData.
        If LogPath = PathType.AppData And (ProductName Is Nothing Or CompanyName Is Nothing) Then Throw New ArgumentException("Modules.Logging: PathType is AppData and either CompanyName or ProductName was not supplied!")

        If LogPath = PathType.CurrentDirectory Then
            Throw New ArgumentException("Modules.Logging: LogPath.CurrentDirectory is deprecated. Please use LogPath.CustomPath!")
        End If

        If LogPath = PathType.AppData Then
            Dim baseFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            ' For company "C" and product "P" this gives LocalApplicationData\C\P\Log.
            _basePath = Path.Combine(baseFolder, CompanyName, ProductName, FOLDER_NAME_LOG)
        ElseIf LogPath = PathType.Temp Then
            _basePath = _failSafePath
        Else
            ' A Nothing CustomLogPath makes Directory.Exists return False and CreateDirectory
            ' throw, which lands in the temp fallback below.
            _basePath = CustomLogPath
        End If

        If Not Directory.Exists(_basePath) Then
            Try
                Directory.CreateDirectory(_basePath)
            Catch ex As Exception
                _basePath = _failSafePath
            End Try
        End If

        ' Creating, writing and deleting a probe file proves write access up front; any failure
        ' switches to the temp folder, which is not probed again.
        Try
            Dim accessTest = Path.Combine(_basePath, FILE_NAME_ACCESS_TEST)
            Using FS As FileStream = File.Create(accessTest)
                FS.WriteByte(0)
            End Using
            File.Delete(accessTest)
        Catch ex As Exception
            _basePath = _failSafePath
        End Try

        Dim logFileSuffix As String = String.Empty
        ' Count is the LINQ count of characters, so an empty suffix adds nothing and "Svc" becomes
        ' "-Svc".
        If Suffix IsNot Nothing AndAlso Suffix.Count > 0 Then logFileSuffix = $"-{Suffix}"
        Dim logProductName As String = "Main"
        ' Only Temp and CustomPath can reach here without a product name, since AppData throws
        ' earlier.
        If ProductName IsNot Nothing Then logProductName = ProductName

        ' GetConfig reads _basePath, so the folder must be final before this call.
        _config = GetConfig(logProductName, logFileSuffix)

        ' The factory must exist before GetLogger and GetCurrentLogFilePath rely on it.
        _LogFactory = New LogFactory() With {.Configuration = _config}
        _LogDirectory = _basePath
        ' Rendered once at construction, so LogFile names the file for the day the instance was
        ' created.
        _LogFile = GetCurrentLogFilePath()

        Dim logger = GetLogger()
        logger.Info("Logging started for [{0}{1}] in [{2}]", logProductName, logFileSuffix, LogFile)


        'Alte Dateien löschen
        ClearOldLogfiles(FileKeepRangeInDays)
    End Sub

    ''' <summary>
    ''' Löschen von .log-Dateien, die älter als FileKeepRange Tage sind
    ''' </summary>
    Private Function ClearOldLogfiles(FileKeepRange As Integer) As Boolean
        ' Called from ClearOldLogfiles, GetClassFullName skips this method's frame and returns the
        ' class of its caller, here LogConfig.
        Dim className As String = GetClassFullName()
        Dim Log As Logger = GetLogger(className)
        Try

            Dim filesNotDeleted As Integer = 0
            Dim logDir As New DirectoryInfo(LogDirectory)

            ' With 90 days the cutoff is now minus 90 days; with 0 it is now, so nearly every .log
            ' file qualifies, and a negative value puts the cutoff in the future.
            Dim maxDate As Date = Date.Now.AddDays(-FileKeepRange)
            ' Only the top folder is scanned, and the extension test is case-sensitive, so ".LOG"
            ' files are kept.
            Dim oldFiles As List(Of FileInfo) = (From oFileInfo As FileInfo In logDir.EnumerateFiles()
                                                 Where oFileInfo.Extension = ".log" And
                                                       oFileInfo.LastWriteTime < maxDate).ToList

            If oldFiles.Count = 0 Then
                Log.Info("No logfiles were marked for deletion in the range [last {0} days].", FileKeepRange)
                Return True
            End If

            Log.Info("Deleting [{0}] old logfiles that are marked for deletion in the range [last {1} days].", oldFiles.Count, FileKeepRange)

            ' A failed delete is counted and logged, and the loop moves on to the next file.
            For Each oldFile As FileInfo In oldFiles
                Try
                    oldFile.Delete()
                Catch ex As Exception
                    filesNotDeleted += 1
                    Log.Warn("File {0} could not be deleted!", oldFile.FullName)
                End Try
            Next

            If filesNotDeleted > 0 Then
                Log.Info("Delete old logfiles partially. {0} files could not be deleted.", filesNotDeleted)
            Else
                Log.Info("Deleted [{0}] old logfiles.", oldFiles.Count)
            End If

            ' Returns True even after partial failures; False only when the listing itself throws.
            Return True
        Catch ex As Exception
            Log.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standardmethode um einen Logger für die aktuelle Klasse zu bekommen
    ''' </summary>
    <DebuggerStepThrough>
    Public Function GetLogger() As Logger
        ' GetClassFullName skips one frame above itself, so this returns the class that called
        ' GetLogger.
        Dim className As String = GetClassFullName()
        Return GetLogger(className, String.Empty)
    End Function

    ''' <summary>
    ''' Methode um einen Logger für eine fremde Klasse zu bekommen
    ''' </summary>
    ''' <param name="ClassName">Fremder Klassenname</param>
    <DebuggerStepThrough>
    Public Function GetLogger(ClassName As String) As Logger
        Return GetLogger(ClassName, String.Empty)
    End Function

    ''' <summary>
    ''' Methode um einen Logger zu bekommen, Klassenname wird automatisch ermittelt, Modulnamen kann angegeben werden, der an den Dateinamen an das Loggingfile angehängt wird.
    ''' </summary>
    ''' <param name="ModuleName">Modulname für eine eigene Loggingdatei. </param>
    <DebuggerStepThrough>
    Public Function GetLoggerFor(ModuleName As String) As Logger
        Dim className As String = GetClassFullName()
        Return GetLogger(className, ModuleName)
    End Function

    ''' <summary>
    ''' Methode um einen Logger zu bekommen. Klassenname und Modulname können angegeben werden.
    ''' </summary>
    ''' <param name="ClassName">Muss mit Namespace angegeben werden!</param>
    ''' <param name="ModuleName">Modulname für eine eigene Loggingdatei. </param>
    <DebuggerStepThrough>
    Public Function GetLogger(ClassName As String, ModuleName As String) As Logger
        ' WithProperty returns a logger carrying "-ModuleName", which fills the file name pattern,
        ' so "Db" events go to "<shortdate>-Main-Db.log".
        Dim logger = LogFactory.GetLogger(Of Logger)(ClassName)
        If ModuleName IsNot Nothing AndAlso ModuleName.Length > 0 Then
            Return logger.WithProperty("ModuleName", $"-{ModuleName}")
        Else
            Return logger
        End If
    End Function

    Public Sub ClearLogs()
        Dim targetMemory = _config.FindTargetByName(Of MemoryTarget)(TARGET_MEMORY)
        If targetMemory IsNot Nothing Then
            ' Empties the target's own buffer in place; copies taken through Logs are not
            ' affected.
            targetMemory.Logs.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Der bis zu den Parts 2 LETZTEN Parts wird zurück gegeben. Klasse MyApp.MyClass.MyMethod als Parts 1 zurück geben -> Methode. Parts 2 gibt Klasse zurück.
    ''' </summary>
    <DebuggerStepThrough>
    Public Shared Function GetClassFullName(Optional IncludeMethodNames As Boolean = False,
                                            Optional Parts As Integer = 0) As String

        ' Two frames are skipped after the System.Environment frames: GetClassFullName's own frame
        ' and its direct caller, so the result is the caller of the method calling this one.
        Dim framesToSkip As Integer = 2
        Dim result As String = String.Empty

        Dim startTrace = Environment.StackTrace.Replace(vbCr, "")
        Dim partsOfStartTrace = startTrace.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)

        For i As Integer = 0 To partsOfStartTrace.Length - 1
            Dim line = partsOfStartTrace(i)
            ' For "   at NS.Cls.Meth(Int32 x)" tokens(1) is "NS.Cls.Meth"; cutting at the last dot
            ' gives "NS.Cls".
            Dim tokens = line.Split({" ", "<>", "(", ")"}, StringSplitOptions.RemoveEmptyEntries)
            Dim frameName = tokens(1)

            Dim pointIndex As Integer = frameName.LastIndexOf(".", StringComparison.Ordinal)
            If pointIndex > 0 Then

                If IncludeMethodNames Then
                    ' Volle Länge, Methodennamen inklusive
                    pointIndex = frameName.Count
                End If

                result = frameName.Substring(0, pointIndex).TrimEnd("."c)

                If Not result.StartsWith("System.Environment") AndAlso framesToSkip <> 0 Then

                    ' Moves i onto the caller's frame; the loop increment then steps past it.
                    i += (framesToSkip - 1)
                    framesToSkip = 0
                Else
                    ' Frames from System namespaces are passed over until the first non-System
                    ' frame ends the search.
                    If Not result.StartsWith("System.") Then

                        Exit For
                    End If
                End If
            End If
        Next

        If Parts > 0 Then
            ' Keeps the last Parts segments: "MyApp.Sub.MyClass" with Parts 2 gives "Sub.MyClass";
            ' a larger count keeps the whole name.
            Dim cut = result.Split("."c).Reverse.Take(Parts).Reverse
            result = String.Join(".", cut)
        End If

        Return result
    End Function

    Private Function GetConfig(productName As String, logFileSuffix As String) As LoggingConfiguration
        ' Also assigns _config, so the caller's assignment stores the same object.
        _config = New LoggingConfiguration()
        ' These variables feed ${var:product} and ${var:suffix} in every file name pattern.
        _config.Variables("product") = productName
        _config.Variables("suffix") = logFileSuffix

        _config.AddTarget(TARGET_ERROR_EX, GetErrorExceptionLogTarget(_basePath))
        _config.AddTarget(TARGET_ERROR, GetErrorLogTarget(_basePath))
        _config.AddTarget(TARGET_DEFAULT, GetDefaultLogTarget(_basePath))
        _config.AddTarget(TARGET_DEBUG, GetDebugLogTarget(_basePath))
        _config.AddTarget(TARGET_MEMORY, GetMemoryDebugTarget())

        ' The debug target gets a rule only from ReloadConfig when Debug is set.
        AddDefaultRules(_config)

        Return _config
    End Function

    Private Sub AddDefaultRules(ByRef Config As LoggingConfiguration)
        ' Error and Fatal go to the error file; Warn and Info go to the default file; Debug and
        ' Trace reach only the memory target.
        Config.AddRuleForOneLevel(LogLevel.Error, TARGET_ERROR_EX, "*")
        Config.AddRuleForOneLevel(LogLevel.Fatal, TARGET_ERROR_EX, "*")
        Config.AddRuleForOneLevel(LogLevel.Warn, TARGET_DEFAULT, "*")
        Config.AddRuleForOneLevel(LogLevel.Info, TARGET_DEFAULT, "*")
        Config.AddRuleForAllLevels(TARGET_MEMORY, "*")
    End Sub

    Private Function GetCurrentLogFilePath() As String
        ' No ModuleName property is set, so the module part renders empty and the path names the
        ' main file for today.
        Dim logEvent As New LogEventInfo With {
                .TimeStamp = Date.Now
            }
        Dim target As FileTarget = _config.FindTargetByName(TARGET_DEFAULT)
        Return target.FileName.Render(logEvent)
    End Function

    Private Sub ReloadConfig(Optional Debug As Boolean = False)
        ' Clearing first keeps repeated Debug assignments from stacking rules; turning Debug off
        ' leaves only the defaults.
        _config.LoggingRules.Clear()

        AddDefaultRules(_config)
        If Debug = True Then
            _config.AddRuleForAllLevels(TARGET_DEBUG, "*")
            _config.AddRuleForAllLevels(TARGET_MEMORY, "*")
        End If

        ' Needed so loggers created before the change pick up the new rules.
        LogFactory.ReconfigExistingLoggers()
    End Sub

    Private Function GetDefaultLogTarget(basePath As String) As FileTarget
        ' Archives daily into the same folder; its path is what LogFile reports.
        Return New FileTarget() With {
            .FileName = Path.Combine(basePath, FILE_NAME_FORMAT_DEFAULT),
            .Name = TARGET_DEFAULT,
            .Layout = LOG_FORMAT_DEFAULT,
            .MaxArchiveFiles = MAX_ARCHIVE_FILES_DEFAULT,
            .ArchiveEvery = ARCHIVE_EVERY,
            .KeepFileOpen = KEEP_FILES_OPEN
        }
    End Function

    Private Function GetErrorExceptionLogTarget(basePath As String) As FileTarget
        ' Shares its file name with the error target but writes the exception layout.
        Return New FileTarget() With {
            .FileName = Path.Combine(basePath, FILE_NAME_FORMAT_ERROR),
            .Name = TARGET_ERROR_EX,
            .Layout = LOG_FORMAT_ERROR,
            .MaxArchiveFiles = MAX_ARCHIVE_FILES_DEFAULT,
            .ArchiveEvery = ARCHIVE_EVERY,
            .KeepFileOpen = KEEP_FILES_OPEN
        }
    End Function

    Private Function GetErrorLogTarget(basePath As String) As FileTarget
        Return New FileTarget() With {
            .FileName = Path.Combine(basePath, FILE_NAME_FORMAT_ERROR),
            .Name = TARGET_ERROR,
            .Layout = LOG_FORMAT_DEFAULT,
            .MaxArchiveFiles = MAX_ARCHIVE_FILES_DEFAULT,
            .ArchiveEvery = ARCHIVE_EVERY,
            .KeepFileOpen = KEEP_FILES_OPEN
        }
    End Function

    Private Function GetDebugLogTarget(basePath As String) As FileTarget
        ' Keeps the handle open and buffers writes, flushing every OPEN_FILE_FLUSH_TIMEOUT and
        ' closing an idle handle after OPEN_FILE_CACHE_TIMEOUT.
        Return New FileTarget() With {
            .FileName = Path.Combine(basePath, FILE_NAME_FORMAT_DEBUG),
            .Name = TARGET_DEBUG,
            .Layout = LOG_FORMAT_DEBUG,
            .MaxArchiveFiles = MAX_ARCHIVE_FILES_DEFAULT,
            .ArchiveEvery = ARCHIVE_EVERY,
            .KeepFileOpen = KEEP_FILES_OPEN_DEBUG,
            .OpenFileCacheTimeout = OPEN_FILE_CACHE_TIMEOUT,
            .AutoFlush = AUTO_FLUSH,
            .OpenFileFlushTimeout = OPEN_FILE_FLUSH_TIMEOUT
        }
    End Function

    Private Function GetMemoryDebugTarget() As MemoryTarget
        ' Lines use the debug layout with call site and stay here until ClearLogs removes them.
        Return New MemoryTarget() With {
          .Layout = LOG_FORMAT_DEBUG,
          .Name = TARGET_MEMORY,
          .OptimizeBufferReuse = True
        }
    End Function

End Class
