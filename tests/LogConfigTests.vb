''' <summary>
''' Each test starts a LogConfig as a caller does, in a fresh folder, and reads the files it wrote.
''' Run in a Debug build: GetClassFullName counts stack frames.
''' </summary>
Public Class LogConfigTests

    ''' <summary>
    ''' The date is computed once when the class loads, so every test looks for files with the same
    ''' date prefix that LogConfig puts in front of each log file name.
    ''' </summary>
    Private Shared ReadOnly Today As String = Date.Now.ToString("yyyy-MM-dd")

    Private Shared Function NewFolder() As String
        ' A new GUID-named temp folder per call keeps each test's files, and the old-file cleanup
        ' at start, apart from every other test.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    End Function

    Private Shared Function ReadLog(Config As LogConfig, Name As String) As String
        ' Flush comes first because targets may buffer, and ReadAllText could miss the newest
        ' lines without it. Name is the part after the date, e.g. "Main-Error" reads
        ' "{Today}-Main-Error.log".
        Config.LogFactory.Flush()
        Return File.ReadAllText(Path.Combine(Config.LogDirectory, $"{Today}-{Name}.log"))
    End Function

    ''' <summary>
    ''' Calling GetClassFullName through this helper adds one stack frame, so the test checks that
    ''' the helper's frame is skipped.
    ''' </summary>
    Private Shared Function ClassNameOf(IncludeMethodNames As Boolean, Parts As Integer) As String
        Return LogConfig.GetClassFullName(IncludeMethodNames, Parts)
    End Function

    <Fact>
    Public Sub StartsInCustomFolder()
        Dim folder = NewFolder()
        Dim config As New LogConfig(LogConfig.PathType.CustomPath, folder, "Svc", ProductName:="Shop")

        Assert.Equal(folder, config.LogDirectory)
        ' Suffix and ProductName join as "Shop-Svc" in the file name. Without them the name falls
        ' back to "Main", as the plain config below shows.
        Assert.Equal(Path.Combine(folder, $"{Today}-Shop-Svc.log"), config.LogFile)
        Dim text = File.ReadAllText(config.LogFile)
        Assert.Contains($"Logging started for [Shop-Svc] in [{config.LogFile}]", text)
        ' When no old files are found, the start entry reports the default keep range of 90 days.
        Assert.Contains("No logfiles were marked for deletion in the range [last 90 days].", text)

        Dim plain As New LogConfig(LogConfig.PathType.CustomPath, NewFolder())
        Assert.EndsWith($"{Path.DirectorySeparatorChar}{Today}-Main.log", plain.LogFile)
    End Sub

    <Fact>
    Public Sub PathTypes()
        Dim appData As New LogConfig(LogConfig.PathType.AppData, CompanyName:="Selvi", ProductName:="Shop")
        Dim localAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        ' AppData logs go to LocalApplicationData, then CompanyName, then ProductName, then Log.
        Assert.Equal(Path.Combine(localAppData, "Selvi", "Shop", "Log"), appData.LogDirectory)
        Assert.True(File.Exists(appData.LogFile))

        Dim temp As New LogConfig(LogConfig.PathType.Temp)
        ' Temp writes straight into the temp folder, with no subfolder.
        Assert.Equal(Path.GetTempPath(), temp.LogDirectory)
    End Sub

    <Fact>
    Public Sub PathErrors()
        ' AppData needs both CompanyName and ProductName, and CurrentDirectory rejects an explicit
        ' path; each of these throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() New LogConfig(LogConfig.PathType.AppData, CompanyName:="Selvi"))
        Assert.Throws(Of ArgumentException)(Function() New LogConfig(LogConfig.PathType.AppData, ProductName:="Shop"))
        Assert.Throws(Of ArgumentException)(Function() New LogConfig(LogConfig.PathType.CurrentDirectory, NewFolder()))

        ' A folder below a file can't be created.
        Dim blocker = Path.Combine(NewFolder(), "file")
        File.WriteAllText(blocker, "")
        Dim fallback As New LogConfig(LogConfig.PathType.CustomPath, Path.Combine(blocker, "Log"))
        ' LogConfig does not throw when the folder cannot be created. It falls back to the temp
        ' folder and still creates the log file there.
        Assert.Equal(Path.GetTempPath(), fallback.LogDirectory)
        Assert.True(File.Exists(fallback.LogFile))

        ' A folder in the place of the access test file makes the write test fail.
        Dim unwritable = NewFolder()
        Directory.CreateDirectory(Path.Combine(unwritable, "accessTest.txt"))
        Assert.Equal(Path.GetTempPath(), New LogConfig(LogConfig.PathType.CustomPath, unwritable).LogDirectory)
    End Sub

    <Fact>
    Public Sub LevelRouting()
        ' Debug is off by default, so only Info and Warn reach Main, and Error and Fatal go to the
        ' separate error file.
        Dim config As New LogConfig(LogConfig.PathType.CustomPath, NewFolder())
        Dim log = config.GetLogger()
        log.Info("info line")
        log.Warn("warn line")
        log.Debug("debug line")
        log.Trace("trace line")
        log.Error(New InvalidOperationException("boom"), "error line")
        log.Fatal("fatal line")

        Dim main = ReadLog(config, "Main")
        Assert.Contains("|INFO >> info line", main)
        Assert.Contains("|WARN >> warn line", main)
        ' Once the two expected lines are removed, no other "line" text may remain, which proves
        ' Debug, Trace, Error and Fatal text stays out of Main.
        Assert.DoesNotContain("line", main.Replace("info line", "").Replace("warn line", ""))

        Dim errors = ReadLog(config, "Main-Error")
        Assert.Contains("|ERROR >> boom", errors)
        ' When Error gets both an exception and a message, the error file shows the exception
        ' message "boom" and not the message text.
        Assert.DoesNotContain("error line", errors)
        Assert.Contains("|FATAL >> ", errors)
        Assert.DoesNotContain("info line", errors)

        ' With Debug off, no Debug file is created at all.
        Assert.Empty(Directory.GetFiles(config.LogDirectory, "*-Debug.log"))
    End Sub

    <Fact>
    Public Sub LoggerNames()
        Dim config As New LogConfig(LogConfig.PathType.CustomPath, NewFolder())
        Dim log = config.GetLogger()
        ' Without a name, GetLogger takes the caller's full class name, and the layout prints only
        ' its last part.
        Assert.Equal(GetType(LogConfigTests).FullName, log.Name)
        log.Info("named")
        Assert.Contains("|LogConfigTests|INFO >> named", ReadLog(config, "Main"))

        ' An explicit name is kept as given.
        Assert.Equal("Shop.Orders", config.GetLogger("Shop.Orders").Name)
    End Sub

    <Fact>
    Public Sub ModuleFiles()
        Dim config As New LogConfig(LogConfig.PathType.CustomPath, NewFolder())
        Dim import = config.GetLoggerFor("Import")
        Assert.Equal(GetType(LogConfigTests).FullName, import.Name)
        import.Info("import line")
        import.Error(New InvalidOperationException("import failed"))
        ' A name plus a module: the layout shows the last name part "Orders", and the entry goes
        ' to the Export file.
        config.GetLogger("Shop.Orders", "Export").Warn("export line")

        Assert.Contains("import line", ReadLog(config, "Main-Import"))
        Assert.Contains("import failed", ReadLog(config, "Main-Import-Error"))
        Assert.Contains("|Orders|WARN >> export line", ReadLog(config, "Main-Export"))
        ' Module loggers write only to their own files, so Main gets none of these entries.
        Assert.DoesNotContain("line", ReadLog(config, "Main"))
    End Sub

    <Fact>
    Public Sub DebugMode()
        Dim config As New LogConfig(LogConfig.PathType.CustomPath, NewFolder())
        Dim log = config.GetLogger()
        Dim import = config.GetLoggerFor("Import")

        ' Switching Debug after the loggers exist still affects them. Debug entries carry the
        ' method, file and line number before the arrow.
        config.Debug = True
        log.Debug("debug on")
        import.Trace("trace on")
        Assert.Matches("\|DEBUG >> DebugMode\(LogConfigTests.vb:\d+\) -> debug on", ReadLog(config, "Main-Debug"))
        Assert.Contains("trace on", ReadLog(config, "Main-Import-Debug"))

        config.Debug = False
        ' After Debug is switched back off, this entry must not reach the Debug file.
        log.Debug("debug off")
        ' Shutdown closes every target, so what the debug target buffered reaches the file.
        config.LogFactory.Shutdown()
        Assert.DoesNotContain("debug off", File.ReadAllText(Path.Combine(config.LogDirectory, $"{Today}-Main-Debug.log")))
    End Sub

    <Fact>
    Public Sub MemoryKeepsEveryLevel()
        Dim config As New LogConfig(LogConfig.PathType.CustomPath, NewFolder())
        ' Clearing first removes the startup messages, so only the six entries below remain.
        config.ClearLogs()
        Dim log = config.GetLogger()
        log.Trace("t")
        log.Debug("d")
        log.Info("i")
        log.Warn("w")
        log.Error("e")
        log.Fatal("f")

        ' In an entry such as "…|LogConfigTests|TRACE >> t", field 2 is "TRACE >> t", and its
        ' first word is the level.
        Dim levels = config.Logs.Select(Function(l) l.Split("|"c)(2).Split(" "c)(0))
        Assert.Equal({"TRACE", "DEBUG", "INFO", "WARN", "ERROR", "FATAL"}, levels)
        config.ClearLogs()
        Assert.Empty(config.Logs)
    End Sub

    <Fact>
    Public Sub Blocks()
        Dim config As New LogConfig(LogConfig.PathType.CustomPath, NewFolder())
        Dim log = config.GetLogger()
        log.NewBlock("B1")
        log.Info("inside")
        log.EndBlock()

        ' The block markers and the inner entry each sit on their own line.
        Assert.Matches("-----> Start of Block B1\n.*inside\n.*<----- End of Block", ReadLog(config, "Main"))
    End Sub

    <Fact>
    Public Sub DeletesOldLogFilesAtStart()
        Dim folder = NewFolder()
        Dim old = Path.Combine(folder, "old.log")
        Dim recent = Path.Combine(folder, "recent.log")
        Dim other = Path.Combine(folder, "old.txt")
        For Each name In {old, recent, other}
            File.WriteAllText(name, "")
        Next
        ' At 91 days the file is outside the 90-day range and is deleted, while the 89-day file is
        ' kept. The .txt file survives at 200 days because only .log files are considered.
        File.SetLastWriteTime(old, Date.Now.AddDays(-91))
        File.SetLastWriteTime(recent, Date.Now.AddDays(-89))
        File.SetLastWriteTime(other, Date.Now.AddDays(-200))

        Dim config As New LogConfig(LogConfig.PathType.CustomPath, folder)

        Assert.False(File.Exists(old))
        Assert.True(File.Exists(recent))
        Assert.True(File.Exists(other))
        Dim text = ReadLog(config, "Main")
        Assert.Contains("Deleting [1] old logfiles that are marked for deletion in the range [last 90 days].", text)
        Assert.Contains("Deleted [1] old logfiles.", text)
    End Sub

    <Fact>
    Public Sub GetClassFullNameThroughOneHelper()
        Dim fullName = GetType(LogConfigTests).FullName
        Assert.Equal(fullName, ClassNameOf(False, 0))
        Assert.Equal($"{fullName}.GetClassFullNameThroughOneHelper", ClassNameOf(True, 0))
        Assert.Equal("LogConfigTests.GetClassFullNameThroughOneHelper", ClassNameOf(True, 2))
    End Sub

    <Fact>
    Public Sub OptionsAreCarried()
        Dim folder = NewFolder()
        Dim old = Path.Combine(folder, "old.log")
        File.WriteAllText(old, "")
        File.SetLastWriteTime(old, Date.Now.AddDays(-200))

        ' LogOptions carries the same settings as the constructor arguments. A FileKeepInterval of
        ' 300 keeps the 200-day-old file.
        Dim config As New LogConfig(New LogOptions With {.LogPath = LogConfig.PathType.CustomPath, .CustomLogPath = folder,
                                                         .Suffix = "Svc", .ProductName = "Shop", .FileKeepInterval = 300})

        Assert.Equal(Path.Combine(folder, $"{Today}-Shop-Svc.log"), config.LogFile)
        Assert.True(File.Exists(old))
    End Sub

    <Fact>
    Public Sub OptionsWithoutKeepRangeKeepTodaysLog()
        Dim folder = NewFolder()
        Dim old = Path.Combine(folder, "old.log")
        File.WriteAllText(old, "")
        File.SetLastWriteTime(old, Date.Now.AddDays(-200))
        ' An existing log for today is appended to rather than overwritten. Without
        ' FileKeepInterval the default range still deletes the 200-day-old file.
        File.WriteAllText(Path.Combine(folder, $"{Today}-Main.log"), "earlier run" & vbLf)

        Dim config As New LogConfig(New LogOptions With {.LogPath = LogConfig.PathType.CustomPath, .CustomLogPath = folder})

        Assert.False(File.Exists(old))
        Dim text = ReadLog(config, "Main")
        Assert.StartsWith("earlier run", text)
        Assert.Contains("Logging started for [Main]", text)
        Assert.Contains("Deleted [1] old logfiles.", text)
    End Sub

End Class
