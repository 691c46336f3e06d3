' One test for each job the add-in does, run as a user runs it in the stand-in host.
Imports Microsoft.Office.Interop.PowerPoint
Imports Newtonsoft.Json.Linq
Imports PPT_Monitor_add_in
Imports Fixture = HostFixture

''' <summary>
''' The "host" collection gives every test here the same HostFixture, so xUnit runs them one after
''' another against one host, one dashboard and one state file; a test that stops or breaks
''' something must restore it for the tests after it.
''' </summary>
<Collection("host")>
Public Class JobTests

    <Fact>
    Public Sub StartupWritesItsLinesToTheDailyLog()
        ' LogText opens the daily log with FileShare.ReadWrite, so it can be read while the
        ' add-in's log writer still holds it open; the startup lines are written once per process,
        ' so they are there whichever test runs first.
        Dim log = Fixture.LogText()
        Assert.Contains("CynoTix add-in startup", log)
        Assert.Contains("Machine GUID is " & Fixture.MachineId(), log)
        Assert.Contains("Creating slide parent directory at", log)
    End Sub

    <Fact>
    Public Sub EventsReachTheDashboardAndShowConnected()
        ' Connect clears this machine's commands, logs in as SHOW1 with key1 and alias local1, and
        ' returns only once the status reads Connected and the dashboard has been quiet for a
        ' second.
        Fixture.Connect()
        Fixture.Run(Sub() Fixture.Host.App.AddPresentation())
        ' EventSent polls for the latest recorded event whose type starts with this text, so an
        ' older matching event from an earlier test can also satisfy it.
        Dim sent = Fixture.EventSent("New show created")
        Assert.Equal("local1", sent("alias"))
        Assert.Equal(Fixture.MachineId(), sent("machineId"))
        Assert.Equal("edit", sent("mode"))
        ' The status label's Tag holds the status icon's name, checked here alongside its text.
        Assert.Equal("SyncStatusUpToDate", Fixture.Run(Function() Fixture.Host.RibbonControls("statusLabel").Tag))
        Assert.StartsWith("Add-in v" & GetType(ThisAddIn).Assembly.GetName().Version.ToString(), Fixture.Text("version"))
    End Sub

    <Fact>
    Public Sub WrongKeyShowsLogInError()
        Fixture.Connect()
        Fixture.Run(Sub()
                        ' This key differs from key1, the only key WriteState stores for SHOW1, so
                        ' the next request after saving is refused.
                        Fixture.Host.TypeText("apiKey", "wrong")
                        Fixture.Host.Press("save")
                    End Sub)
        Fixture.WaitFor(Function() Fixture.Text("statusLabel") = "Log in error", "Log in error")
        Assert.Equal("SyncStatusIncomplete", Fixture.Run(Function() Fixture.Host.RibbonControls("statusLabel").Tag))
    End Sub

    <Fact>
    Public Sub StoppedDashboardShowsOffline()
        Fixture.Connect()
        ' A server error on one heartbeat (an unreadable state file) leaves the add-in connected and beating.
        File.WriteAllText(HostFixture.StateFile, "")
        ' The timestamp is taken after the state file is emptied, so any request later than it was
        ' answered from the broken state.
        Dim broken = DateTime.Now
        Fixture.WaitFor(Function() Fixture.Server.LastRequest > broken, "a heartbeat answered 500")
        ' Settling before mending the file lets any reply to the broken state arrive first, so the
        ' heartbeat after mended reads valid state.
        Fixture.Settle()
        Fixture.WriteState(New JObject)
        Dim mended = DateTime.Now
        Fixture.WaitFor(Function() Fixture.Server.LastRequest > mended, "the next heartbeat")
        ' Still showing Connected proves a single 500 reply does not count as being offline.
        Assert.Equal("Connected", Fixture.Text("statusLabel"))
        Fixture.Server.Stop()
        Try
            ' Once the server is stopped, requests fail outright; the wait allows 30 seconds
            ' instead of the default 20 for the add-in to notice.
            Fixture.WaitFor(Function() Fixture.Text("statusLabel") = "Offline", "Offline", 30)
        Finally
            ' A fresh Dashboard on the same address is started even if the wait times out, so
            ' later tests sharing the fixture still have a dashboard.
            Fixture.StartServer()
        End Try
    End Sub

    <Fact>
    Public Sub DashboardChangesAliasAndSlideSharing()
        ' Command connects, writes the commands, then adds a presentation so that the resulting
        ' heartbeat fetches them; it returns once the slide-sharing change is reported.
        Fixture.Command(New JObject From {{"alias", "local2"}, {"shareSlides", True}}, "Config change request received from server: Slide sharing")
        ' The ribbon can update after the event is sent, so both the alias box and the sharing
        ' button are polled.
        Fixture.WaitFor(Function() Fixture.Text("alias") = "local2" AndAlso Fixture.Pressed("slidePreviews"), "alias and sharing shown")
        ' The alias change is reported as its own event, which carries the new alias.
        Assert.Equal("local2", Fixture.EventSent("Config change request received from server: alias")("alias"))
    End Sub

    <Fact>
    Public Sub DashboardDeactivates()
        Fixture.Command(New JObject From {{"deactivate", True}}, "Deactivated")
        Fixture.WaitFor(Function() Not Fixture.Pressed("enabled") AndAlso Fixture.Text("statusLabel") = "Disabled", "disabled")
        ' This reads the in-memory settings, whereas the deauthorise test reads the persisted
        ' ones.
        Assert.False(MySettings.Default.enabled)
    End Sub

    <Fact>
    Public Sub DashboardDeauthorises()
        Fixture.Command(New JObject From {{"deauthorise", True}}, "Deauthorised")
        Fixture.WaitFor(Function() Fixture.Text("eventId") = "" AndAlso Fixture.Text("apiKey") = "", "cleared credentials")
        ' SavedSettings builds a new MySettings from the stored file, so these asserts check what
        ' was persisted and not what is in memory.
        Dim saved = Fixture.SavedSettings()
        Assert.Equal("", saved.api_key)
        Assert.False(saved.enabled)
    End Sub

    <Fact>
    Public Sub SavedCredentialsSurviveRestartAndBlanksAreRefused()
        Fixture.Connect("local7")
        Dim saved = Fixture.SavedSettings()
        Assert.Equal("SHOW1", saved.eventId)
        Assert.Equal("key1", saved.api_key)
        Assert.Equal("local7", saved.machineAlias)
        Assert.True(saved.enabled)
        ' The saved server is the localServer address set in the fixture's constructor.
        Assert.Equal("http://127.0.0.1:3917", saved.server)
        ' Each pass blanks one required box and changes the key to other, so if a save went
        ' through the saved key would no longer be key1.
        For Each blank In {"eventId", "alias"}
            Fixture.Run(Sub()
                            Fixture.Host.TypeText("apiKey", "other")
                            Fixture.Host.TypeText(blank, "")
                        End Sub)
            ' BeginInvoke is used instead of Run because the refusal message runs a modal loop on
            ' the UI thread, and Invoke would not return until it closed.
            Fixture.Host.BeginInvoke(New Action(Sub() Fixture.Host.Press("save")))
            Dim box As Form = Nothing
            Fixture.WaitFor(Function()
                                ' The refusal box is found by its caption among the open forms,
                                ' looked up on the UI thread.
                                box = Fixture.Run(Function() System.Windows.Forms.Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = "CynoTix"))
                                Return box IsNot Nothing
                            End Function, "message for blank " & blank)
            ' Closing the box lets the save handler return.
            Fixture.Run(Sub() box.Close())
            Assert.Equal("key1", Fixture.SavedSettings().api_key)
        Next
    End Sub

    <Fact>
    Public Sub EnableToggleSendsThenStopsAndExportsWhenSharing()
        Fixture.Connect()
        Dim pres = Fixture.Run(Function() Fixture.Host.App.AddPresentation())
        Dim sld = Fixture.Run(Function() Fixture.Host.App.AddSlide(pres))
        Fixture.ShareSlides()
        Fixture.Settle()
        ' The add-in is on after Connect, so this press turns it off and sends Add-in disabled.
        Fixture.Run(Sub() Fixture.Host.Press("enabled"))
        Fixture.EventSent("Add-in disabled")
        ' Clearing leaves only events sent while disabled and on re-enabling.
        Fixture.ClearEvents()
        ' This presentation is added while disabled; the later DoesNotContain check proves no New
        ' show created was sent for it.
        Fixture.Run(Sub() Fixture.Host.App.AddPresentation())
        ' Windows is indexed from 1 here, so Count - 1 is the window before the newest one,
        ' pres's, making the shared presentation active again.
        Fixture.Run(Sub() Fixture.Host.App.Windows(Fixture.Host.App.Windows.Count - 1).Activate())
        ' Deleting the earlier export means the final NotNull proves that re-enabling exported the
        ' slide again.
        File.Delete(Fixture.ExportedImage(sld.SlideID))
        Fixture.Settle()
        Fixture.Run(Sub() Fixture.Host.Press("enabled"))
        ' Event fields are strings, so the sharing flag arrives as "True".
        Assert.Equal("True", Fixture.EventSent("Add-in enabled")("shareSlides"))
        Assert.DoesNotContain(Fixture.Server.Events, Function(e) e("eventType").StartsWith("New show created"))
        Assert.NotNull(Fixture.ExportedImage(sld.SlideID))
    End Sub

    <Fact>
    Public Sub SlideSharingTagIsRestoredOnOpenAndActivate()
        Fixture.Connect()
        Dim file = Path.Combine(HostFixture.Folder, "shared.pptx")
        ' Each change waits for a quiet dashboard, so that no heartbeat from before it answers after it.
        Fixture.Settle()
        Fixture.Run(Sub()
                        Dim pres = Fixture.Host.App.AddPresentation()
                        Dim sld = Fixture.Host.App.AddSlide(pres)
                        Fixture.Host.Press("slidePreviews")
                        ' Pressing the button tags the presentation, and the saved file keeps the
                        ' tag.
                        Assert.Equal("enabled", pres.Tags("CYNOTIXSLIDESHARE"))
                        Fixture.Host.App.SavePresentation(pres, file)
                        Fixture.Host.App.ClosePresentation(pres)
                        Fixture.Host.App.AddPresentation()
                    End Sub)
        Assert.False(Fixture.Pressed("slidePreviews"))
        Fixture.Settle()
        ' Opening the tagged file turns the button back on from its tag.
        Dim opened = Fixture.Run(Function() Fixture.Host.App.OpenPresentation(file))
        Assert.True(Fixture.Pressed("slidePreviews"))
        Fixture.Settle()
        ' Activating the window before the newest brings back the untagged presentation, so the
        ' button goes off.
        Fixture.Run(Sub() Fixture.Host.App.Windows(Fixture.Host.App.Windows.Count - 1).Activate())
        Assert.False(Fixture.Pressed("slidePreviews"))
        ' The dashboard keeps sharing on from here, whichever of the add-in's events it reads last.
        Fixture.Settle()
        Fixture.WriteState(New JObject From {{"shareSlides", True}})
        ' Index Count is the newest window, the opened presentation; with the dashboard now
        ' holding sharing on, the button is pressed.
        Fixture.Run(Sub() Fixture.Host.App.Windows(Fixture.Host.App.Windows.Count).Activate())
        Assert.True(Fixture.Pressed("slidePreviews"))
        Fixture.Settle()
        ' Events are cleared so that the Next found below comes from this show.
        Fixture.ClearEvents()
        Fixture.Run(Sub() Fixture.Host.App.StartShow(opened))
        Assert.True(Fixture.EventSent("Next").ContainsKey("slide"), "an opened shared presentation attaches its slides")
        Fixture.Run(Sub() Fixture.Host.App.EndShow())

        ' With no presentation open, turning sharing off from the ribbon completes.
        Fixture.Settle()
        Dim errors As New StringWriter
        Fixture.Run(Sub()
                        ' ToList copies the presentations first, so closing them does not change
                        ' the collection being walked.
                        For Each pres In Fixture.Host.App.Presentations.ToList()
                            Fixture.Host.App.ClosePresentation(pres)
                        Next
                        ' The button is pressed first, so the press below is the one that turns
                        ' sharing off.
                        If Not Fixture.Pressed("slidePreviews") Then Fixture.Host.Press("slidePreviews")
                        Dim before = Console.Error
                        ' Console.Error is captured around the off press; empty output is what the
                        ' test requires.
                        Console.SetError(errors)
                        Fixture.Host.Press("slidePreviews")
                        Console.SetError(before)
                    End Sub)
        Assert.Equal("", errors.ToString())
    End Sub

    <Fact>
    Public Sub EditedSlidesAreExportedOnSaveAndShowStartAndAttachedOnNext()
        Fixture.Connect()
        Dim pres = Fixture.Run(Function() Fixture.Host.App.AddPresentation())
        Fixture.ShareSlides()
        Dim first = Fixture.Run(Function() Fixture.Host.App.AddSlide(pres))
        Dim second = Fixture.Run(Function() Fixture.Host.App.AddSlide(pres))
        ' Editing marks the slide with CYNOTIXDIRTY set to true.
        Fixture.Run(Sub() Fixture.Host.App.EditSlide(second))
        Assert.Equal("true", second.Tags("CYNOTIXDIRTY"))
        ' Saving exports the dirty slide and sets its tag back to an empty string.
        Fixture.Run(Sub() Fixture.Host.App.SavePresentation(pres, Path.Combine(HostFixture.Folder, "edited.pptx")))
        Assert.NotNull(Fixture.ExportedImage(second.SlideID))
        Assert.Equal("", second.Tags("CYNOTIXDIRTY"))

        ' Next arrives while the show start exports, when the add-in brings the window forward.
        File.Delete(Fixture.ExportedImage(second.SlideID))
        Fixture.Run(Sub() Fixture.Host.App.SelectSlide(second))
        ' Editing again makes the slide dirty, so starting the show has an export to do.
        Fixture.Run(Sub() Fixture.Host.App.EditSlide(second))
        ' The handler is declared before it is assigned so that the lambda can remove itself.
        Dim early As Application.WindowActivateEventHandler = Nothing
        early = Sub(p, w)
                    ' It acts on the first activation while a show window exists, when the add-in
                    ' brings the show forward during export, and removes itself so that NextSlide
                    ' is called only once.
                    If Fixture.Host.App.SlideShowWindows.Count > 0 Then
                        RemoveHandler Fixture.Host.App.WindowActivate, early
                        Fixture.Host.App.NextSlide()
                    End If
                End Sub
        Fixture.Run(Sub()
                        AddHandler Fixture.Host.App.WindowActivate, early
                        Fixture.Host.App.StartShow(pres)
                    End Sub)
        Assert.NotNull(Fixture.ExportedImage(second.SlideID))
        Dim replayed = Fixture.EventSent("Next")
        ' The Next held back during export is sent afterwards, for slide 2 and with its exported
        ' file.
        Assert.Equal("2", replayed("currentSlide"))
        Assert.True(File.Exists(replayed("slide")))
        Assert.Contains("Missed a NEXT call while performing slide export", Fixture.LogText())
        Fixture.Run(Sub() Fixture.Host.App.EndShow())
    End Sub

    <Fact>
    Public Sub HelpButtonsOpenLogSupportAndInfo()
        Fixture.Run(Sub()
                        Fixture.Host.Press("viewLog")
                        Fixture.Host.Press("support")
                        Fixture.Host.Press("info")
                    End Sub)
        ' Two lines are awaited, one for each button that opens something through the stubs put
        ' first on PATH; info shows a form instead.
        Fixture.WaitFor(Function() File.Exists(HostFixture.OpenedList) AndAlso File.ReadAllLines(HostFixture.OpenedList).Length >= 2, "log and support opened")
        Dim opened = File.ReadAllLines(HostFixture.OpenedList)
        Assert.Contains(Fixture.LogFile(), opened)
        Assert.True(File.Exists(Fixture.LogFile()))
        Assert.Contains("https://support.example/?src=addIn&action=support", opened)
        ' Single also asserts that exactly one about box is open.
        Dim about = Fixture.Run(Function() System.Windows.Forms.Application.OpenForms.OfType(Of AboutBox1).Single())
        Assert.Equal("PPT Monitor add-in", about.LabelProductName.Text)
        Fixture.Run(Sub() about.Close())
        Assert.NotNull(Fixture.Run(Function() CType(Fixture.Host.RibbonControls("info"), Button).Image))
    End Sub

End Class
