' Supplies the callbacks for the add-in's ribbon. GetCustomUI loads the embedded XML that binds
' each control to one of these methods. The getters read persisted settings and also seed the
' pending Temp fields. The edit-box change callbacks overwrite those fields, and OnSaveCredentials
' validates them and persists them. GetStatusImage reuses the Status field that GetStatusLabel
' last set, and each action ends by invalidating the ribbon so Office calls the getters again.
Imports System
Imports Microsoft.Office.Core
Imports Office = Microsoft.Office.Core
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports System.Diagnostics
Imports System.Net.Http
Imports System.Reflection
Imports System.Drawing
Imports System.IO

<System.Runtime.InteropServices.ComVisible(True)>
Public Class Ribbon1
    Implements Office.IRibbonExtensibility

    ''' <summary>
    ''' Assigned in Ribbon_Load; OnSaveCredentials and OnToggleEnable call Invalidate on it, so both
    ''' rely on the ribbon having loaded first.
    ''' </summary>
    Public ribbon As Office.IRibbonUI

    ''' <summary>
    ''' Pending edit-box text not yet saved: each getter seeds its field from settings, and each
    ''' change callback replaces it.
    ''' </summary>
    Private TempApiKey As String
    Private TempEventId As String
    Private TempAlias As String
    Private TempServer As String

    ''' <summary>
    ''' Last state computed by GetStatusLabel, read later by GetStatusImage so the icon follows the
    ''' most recent label evaluation.
    ''' </summary>
    Private Status As String


    Public Function GetCustomUI(ByVal ribbonID As String) As String Implements Office.IRibbonExtensibility.GetCustomUI
        ' The name is matched case-insensitively by GetResourceText; if no resource matches,
        ' Nothing is handed to Office.
        Return GetResourceText("PPT_Monitor_add_in.Ribbon1.xml")
    End Function

    Public Sub Ribbon_Load(ByVal ribbonUI As Office.IRibbonUI)
        Me.ribbon = ribbonUI
        ' Invalidating makes Office call every getter again, so the controls show stored settings
        ' and the Temp fields get seeded.
        ribbonUI.Invalidate()
        ' Shares the same ribbon UI object with ThisAddIn.
        Globals.ThisAddIn.ribbonUI = ribbonUI
    End Sub

    Public Function GetEventIdText(_control As IRibbonControl) As Object
        ' Seeding here matters because OnSaveCredentials reads TempEventId.Length, which would
        ' fail on an unset field if the user saved without typing.
        TempEventId = My.Settings.eventId
        Return My.Settings.eventId
    End Function

    Public Function GetApiKeyText(_control As IRibbonControl) As Object
        TempApiKey = My.Settings.api_key
        Return TempApiKey
    End Function

    Public Function GetVersion(_control As IRibbonControl) As Object
        Return "Add-in v" + Assembly.GetExecutingAssembly().GetName().Version.ToString
    End Function

    Public Function GetAlias(_control As IRibbonControl) As Object
        TempAlias = My.Settings.machineAlias
        Return My.Settings.machineAlias
    End Function

    Public Function GetServer(_control As IRibbonControl) As Object
        TempServer = My.Settings.server
        Return My.Settings.server
    End Function

    Public Function GetEnabled(control As IRibbonControl) As Object
        Return My.Settings.enabled
    End Function

    Public Function GetSlides(control As IRibbonControl) As Object
        Return My.Settings.shareSlides
    End Function

    Public Function GetStatusLabel(control As IRibbonControl) As Object
        ' Precedence is disabled, then offline, then the add-in's own status; e.g. enabled with
        ' Online False gives "offline" whatever ThisAddIn.Status holds.
        If My.Settings.enabled = False Then
            Status = "disabled"
        ElseIf Globals.ThisAddIn.Online = False Then
            Status = "offline"
        Else
            Status = Globals.ThisAddIn.Status
        End If

        ' A log line is written on every evaluation, i.e. each time Office refreshes the label.
        ' Any unrecognised status is shown as "Disabled".
        Select Case Status
            Case "disabled"
                Globals.ThisAddIn.LogMessage("State changed to DISABLED")
                Return "Disabled"
            Case "offline"
                Globals.ThisAddIn.LogMessage("State changed to OFFLINE")
                Return "Offline"
            Case "notAuthorised"
                Globals.ThisAddIn.LogMessage("State changed to NOT AUTHORISED")
                Return "Log in error"
            Case "ok"
                Globals.ThisAddIn.LogMessage("State changed to CONNECTED")
                Return "Connected"
            Case Else
                Globals.ThisAddIn.LogMessage("ERROR: Invalid state detected, returning DISABLED")
                Return "Disabled"
        End Select
    End Function

    Public Function GetStatusImage(control As IRibbonControl) As Object
        ' The returned names are treated by Office as built-in icon identifiers; unknown states
        ' fall back to the offline icon.
        If My.Settings.enabled = False Then
            Return "SyncStatusOffline"
        Else
            Select Case Status
                Case "offline"
                    Return "SyncStatusOffline"
                Case "notAuthorised"
                    Return "SyncStatusIncomplete"
                Case "ok"
                    Return "SyncStatusUpToDate"
                Case Else
                    Return "SyncStatusOffline"
            End Select
        End If

    End Function

    ''' <summary>
    ''' Only buffers the text; nothing is persisted until OnSaveCredentials runs.
    ''' </summary>
    Public Sub OnApiKeyChange(ByVal _control As Office.IRibbonControl, ByVal text As String)
        TempApiKey = text
    End Sub

    Public Sub OnEventIdChange(ByVal _control As Office.IRibbonControl, ByVal text As String)
        TempEventId = text
    End Sub

    Public Sub OnAliasChange(ByVal _control As Office.IRibbonControl, ByVal text As String)
        TempAlias = text
    End Sub

    Public Sub OnServerChange(ByVal _control As Office.IRibbonControl, ByVal text As String)
        TempServer = text
    End Sub

    Public Sub OnSaveCredentials(ByVal _control As Office.IRibbonControl)
        ' A blank show code or machine name aborts before anything is written; the colon keeps
        ' Exit Sub under the same If, and an empty access key is accepted.
        If TempEventId.Length = 0 Then MsgBox("Show code cannot be blank.", vbExclamation Or vbOKOnly, "CynoTix") : Exit Sub
        If TempAlias.Length = 0 Then MsgBox("Machine name cannot be blank.", vbExclamation Or vbOKOnly, "CynoTix") : Exit Sub
        My.Settings.api_key = TempApiKey
        My.Settings.eventId = TempEventId
        My.Settings.machineAlias = TempAlias
        Debug.Print(My.Settings.machineAlias)
        ' Saving before calling ThisAddIn means the persisted settings already hold the new values
        ' when SetServer and SendEvent run.
        My.Settings.Save()
        Globals.ThisAddIn.SetServer()
        Globals.ThisAddIn.SendEvent("Credentials updated", False)
        ' Re-running the getters reseeds the Temp fields from the just-saved settings and
        ' recomputes the status.
        ribbon.Invalidate()
    End Sub

    Public Sub OnToggleSlides(ByVal _control As Office.IRibbonControl, ByVal isPressed As Boolean)
        Globals.ThisAddIn.setSlideShare(isPressed)
        ' Turning sharing on exports the whole active presentation, if one is open, at once;
        ' turning it off only updates the flag.
        If isPressed And Globals.ThisAddIn.Application.Presentations.Count > 0 Then Globals.ThisAddIn.ExportAll(Globals.ThisAddIn.Application.ActivePresentation)
    End Sub

    Public Sub OnToggleEnable(ByVal _control As Office.IRibbonControl, ByVal isPressed As Boolean)
        Globals.ThisAddIn.LogMessage("CynoTix enabled: " & isPressed)
        ' On enable the setting is switched on before SendEvent; on disable it is cleared only
        ' afterwards, so the notification goes out before the flag drops.
        If isPressed Then
            My.Settings.enabled = isPressed
            Globals.ThisAddIn.ThisAddIn_Enable()
        End If
        Globals.ThisAddIn.SendEvent("Add-in " & IIf(isPressed, "enabled", "disabled"), False)
        My.Settings.enabled = isPressed
        ribbon.Invalidate()
    End Sub

    Public Sub OnViewLog(ByVal _control As Office.IRibbonControl)
        ' Opens the default file log writer's current daily file in Notepad; My.Application's log
        ' object set up in the async start-up is not the one seen here, so the schedule is set again.
        My.Application.Log.DefaultFileLogWriter.LogFileCreationSchedule = Logging.LogFileCreationScheduleOption.Daily
        Dim LogFileName As String = My.Application.Log.DefaultFileLogWriter.FullLogFileName
        Process.Start("notepad.exe", LogFileName)
    End Sub

    Public Sub OnInfo(ByVal _control As Office.IRibbonControl)
        Dim box As New AboutBox1
        box.Show()
    End Sub

    Public Sub OnSupport(ByVal _control As Office.IRibbonControl)
        Dim url As String = "https://support.example/?src=addIn&action=support"
        ' Mono's shell-open of an address never starts the desktop opener, so on Unix it is named.
        If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("xdg-open", url) : Exit Sub
        Process.Start(url)
    End Sub

    Public Function ImageSuper_GetImage(control As IRibbonControl) As Bitmap
        Return My.Resources.Resource1.cynotix_icon
    End Function

    ''' <summary>
    ''' Scans all manifest resource names linearly with an ordinal, case-insensitive comparison and
    ''' returns the first match's full text, or Nothing when none match.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            If [String].Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As StreamReader = New StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next

        Return Nothing
    End Function
End Class
