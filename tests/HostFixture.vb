' One stand-in PowerPoint with the add-in loaded, as Office would load it once per process, and the
' dashboard stand-in on loopback, shared by every test. Helpers drive the host on its window thread.
Imports Newtonsoft.Json.Linq
Imports PPT_Monitor_add_in

Public Class HostFixture
    Implements IDisposable

    Public Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "addin-tests-" & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly OpenedList As String = Path.Combine(Folder, "opened.txt")
    Public Shared Host As HostForm
    Public Shared Server As Dashboard
    Public Shared ReadOnly StateFile As String = Path.Combine(Folder, "state.json")

    Public Sub New()
        ' The test runner's config file is in force, so the local address is pointed at the stand-in here.
        MySettings.Default("localServer") = "http://127.0.0.1:3917"
        Directory.CreateDirectory(Folder)
        Dim stubs = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
        Environment.SetEnvironmentVariable("PATH", stubs & ":" & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("OPENED_LIST", OpenedList)
        WriteState(New JObject)
        StartServer()
        Dim ready As New ManualResetEventSlim
        Dim ui As New Thread(Sub()
                                 Host = New HostForm(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PPTMonitoraddin.dll"))
                                 AddHandler Host.Shown, Sub() ready.Set()
                                 System.Windows.Forms.Application.Run(Host)
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        Assert.True(ready.Wait(60000), "host did not start")
    End Sub

    Public Shared Sub StartServer()
        Server = New Dashboard(StateFile, "http://127.0.0.1:3917")
        Server.Start()
    End Sub

    ''' <summary>Commands for this machine in the dashboard's state file; show SHOW1 has key key1.</summary>
    Public Shared Sub WriteState(ByVal commands As JObject)
        Dim state As New JObject From {{"shows", New JObject From {{"SHOW1", "key1"}}},
                                       {"machines", New JObject From {{MachineId(), commands}}}}
        File.WriteAllText(StateFile, state.ToString())
    End Sub

    Public Shared Function MachineId() As String
        Return MySettings.Default.machineId.ToString()
    End Function

    Public Shared Function Run(Of T)(ByVal work As Func(Of T)) As T
        Return CType(Host.Invoke(work), T)
    End Function

    Public Shared Sub Run(ByVal work As Action)
        Host.Invoke(work)
    End Sub

    Public Shared Function Text(ByVal id As String) As String
        Return Run(Function() Host.RibbonControls(id).Text)
    End Function

    Public Shared Function Pressed(ByVal id As String) As Boolean
        Return Run(Function() CType(Host.RibbonControls(id), CheckBox).Checked)
    End Function

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String, Optional ByVal seconds As Integer = 20)
        Dim until = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(DateTime.Now < until, "timed out waiting for " & what)
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>Waits for an event from this machine whose type starts with the text given.</summary>
    Public Shared Function EventSent(ByVal eventType As String, Optional ByVal seconds As Integer = 20) As Dictionary(Of String, String)
        Dim found As Dictionary(Of String, String) = Nothing
        WaitFor(Function()
                    SyncLock Server.Events
                        found = Server.Events.LastOrDefault(Function(e) e("eventType").StartsWith(eventType))
                    End SyncLock
                    Return found IsNot Nothing
                End Function, "event " & eventType, seconds)
        Return found
    End Function

    Public Shared Sub ClearEvents()
        SyncLock Server.Events
            Server.Events.Clear()
        End SyncLock
    End Sub

    ''' <summary>Logs in as a user would and waits until the add-in is enabled and connected.</summary>
    Public Shared Sub Connect(Optional ByVal machineName As String = "local1")
        Settle()
        WriteState(New JObject)
        Run(Sub()
                If Host.App.Presentations.Count = 0 Then Host.App.AddPresentation()
                If Not CType(Host.RibbonControls("enabled"), CheckBox).Checked Then Host.Press("enabled")
                Host.TypeText("eventId", "SHOW1")
                Host.TypeText("apiKey", "key1")
                Host.TypeText("alias", machineName)
                Host.Press("save")
            End Sub)
        WaitFor(Function() Text("statusLabel") = "Connected", "Connected")
        Settle()
    End Sub

    Public Shared Function LogText() As String
        Using reader As New StreamReader(New FileStream(LogFile(), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>Today's daily log, named after the add-in's log writer base name.</summary>
    Public Shared Function LogFile() As String
        Dim writer = PPT_Monitor_add_in.My.Application.Log.DefaultFileLogWriter
        Return Path.Combine(Path.GetDirectoryName(writer.FullLogFileName), writer.BaseFileName & DateTime.Today.ToString("-yyyy-MM-dd") & ".log")
    End Function

    ''' <summary>The settings as saved, read again as at a restart, leaving the add-in's own in memory.</summary>
    Friend Shared Function SavedSettings() As MySettings
        Return New MySettings()
    End Function

    ''' <summary>Waits until the add-in has sent nothing for a second, so no heartbeat reply is still on its way.</summary>
    Public Shared Sub Settle()
        WaitFor(Function() DateTime.Now - Server.LastRequest > TimeSpan.FromSeconds(1), "a quiet second")
    End Sub

    ''' <summary>Turns slide sharing on for the active presentation, kept on by the dashboard.</summary>
    Public Shared Sub ShareSlides()
        ' Waits first, so that a heartbeat already on its way cannot turn sharing on without the press.
        Settle()
        WriteState(New JObject From {{"shareSlides", True}})
        Run(Sub() If Not CType(Host.RibbonControls("slidePreviews"), CheckBox).Checked Then Host.Press("slidePreviews"))
    End Sub

    ''' <summary>Connects, puts commands for this machine in the dashboard's state and sends an event, so
    ''' that a heartbeat fetches them; returns the event the add-in sends in answer.</summary>
    Public Shared Function Command(ByVal commands As JObject, ByVal answer As String) As Dictionary(Of String, String)
        Connect()
        WriteState(commands)
        Run(Sub() Host.App.AddPresentation())
        Return EventSent(answer)
    End Function

    ''' <summary>The exported image of a slide, wherever its presentation's folder is.</summary>
    Public Shared Function ExportedImage(ByVal slideId As Integer) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "CynoTix")
        Return If(Directory.Exists(folder), Directory.GetFiles(folder, slideId & ".png", SearchOption.AllDirectories).FirstOrDefault(), Nothing)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class

<CollectionDefinition("host")>
Public Class HostCollection
    Implements ICollectionFixture(Of HostFixture)
End Class
