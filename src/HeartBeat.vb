' Keeps the add-in checking in with the show-control server on a repeating timer and applies the
' settings each reply carries. SetHeartBeatTimer must run first, since the other routines use the
' timer it creates. Each tick adds one to heartbeatCount. Once the count passes wakePackets, the
' timer slows to sleepInterval, and once it passes sleepPackets during sleep, the timer stops
' until ExitSleep resets the count and restores wakeInterval. Replies update the shared settings,
' the add-in's Online and Status values, and the ribbon.
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports System.Timers
Imports Newtonsoft.Json
''' <summary>
''' Target for deserialising the server's JSON reply; fields missing from the body keep their
''' defaults, so an absent flag reads as False.
''' </summary>
Public Class HeartbeatReply
    Public machineAlias As String
    Public result As String
    Public deactivate As Boolean
    Public deauthorise As Boolean
    Public shareSlides As Boolean
End Class

Module HeartBeat
    ''' <summary>
    ''' One client is shared by every tick rather than created per request.
    ''' </summary>
    Private ReadOnly client As HttpClient = New HttpClient
    ''' <summary>
    ''' Ticks counted in the current phase; EnterSleep and ExitSleep reset it to zero.
    ''' </summary>
    Dim heartbeatCount = 0
    Dim sleep = False
    Dim deepSleep = False
    ''' <summary>
    ''' Awake period in milliseconds; 1000 awake ticks of 10 seconds is about 2.8 hours before sleep
    ''' begins.
    ''' </summary>
    ReadOnly wakeInterval = 10000
    ReadOnly wakePackets = 1000
    ''' <summary>
    ''' Sleep period of one minute, so 5000 sleeping ticks is the 5000 minutes named in the
    ''' deep-sleep log message.
    ''' </summary>
    ReadOnly sleepInterval = 60000
    ReadOnly sleepPackets = 5000
    Public Status As String
    Dim heartbeatTimer As Timers.Timer

    Public Sub SetHeartBeatTimer()
        ' Forces TLS 1.2 for the whole process before the first request goes out.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        ' This sets the event to happen at the wakeInterval
        heartbeatTimer = New Timers.Timer(wakeInterval)
        ' Hook up the Elapsed event for the timer.
        AddHandler heartbeatTimer.Elapsed, AddressOf SendHeartBeatMessage
        ' Elapsed keeps firing every interval, and the task each tick returns is not awaited, so a
        ' slow reply does not hold back the next tick.
        heartbeatTimer.AutoReset = True
        heartbeatTimer.Enabled = True
    End Sub

    Private Sub EnterSleep()
        ' this reduces the amount of data and logging when not actively used.
        Debug.Print("Entering sleep")
        sleep = True
        ' Resetting here means the sleeping phase counts its own ticks from zero toward
        ' sleepPackets.
        heartbeatCount = 0
        ' Stopping before changing Interval makes the slower period start counting from now.
        heartbeatTimer.Stop()
        heartbeatTimer.Interval = sleepInterval
        heartbeatTimer.Start()
    End Sub
    Public Sub ExitSleep()
        sleep = False
        deepSleep = False
        heartbeatCount = 0
        ' Sends one heartbeat at once so the server sees the wake-up without waiting a full
        ' interval; both flags are already cleared, so it reports sleep=0 and deepSleep=0.
        SendHeartBeatMessage()
        heartbeatTimer.Stop()
        heartbeatTimer.Interval = wakeInterval
        heartbeatTimer.Start()
    End Sub
    Private Sub EnterDeepSleep()
        ' this reduces the amount of data and logging when not actively used.
        Debug.Print("Entering deep sleep")
        ' The timer stays stopped; in this module only ExitSleep starts it again.
        heartbeatTimer.Stop()
        sleep = False
        deepSleep = True
        Globals.ThisAddIn.LogMessage("Add-in has been sleeping for > 5000 minutes - entering deep sleep")
        ' This flags the add-in as OFF
        Globals.ThisAddIn.ribbonUI.InvalidateControl("enabled")
    End Sub

    Private Async Function SendHeartBeatMessage() As Task

        ' Send Heartbeat
        If My.Settings.enabled = True Then
            ' Do nothing if not enabled
            If Globals.ThisAddIn.Status <> "notAuthorised" Then
                ' Do nothing if not authorised
                heartbeatCount = (heartbeatCount + 1) Mod (sleepPackets + 2)
                If heartbeatCount > wakePackets And Not (sleep) Then
                    Call EnterSleep()
                ElseIf heartbeatCount > sleepPackets Then
                    ' If still running after sleepPackets stop the heartbeat
                    Call EnterDeepSleep()
                End If
                ' The flags are read after the transitions above, so the tick that changes phase
                ' already reports the new phase.
                Dim sleepText As String = "0"
                If sleep Then sleepText = "1"
                Dim deepSleepText As String = "0"
                If deepSleep Then deepSleepText = "1"
                Dim requestUrl =
                        My.Settings.server & "/api/v1/heartbeat?id=" & Globals.ThisAddIn.PptMachine.ComputerId &
                        "&apiKey=" & My.Settings.api_key &
                        "&showId=" & My.Settings.eventId & "&count=" & heartbeatCount &
                        "&sleep=" & sleepText & "&deepSleep=" & deepSleepText
                ' Keeps the previous online state so the status label is refreshed only when that
                ' state changes.
                Dim statuschk As Boolean = Globals.ThisAddIn.Online
                Try
                    Using response As HttpResponseMessage = Await client.GetAsync(requestUrl)
                        Dim statuscode As HttpStatusCode = response.StatusCode
                        Select Case statuscode
                            Case HttpStatusCode.OK   ' 200
                                Globals.ThisAddIn.Online = True
                                Dim responseBody As String
                                responseBody = Await response.Content.ReadAsStringAsync()
                                Dim reply As HeartbeatReply = JsonConvert.DeserializeObject(Of HeartbeatReply)(responseBody)
                                ' See if alias have changed on server and update if required
                                If String.Equals(reply.machineAlias, My.Settings.machineAlias) = False Then
                                    My.Settings.machineAlias = reply.machineAlias
                                    Await Globals.ThisAddIn.SendEvent("Config change request received from server: alias updated", False)
                                    My.Settings.Save()
                                    ' Refresh ribbon
                                    Globals.ThisAddIn.ribbonUI.InvalidateControl("alias")
                                End If
                                If reply.shareSlides <> My.Settings.shareSlides Then
                                    My.Settings.shareSlides = reply.shareSlides
                                    Await Globals.ThisAddIn.SendEvent("Config change request received from server: Slide sharing settings updated", False)
                                    My.Settings.Save()
                                    ' Refresh ribbon
                                    Globals.ThisAddIn.ribbonUI.InvalidateControl("slidePreviews")
                                End If

                                ' Disabling here makes every later tick stop at the enabled check
                                ' while the timer keeps running.
                                If reply.deactivate = True Then
                                    Globals.ThisAddIn.LogMessage("Deactivating add-in")
                                    Await Globals.ThisAddIn.SendEvent("Deactivated", False)
                                    My.Settings.enabled = False
                                    My.Settings.Save()
                                    ' Refresh ribbon
                                    Globals.ThisAddIn.ribbonUI.InvalidateControl("enabled")
                                    Globals.ThisAddIn.ribbonUI.InvalidateControl("slidePreviews")
                                    Globals.ThisAddIn.ribbonUI.InvalidateControl("statusLabel")
                                End If
                                ' Deauthorising also clears the show ID and API key that every
                                ' request URL is built from.
                                If reply.deauthorise = True Then
                                    Globals.ThisAddIn.LogMessage("Deauthorising add-in")
                                    Await Globals.ThisAddIn.SendEvent("Deauthorised", False)
                                    My.Settings.enabled = False
                                    My.Settings.eventId = ""
                                    My.Settings.api_key = ""
                                    My.Settings.Save()
                                    ' Refresh ribbon
                                    Globals.ThisAddIn.ribbonUI.InvalidateControl("enabled")
                                    Globals.ThisAddIn.ribbonUI.InvalidateControl("slidePreviews")
                                    Globals.ThisAddIn.ribbonUI.InvalidateControl("eventId")
                                    Globals.ThisAddIn.ribbonUI.InvalidateControl("apiKey")
                                    Globals.ThisAddIn.ribbonUI.InvalidateControl("statusLabel")
                                End If
                            ' A refusal (403, or any other status below 500) marks the add-in
                            ' notAuthorised, and later ticks skip their work while Status stays so;
                            ' a server error (500 and above) changes nothing, so the next tick
                            ' tries again.
                            Case Is < HttpStatusCode.InternalServerError
                                Globals.ThisAddIn.Status = "notAuthorised"
                                Globals.ThisAddIn.ribbonUI.InvalidateControl("statusLabel")
                        End Select
                        ' Any reply, even a refusal, counts as reaching the server. Example: the
                        ' add-in was offline before this tick and a 403 arrives, so Online flips
                        ' to True and the label is refreshed.
                        Globals.ThisAddIn.Online = True
                        If Not statuschk = Globals.ThisAddIn.Online And Not Globals.ThisAddIn.ribbonUI Is Nothing Then
                            Globals.ThisAddIn.ribbonUI.InvalidateControl("statusLabel")
                        End If
                    End Using
                Catch ex As HttpRequestException
                    Globals.ThisAddIn.LogMessage("Heartbeat failed")
                    Globals.ThisAddIn.LogMessage(ex.Message)
                    ' Only network-level failures land here; the status label is refreshed only if
                    ' the add-in was online before this tick.
                    Globals.ThisAddIn.Online = False
                    If Not statuschk = Globals.ThisAddIn.Online And Not Globals.ThisAddIn.ribbonUI Is Nothing Then
                        Globals.ThisAddIn.LogMessage("Heartbeat request failed - setting status to offline")
                        Globals.ThisAddIn.ribbonUI.InvalidateControl("statusLabel")
                    End If
                End Try
            End If
        End If
    End Function

End Module
