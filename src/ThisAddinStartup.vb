' Runs once at add-in startup: routes Debug output into a daily file log, logs version and machine
' details, picks the server from the alias setting, then empties and recreates the temp export
' folder before sending the start-up event and starting the heartbeat timer. The export folder
' must exist before any presentation event builds a subfolder under it.
Partial Public Class ThisAddIn

    'Do at PPT startup
    Private Async Function ThisAddIn_Startup() As Task Handles Me.Startup 'must be function to work with async

        ' AutoFlush writes each message to the file at once instead of buffering it.
        My.Application.Log.DefaultFileLogWriter.AutoFlush = True
        Debug.Listeners.Add(My.Application.Log.DefaultFileLogWriter)
        My.Application.Log.DefaultFileLogWriter.LogFileCreationSchedule = Logging.LogFileCreationScheduleOption.Daily

        LogMessage(" ")
        LogMessage("-------------------")
        LogMessage("CynoTix add-in startup")
        LogMessage("-------------------")

        ' Set configuration object
        Dim configFile As System.Configuration.Configuration
        configFile = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.PerUserRoamingAndLocal)

        ' Show basic version info in log
        LogMessage("Running CynoTix add-in v" & My.Application.Info.Version.ToString)
        LogMessage("Log path is: " & My.Application.Log.DefaultFileLogWriter.FullLogFileName)

        ' Show basic machine info in log
        LogMessage("Machine GUID is " & PptMachine.ComputerId)
        LogMessage("IP Address is " & PptMachine.CurrentIp)
        LogMessage("Hostname is " & PptMachine.HostName)

        ' Set event parameters
        LogMessage("Event ID is " & My.Settings.eventId)
        LogMessage("Passcode is [HIDDEN]")

        'determine export server address on start-up
        SetServer()
        ' SetServer has just saved the chosen host in settings, which SendEvent reads, so it has
        ' to run before the first event.
        LogMessage("CynoTix server is at " & My.Settings.server)

        'set up temp directory for exported images (delete old images to be safe)
        ExportFolder = My.Computer.FileSystem.SpecialDirectories.Temp & "\CynoTix"
        ' Deleting the whole folder clears images from an earlier session; per-presentation
        ' folders are recreated on demand by SyncPresentationData and ExportAll.
        If My.Computer.FileSystem.DirectoryExists(ExportFolder) Then
            My.Computer.FileSystem.DeleteDirectory(ExportFolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If

        LogMessage("Creating slide parent directory at " & ExportFolder)
        My.Computer.FileSystem.CreateDirectory(ExportFolder)

        'raise event that PPT has started
        SendEvent("PPT start-up", False)

        ' The start-up SendEvent above returns at its first Await, so Status reads offline until
        ' that request finishes and SendEvent sets it to ok or notAuthorised.
        Status = "offline"
        Call HeartBeat.SetHeartBeatTimer()

    End Function

End Class
