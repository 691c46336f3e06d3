' One test for each job the add-in does, run as a user runs it in the stand-in host.
Imports Microsoft.Office.Interop.PowerPoint
Imports Newtonsoft.Json.Linq
Imports PPT_Monitor_add_in
Imports Fixture = HostFixture

<Collection("host")>
Public Class JobTests

    <Fact>
    Public Sub StartupWritesItsLinesToTheDailyLog()
        Dim log = Fixture.LogText()
        Assert.Contains("CynoTix add-in startup", log)
        Assert.Contains("Machine GUID is " & Fixture.MachineId(), log)
        Assert.Contains("Creating slide parent directory at", log)
    End Sub

    <Fact>
    Public Sub EventsReachTheDashboardAndShowConnected()
        Fixture.Connect()
        Fixture.Run(Sub() Fixture.Host.App.AddPresentation())
        Dim sent = Fixture.EventSent("New show created")
        Assert.Equal("local1", sent("alias"))
        Assert.Equal(Fixture.MachineId(), sent("machineId"))
        Assert.Equal("edit", sent("mode"))
        Assert.Equal("SyncStatusUpToDate", Fixture.Run(Function() Fixture.Host.RibbonControls("statusLabel").Tag))
        Assert.StartsWith("Add-in v" & GetType(ThisAddIn).Assembly.GetName().Version.ToString(), Fixture.Text("version"))
    End Sub

    <Fact>
    Public Sub WrongKeyShowsLogInError()
        Fixture.Connect()
        Fixture.Run(Sub()
                        Fixture.Host.TypeText("apiKey", "wrong")
                        Fixture.Host.Press("save")
                    End Sub)
        Fixture.WaitFor(Function() Fixture.Text("statusLabel") = "Log in error", "Log in error")
        Assert.Equal("SyncStatusIncomplete", Fixture.Run(Function() Fixture.Host.RibbonControls("statusLabel").Tag))
    End Sub

    <Fact>
    Public Sub StoppedDashboardShowsOffline()
        Fixture.Connect()
        Fixture.Server.Stop()
        Try
            Fixture.WaitFor(Function() Fixture.Text("statusLabel") = "Offline", "Offline", 30)
        Finally
            Fixture.StartServer()
        End Try
    End Sub

    <Fact>
    Public Sub DashboardChangesAliasAndSlideSharing()
        Fixture.Connect()
        Fixture.Run(Sub() If CType(Fixture.Host.RibbonControls("slidePreviews"), CheckBox).Checked Then Fixture.Host.Press("slidePreviews"))
        Fixture.WriteState(New JObject From {{"alias", "local2"}, {"shareSlides", True}})
        Fixture.Run(Sub() Fixture.Host.App.AddPresentation())
        Fixture.EventSent("Config change request received from server: Slide sharing")
        Fixture.WaitFor(Function() Fixture.Text("alias") = "local2" AndAlso Fixture.Pressed("slidePreviews"), "alias and sharing shown")
        Assert.Equal("local2", Fixture.EventSent("Config change request received from server: alias")("alias"))
    End Sub

    <Fact>
    Public Sub DashboardDeactivates()
        Fixture.Connect()
        Fixture.WriteState(New JObject From {{"deactivate", True}})
        Fixture.Run(Sub() Fixture.Host.App.AddPresentation())
        Fixture.EventSent("Deactivated")
        Fixture.WaitFor(Function() Not Fixture.Pressed("enabled") AndAlso Fixture.Text("statusLabel") = "Disabled", "disabled")
        Assert.False(MySettings.Default.enabled)
    End Sub

    <Fact>
    Public Sub DashboardDeauthorises()
        Fixture.Connect()
        Fixture.WriteState(New JObject From {{"deauthorise", True}})
        Fixture.Run(Sub() Fixture.Host.App.AddPresentation())
        Fixture.EventSent("Deauthorised")
        Fixture.WaitFor(Function() Fixture.Text("eventId") = "" AndAlso Fixture.Text("apiKey") = "", "cleared credentials")
        MySettings.Default.Reload()
        Assert.Equal("", MySettings.Default.api_key)
        Assert.False(MySettings.Default.enabled)
    End Sub

    <Fact>
    Public Sub SavedCredentialsSurviveRestartAndBlanksAreRefused()
        Fixture.Connect("local7")
        MySettings.Default.Reload()
        Assert.Equal("SHOW1", MySettings.Default.eventId)
        Assert.Equal("key1", MySettings.Default.api_key)
        Assert.Equal("local7", MySettings.Default.machineAlias)
        Assert.True(MySettings.Default.enabled)
        Assert.Equal("http://127.0.0.1:3917", MySettings.Default.server)
        For Each blank In {"eventId", "alias"}
            Fixture.Run(Sub()
                            Fixture.Host.TypeText("apiKey", "other")
                            Fixture.Host.TypeText(blank, "")
                        End Sub)
            Fixture.Host.BeginInvoke(New Action(Sub() Fixture.Host.Press("save")))
            Dim box As Form = Nothing
            Fixture.WaitFor(Function()
                                box = Fixture.Run(Function() System.Windows.Forms.Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = "CynoTix"))
                                Return box IsNot Nothing
                            End Function, "message for blank " & blank)
            Fixture.Run(Sub() box.Close())
            MySettings.Default.Reload()
            Assert.Equal("key1", MySettings.Default.api_key)
        Next
    End Sub

    <Fact>
    Public Sub EnableToggleSendsThenStopsAndExportsWhenSharing()
        Fixture.Connect()
        Dim pres = Fixture.Run(Function() Fixture.Host.App.AddPresentation())
        Dim sld = Fixture.Run(Function() Fixture.Host.App.AddSlide(pres))
        Fixture.Run(Sub()
                        If Not CType(Fixture.Host.RibbonControls("slidePreviews"), CheckBox).Checked Then Fixture.Host.Press("slidePreviews")
                        Fixture.Host.Press("enabled")
                    End Sub)
        Fixture.EventSent("Add-in disabled")
        Fixture.ClearEvents()
        Fixture.Run(Sub() Fixture.Host.App.AddPresentation())
        Fixture.Run(Sub() Fixture.Host.App.Windows(Fixture.Host.App.Windows.Count - 1).Activate())
        File.Delete(Fixture.ExportedImage(sld.SlideID))
        Fixture.Run(Sub() Fixture.Host.Press("enabled"))
        Assert.Equal("True", Fixture.EventSent("Add-in enabled")("shareSlides"))
        Assert.DoesNotContain(Fixture.Server.Events, Function(e) e("eventType").StartsWith("New show created"))
        Assert.NotNull(Fixture.ExportedImage(sld.SlideID))
    End Sub

    <Fact>
    Public Sub SlideSharingTagIsRestoredOnOpenAndActivate()
        Fixture.Connect()
        Dim file = Path.Combine(HostFixture.Folder, "shared.pptx")
        Fixture.Run(Sub()
                        Dim pres = Fixture.Host.App.AddPresentation()
                        Dim sld = Fixture.Host.App.AddSlide(pres)
                        Fixture.Host.Press("slidePreviews")
                        Assert.Equal("enabled", pres.Tags("CYNOTIXSLIDESHARE"))
                        Fixture.Host.App.SavePresentation(pres, file)
                        Fixture.Host.App.ClosePresentation(pres)
                        Fixture.Host.App.AddPresentation()
                    End Sub)
        Assert.False(Fixture.Pressed("slidePreviews"))
        Dim opened = Fixture.Run(Function() Fixture.Host.App.OpenPresentation(file))
        Assert.True(Fixture.Pressed("slidePreviews"))
        Fixture.Run(Sub() Fixture.Host.App.Windows(Fixture.Host.App.Windows.Count - 1).Activate())
        Assert.False(Fixture.Pressed("slidePreviews"))
        Fixture.Run(Sub() Fixture.Host.App.Windows(Fixture.Host.App.Windows.Count).Activate())
        Assert.True(Fixture.Pressed("slidePreviews"))
        Fixture.Run(Sub() Fixture.Host.App.StartShow(opened))
        Assert.True(Fixture.EventSent("Next").ContainsKey("slide"), "an opened shared presentation attaches its slides")
        Fixture.Run(Sub() Fixture.Host.App.EndShow())
    End Sub

    <Fact>
    Public Sub EditedSlidesAreExportedOnSaveAndShowStartAndAttachedOnNext()
        Fixture.Connect()
        Dim pres = Fixture.Run(Function() Fixture.Host.App.AddPresentation())
        Fixture.Run(Sub() If Not CType(Fixture.Host.RibbonControls("slidePreviews"), CheckBox).Checked Then Fixture.Host.Press("slidePreviews"))
        Dim first = Fixture.Run(Function() Fixture.Host.App.AddSlide(pres))
        Dim second = Fixture.Run(Function() Fixture.Host.App.AddSlide(pres))
        Fixture.Run(Sub() Fixture.Host.App.EditSlide(second))
        Assert.Equal("true", second.Tags("CYNOTIXDIRTY"))
        Fixture.Run(Sub() Fixture.Host.App.SavePresentation(pres, Path.Combine(HostFixture.Folder, "edited.pptx")))
        Assert.NotNull(Fixture.ExportedImage(second.SlideID))
        Assert.Equal("", second.Tags("CYNOTIXDIRTY"))

        ' Next arrives while the show start exports, when the add-in brings the window forward.
        File.Delete(Fixture.ExportedImage(second.SlideID))
        Fixture.Run(Sub() Fixture.Host.App.SelectSlide(second))
        Fixture.Run(Sub() Fixture.Host.App.EditSlide(second))
        Dim early As Application.WindowActivateEventHandler = Nothing
        early = Sub(p, w)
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
        Fixture.WaitFor(Function() File.Exists(HostFixture.OpenedList) AndAlso File.ReadAllLines(HostFixture.OpenedList).Length >= 2, "log and support opened")
        Dim opened = File.ReadAllLines(HostFixture.OpenedList)
        Assert.Contains(Fixture.LogFile(), opened)
        Assert.Contains("https://support.example/?src=addIn&action=support", opened)
        Dim about = Fixture.Run(Function() System.Windows.Forms.Application.OpenForms.OfType(Of AboutBox1).Single())
        Assert.Equal("PPT Monitor add-in", about.LabelProductName.Text)
        Fixture.Run(Sub() about.Close())
        Assert.NotNull(Fixture.Run(Function() CType(Fixture.Host.RibbonControls("info"), Button).Image))
    End Sub

End Class
