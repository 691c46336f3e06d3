' Tracks PowerPoint application events and sends each as a named event through SendEvent, updating
' the shared PptMachine object so events carry file, slide and build state. Slide images are
' written as PNGs named by slide ID into a per-presentation folder under ExportFolder, so the
' advance handler can attach the current slide. Selection and new-slide handlers tag edited slides
' dirty, and save and show start re-export only those. A per-presentation tag, applied by
' SyncSlideSharing on activation and open, decides whether sharing is on. The Exporting and
' SkippedNext flags let an advance that arrives during an export be sent once the export ends.
Imports System.IO
Imports Microsoft.Office.Interop
Imports System.Security.Cryptography
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Windows.Forms
Imports System.Configuration
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports System.Security.AccessControl
Imports Office = Microsoft.Office.Core

Public Class ThisAddIn

    ''' <summary>
    ''' Shared state for events: SyncPresentationData and the slide show handlers write it, and
    ''' SendEvent copies its fields into the POST form.
    ''' </summary>
    Public PptMachine = New Machine 'holds info about this machine
    Private ReadOnly webClient As New System.Net.WebClient()
    Private ribbonObj As Office.IRibbonExtensibility
    Public ribbonUI As Office.IRibbonUI
    Private ReadOnly strHeartbeatUrl As String = My.Settings.server & "/api/v1/heartbeat?id=" & PptMachine.ComputerId & "&apiKey=" & My.Settings.api_key & "&accountId=" & My.Settings.eventId
    Public Status As String
    Public Online As Boolean ' marks if we have heartbeat connection
    Private Exporting As Boolean 'is true when we are in the process of exporting slides - used so that export delay doesn't gum up state machine
    Private SkippedNext As Boolean 'is true when we detect a slide ADvance but ignore it due to exporting currently set
    ''' <summary>
    ''' Parent of the per-presentation image folders; each child folder is named by the hash
    ''' GetImageDirectory returns.
    ''' </summary>
    Private ExportFolder As String ' folder (in temp directory) that we export slides to
    Private SlideBeingEdited As Slide
    Private SlideHasEdits As Boolean
    ''' <summary>
    ''' Image folder name for the presentation most recently passed to SyncPresentationData;
    ''' ExportAll, ExportDirtySlides and SendEvent build their paths from it rather than from the
    ''' presentation they are given.
    ''' </summary>
    Private ImageDirectory As String

    Friend WithEvents CustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection

    'Log a timestamped message to the debug listeners
    Public Sub LogMessage(strMessage)

        ' Debug.Print reaches the file log writer that startup adds to the debug listeners, so
        ' these messages land in the daily log file.
        Debug.Print(DateTime.Now.ToString("MM/dd/yyyy HH:mm:ss.fff") & ": " & strMessage)

    End Sub

    Protected Overrides Function CreateRibbonExtensibilityObject() As Office.IRibbonExtensibility
        ribbonObj = New Ribbon1
        Return ribbonObj
    End Function

    'Do at PPT shutdown
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown

        SendEvent("PPT close", False)

        If My.Computer.FileSystem.DirectoryExists(ExportFolder) Then
        End If

        LogMessage("CynoTix add-in shutdown")

    End Sub

    ''' <summary>
    ''' When sharing is on, re-exports every slide of the active presentation and, through
    ''' ExportAll, clears all slide dirty tags; ExportAll shows its own ExportForm too.
    ''' </summary>
    Public Sub ThisAddIn_Enable()

        ' set DirtyBit to false for all slides
        Dim ef = New ExportForm
        If My.Settings.shareSlides Then
            ef.Show()
            ef.Update()
            ExportAll(Application.ActivePresentation)
            ef.Close()
        End If

    End Sub

    'fire an event when a fresh presentation is created
    Private Sub Application_NewPresentation(ByVal Pres As Presentation) Handles Application.NewPresentation

        ' Set basic data for new presentation
        SyncPresentationData(Pres)

        ' Fire event
        LogMessage("New show created: " + Pres.Name)
        SendEvent("New show created: " + Pres.Name, False)

    End Sub

    'fire an event when a presentation is activated (includes when a new presentation is created)
    Private Sub Application_WindowActivate(ByVal Pres As Presentation, ByVal Wn As DocumentWindow) Handles Application.WindowActivate

        If PptMachine.Mode = "show" Then Exit Sub 'triggers to often in slideshow mode
        LogMessage("Window activated: " + Pres.Name)
        ' The activation event is sent before SyncPresentationData, so it carries the previously
        ' synced file data; SyncSlideSharing then sends a sharing event of its own through
        ' setSlideShare.
        ShowPresentationTags(Pres)

        ' Fire event
        SendEvent("Window activated: " + Pres.Name, False)

        ' Set basic data for new presentation
        SyncPresentationData(Pres)

        ' Synch slide sharing
        SyncSlideSharing(Pres)

    End Sub

    'fire an event when a presentation is opened
    Private Sub Application_PresentationOpen(ByVal Pres As Presentation) Handles Application.PresentationOpen

        LogMessage("Show opened: " & PptMachine.FileName)

        ' Fire an event
        SendEvent("File open", False)

        ' Show tags - for debugging only
        ShowPresentationTags(Pres)

        ' Synch slide sharing
        SyncSlideSharing(Pres)

        ' Synch basic data for new presentation, which also names its image folder for the export
        SyncPresentationData(Pres)

        ' Set export parameters, export slides, create montage
        If My.Settings.shareSlides Then
            ExportAll(Pres)
        End If

    End Sub

    'fire an event when a presentation is closed window
    Private Sub Application_PresentationClosed(ByVal Pres As Presentation) Handles Application.PresentationClose

        LogMessage("Show closed: " + Pres.Name)

        ' Set default data for closed presentation
        PptMachine.SlideCount = 0
        ' Only counts, positions and file fields are cleared; Mode, SlideId, FilePath and Saved
        ' keep their last values for the close event.
        PptMachine.CurrentSlide = 0
        PptMachine.BuildCount = 0
        PptMachine.BuildPos = 0
        PptMachine.FileName = ""
        PptMachine.FileCreated = ""
        PptMachine.FileLastWrite = ""

        ' Remove slide export directory
        DeleteImageDirectory(Pres)

        ' Fire event
        SendEvent("File close", False)

    End Sub

    'fire an event when a presentation is saved 
    Private Sub Application_PresentationSaved(ByVal Pres As Presentation) Handles Application.PresentationSave

        PptMachine.FileName = Pres.Name

        LogMessage("Show saved: " & PptMachine.FileName)

        ' Fire an event
        SendEvent("File save", False)

        ' Export dirty slides
        If My.Settings.enabled Then
            ' Dirty slides are re-exported whenever the add-in is enabled, whether or not slide
            ' sharing is on.
            ExportDirtySlides(Pres)
        End If

    End Sub

    'fire an events when slide show starts or advances
    Private Sub Application_SlideShowBegin(ByVal Wn As SlideShowWindow) Handles Application.SlideShowBegin

        ' Change to correct mode
        PptMachine.Mode = "show"

        ' Get basic file information for current presentation
        SyncPresentationData(Wn.Presentation)

        ' Set flag
        SendEvent("Slide show start", False)
        ' Exporting is raised around the export block, so a Next arriving meanwhile is only
        ' recorded in SkippedNext; SendEvent also skips slide upload while it is set.
        Exporting = True

        ' Export dirty slides
        If My.Settings.shareSlides And My.Settings.enabled And (Not Wn.Presentation.Saved) Then ' slides exported
            ' Export runs only for unsaved presentations; a saved one had its dirty slides
            ' exported by the save handler when the add-in was enabled.
            Dim ef = New ExportForm
            ef.Show()
            ef.Update()
            ExportDirtySlides(Wn.Presentation)
            ef.Close()
            If Application.Windows.Count > 0 Then 'slides were exported in edit view, need to re-activate slideshow window
                Application.Windows(1).Activate()
            End If
            Application.SlideShowWindows(1).Activate()
        End If
        Exporting = False

        ' Check for missed NEXT
        If SkippedNext Then
            LogMessage("Missed a NEXT call while performing slide export - doing it now.")
            ' Several advances during one export collapse into this single replay, which reports
            ' the latest position PptMachine holds and uploads that slide.
            SkippedNext = False
            SendEvent("Next", True)
        End If

    End Sub

    'fire an event when slide show ends
    Private Sub Application_SlideShowEnd(ByVal Pres As Presentation) Handles Application.SlideShowEnd

        ' Change to correct mode
        PptMachine.Mode = "edit"
        LogMessage("Slide show end")

        'Synch basic data for new presentation
        SyncPresentationData(Pres)

        SendEvent("Slide show stop", False)

    End Sub

    Private Function Application_SlideShowOnNext(ByVal Wn As SlideShowWindow)
        Return Nothing
    End Function

    Private Sub Application_SlideShowNextSlide(ByVal Wn As SlideShowWindow) Handles Application.SlideShowNextSlide
        'add a marker for when we advance when slides are exporting. This so we can re-synch at the end ofa  slide export  (else advance N events lost)

        On Error Resume Next

        ' Set data
        PptMachine.CurrentSlide = Wn.View.CurrentShowPosition
        ' GetClickCount gives the number of builds on the slide and GetClickIndex the builds
        ' already played, so a new slide with three builds reports BuildCount 3 and BuildPos 0.
        ' Under On Error Resume Next a failed read leaves that field at its old value.
        PptMachine.BuildCount = Wn.View.GetClickCount()
        PptMachine.BuildPos = Wn.View.GetClickIndex()
        ' SendEvent finds the image to attach by this ID, matching the <SlideID>.png names that
        ' ExportAll and ExportSlide write.
        PptMachine.SlideId = Wn.View.Slide.SlideID ' added v1.0.7

        LogMessage("Next detected. Now at Slide " & PptMachine.CurrentSlide)

        If Exporting Then
            LogMessage("NEXT event during slide export")
            SkippedNext = True
        Else
            SkippedNext = False
            SendEvent("Next", True)
        End If

    End Sub

    'fire an event when a slide build fires
    Private Sub Application_SlideShowOnNextBuild(ByVal Wn As SlideShowWindow) Handles Application.SlideShowNextBuild

        'This location with this code works better than 'advance' location

        On Error Resume Next

        ' Only BuildPos changes here; slide, build count and ID keep the values from the last Next
        ' event.
        PptMachine.BuildPos = Wn.View.GetClickIndex()

        SendEvent("Slide build", False)

    End Sub

    'fire an event when a slide build is un-fired
    Private Sub Application_SlideShowOnPrevious(ByVal Wn As SlideShowWindow) Handles Application.SlideShowOnPrevious

        On Error Resume Next

        PptMachine.BuildPos = Wn.View.GetClickIndex()
        SendEvent("Slide unbuild", False)

    End Sub

    'fires when anything is selected and when slide edit level is entered (which in PPT 2007 at least selects a slide) and when text is edited
    'use to tag dirty slides
    Private Sub Application_WindowSelectionChange(ByVal Sel As Selection) Handles Application.WindowSelectionChange

        LogMessage("Selection change, type = " & Sel.Type)

        ' In normal view, picking a thumbnail gives a slides selection; any later shape or text
        ' selection is treated as an edit of that slide.
        If Sel.Type = PpSelectionType.ppSelectionSlides Then
            'slide selected
            SlideBeingEdited = Sel.SlideRange(1)
        Else
            If Sel.Type <> PpSelectionType.ppSelectionNone And Not SlideBeingEdited Is Nothing Then
                ' Mark slide as edited
                LogMessage("Tagging slide " & SlideBeingEdited.SlideIndex & " as dirty")
                ' Delete then Add leaves the tag reading true whatever it held before;
                ' ExportDirtySlides exports only slides whose tag reads true.
                SlideBeingEdited.Tags.Delete("CYNOTIXDIRTY")
                SlideBeingEdited.Tags.Add("CYNOTIXDIRTY", "true")
            End If
        End If

    End Sub

    'new slide added fires slide added event AND selection change event?
    Private Sub Application_PresentationNewSlide(ByVal Sld As Slide) Handles Application.PresentationNewSlide

        ' If in edit mode, tag slides.

        If PptMachine.Mode = "show" Then 'triggers to often in slideshow mode
            LogMessage("New slide (show mode)")
        Else
            LogMessage("New slide added " & Sld.SlideID)
            'this event fires AFTER the new slide has been added on a split so its marked correctly
            Sld.Tags.Add("CYNOTIXDIRTY", "true")
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the image folder from scratch: deletes and recreates it, exports every slide, then
    ''' renames PowerPoint's numbered files to &lt;SlideID&gt;.png so names stay valid when slides
    ''' are reordered, and finally clears slide dirty tags and marks the presentation clean.
    ''' </summary>
    Public Sub ExportAll(ByVal Pres As Presentation)

        ' Clean up and re-export all slides in presentation

        LogMessage("Exporting all (" & Pres.Slides.Count & ") slides in " & Pres.Name)

        Dim ef = New ExportForm
        ef.Show()
        ef.Update()

        Dim ImageDirectoryPath = ExportFolder & "\" & ImageDirectory

        'make sure image directory exists
        If My.Computer.FileSystem.DirectoryExists(ImageDirectoryPath) Then
            ' sometimes file still tagged as in-use?
            On Error Resume Next
            ' On Error Resume Next stays in force for the rest of this method, so a failed delete,
            ' export or rename below is skipped without raising.
            My.Computer.FileSystem.DeleteDirectory(ImageDirectoryPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
        My.Computer.FileSystem.CreateDirectory(ImageDirectoryPath)

        ' The rename loop expects this export to name files Slide<number>.PNG by slide number.
        Pres.Export(ImageDirectoryPath, "PNG")

        ' Convert image names back to slide IDs
        For Each slide As Slide In Pres.Slides
            Dim old_name = ImageDirectoryPath & "\Slide" & slide.SlideNumber & ".PNG"
            Dim new_name = slide.SlideID & ".png"
            ' For slide number 3 with SlideID 259, Slide3.PNG becomes 259.png; RenameFile takes
            ' only the new file name, not a path.
            My.Computer.FileSystem.RenameFile(old_name, new_name)
        Next

        ' Delete the temporary dirty tags, and add "clean" label
        For Each slide As Slide In Pres.Slides
            slide.Tags.Delete("CYNOTIXDIRTY")
        Next

        Pres.Tags.Delete("CYNOTIXDIRTY")
        Pres.Tags.Add("CYNOTIXDIRTY", "false")

        LogMessage("Export all complete - " & Pres.Slides.Count & " slides exported.")
        ef.Close()

    End Sub

    ''' <summary>
    ''' Writes one slide as &lt;SlideID&gt;.png into filePath with width 400 and height argument 0,
    ''' deleting any earlier file of that name first.
    ''' </summary>
    Private Function ExportSlide(ByVal slide As Slide, ByVal filePath As String)

        Dim filename = filePath & "\" & slide.SlideID & ".png"

        If My.Computer.FileSystem.FileExists(filename) Then
            My.Computer.FileSystem.DeleteFile(filename)
        End If

        slide.Export(filename, "PNG", 400, 0)

    End Function

    Private Sub ExportDirtySlides(ByVal Pres As Presentation)

        LogMessage("Exporting dirty slides")

        Dim exportedSlideCount = 0
        Dim imageDirectoryPath = ExportFolder & "\" & ImageDirectory

        For Each sld As Slide In Pres.Slides

            ' The tag is deleted after the check on every slide, so each edit exports a slide
            ' once; a slide without the tag does not read true and is skipped.
            If sld.Tags("CYNOTIXDIRTY") = "true" Then
                exportedSlideCount += 1
                ExportSlide(sld, imageDirectoryPath)
            End If
            sld.Tags.Delete("CYNOTIXDIRTY")

        Next sld

        LogMessage(exportedSlideCount & " dirty slides exported")

    End Sub

    ' Fill PPTMachine object with basic data about current file and presentation
    Private Sub SyncPresentationData(ByVal Pres As Presentation)

        PptMachine.SlideCount = Pres.Slides.Count
        PptMachine.FileName = Pres.Name
        PptMachine.FilePath = Pres.Path
        PptMachine.Saved = Pres.Saved

        ' For an unsaved presentation Path is empty, so fullpath is just a backslash and the name,
        ' File.Exists fails and both date fields become empty.
        Dim fullpath As String = Pres.Path + "\" + Pres.Name

        If File.Exists(fullpath) Then
            ' The "u" format gives a universal sortable string with a space between date and time;
            ' replacing that space with T gives the ISO 8601 shape sent to the server.
            PptMachine.FileCreated = File.GetCreationTimeUtc(fullpath).ToUniversalTime().ToString("u").Replace(" ", "T")
            PptMachine.FileLastWrite = File.GetLastWriteTimeUtc(fullpath).ToUniversalTime().ToString("u").Replace(" ", "T")
        Else
            LogMessage("File at " + fullpath + " not found - created/modified data not available.")
            PptMachine.FileCreated = ""
            PptMachine.FileLastWrite = ""
        End If

        ' Set up slide export for this presentation
        ImageDirectory = GetImageDirectory(Pres)
        If Not My.Computer.FileSystem.DirectoryExists(ExportFolder & "\" & ImageDirectory) Then
            LogMessage("Creating slide export directory " & ImageDirectory)
            My.Computer.FileSystem.CreateDirectory(ExportFolder & "\" & ImageDirectory)
        End If

    End Sub

    ' Given a PPT presentation file, return an name for the directory where exported slides can
    ' be stored
    Private Function GetImageDirectory(ByVal Pres As Presentation)

        ' If file saved, name is hash of file name, otherwise hash of presentation name

        Dim base64Hash As String

        ' MD5 of the full name gives the same folder for the same path, and its 16 bytes become 24
        ' Base64 characters. Of the Base64 alphabet only the slash is among the characters removed
        ' below, so plus and equals signs stay.
        Dim hasher = MD5.Create()
        Dim encodedString = System.Text.Encoding.UTF8.GetBytes(Pres.FullName)
        Dim hash = hasher.ComputeHash(encodedString)
        base64Hash = Convert.ToBase64String(hash)

        ' remove characters that can't go in Windows file system
        base64Hash = System.Text.RegularExpressions.Regex.Replace(base64Hash, "[""<>:/\|?*]", String.Empty)

        LogMessage("Show " & Pres.Name & " has MD5 hash " & base64Hash)

        Return base64Hash

    End Function

    ' Set server based on machineAlias setting (which should start with "prod", "dev", or "local")
    Public Function SetServer()

        LogMessage("Setting server address")
        LogMessage(My.Settings.machineAlias)

        ' set default to prod
        Dim target = "https://dashboard.slideserver.example"

        ' Substring throws when the alias is too short, and the catch keeps whatever target was
        ' set so far: an empty alias stays on the default, an alias such as dev1 sets dev then
        ' throws on the five-character test and stays on dev, and one starting with local ends on
        ' the local address.
        Try
            If My.Settings.machineAlias.Substring(0, 3) = "dev" Then target = "https://dev.slideserver.example"
            If My.Settings.machineAlias.Substring(0, 5) = "local" Then target = My.Settings.localServer
        Catch ex As ArgumentOutOfRangeException
            'string not long enough
        End Try

        LogMessage("Setting server address to " & target)
        My.Settings.server = target
        My.Settings.Save()

    End Function

    ' Set slide share based on value
    Public Function setSlideShare(ByVal Enabled As Boolean)

        LogMessage(" ")
        LogMessage("Setting slide share to " & Enabled)

        ' Set variable
        My.Settings.shareSlides = Enabled

        ' Set presentation tag
        If Application.Presentations.Count > 0 Then
            ' The tag is stored on the active presentation, so the choice travels with that file
            ' and SyncSlideSharing restores it on the next open or activation.
            Application.ActivePresentation.Tags.Delete("CYNOTIXSLIDESHARE")
            Application.ActivePresentation.Tags.Add("CYNOTIXSLIDESHARE", IIf(Enabled, "enabled", "disabled"))
        End If

        ' Fire App event
        SendEvent("Slide sharing " & IIf(My.Settings.shareSlides, "enabled", "disabled"), False)

        ' Delete image directory if not sharing and a presentation is open
        If Enabled = False And Application.Presentations.Count > 0 Then
            DeleteImageDirectory(Application.ActivePresentation)
        End If

        ' Update UI
        ribbonUI.Invalidate()

    End Function

    ' Show presentation tags for current presentation - for debugging
    Public Sub ShowPresentationTags(ByVal Pres As Presentation)

        Dim pptTags = Pres.Tags
        Dim LoopC As Integer

        For LoopC = 1 To pptTags.Count
            LogMessage("Tag #" & LoopC & ": Name=" & pptTags.Name(LoopC) & " Value=" & pptTags.Value(LoopC))
        Next

    End Sub

    ' Set slide sharing based on presentation tag setting
    Public Sub SyncSlideSharing(ByVal Pres As Presentation)

        ' Values are compared in lower case, so ENABLED counts as enabled. Any other value,
        ' including a missing tag, disables sharing and writes a disabled tag; every path sends a
        ' sharing event through setSlideShare.
        Dim tmpTag = LCase(Pres.Tags("CYNOTIXSLIDESHARE"))
        LogMessage("CYNOTIXSLIDESHARE tag: " & tmpTag)

        If tmpTag = "enabled" Then
            LogMessage("CYNOTIXSLIDESHARE tag found, enabling slide sharing")
            setSlideShare(True)
        ElseIf tmpTag = "disabled" Then
            LogMessage("CYNOTIXSLIDESHARE tag found, disabling slide sharing")
            setSlideShare(False)
        Else
            LogMessage("No CYNOTIXSLIDESHARE tag found, disabling slide sharing")
            setSlideShare(False)
            Pres.Tags.Add("CYNOTIXSLIDESHARE", "disabled")
        End If

    End Sub

    ' Delete image export directory for this presentation
    Public Sub DeleteImageDirectory(ByVal Pres As Presentation)

        ' The folder name is recomputed from Pres rather than taken from ImageDirectory, so this
        ' removes that presentation's folder even when another one was synced last; delete errors
        ' are ignored.
        Dim tmpName = GetImageDirectory(Pres)
        If My.Computer.FileSystem.DirectoryExists(ExportFolder & "\" & tmpName) Then
            On Error Resume Next
            My.Computer.FileSystem.DeleteDirectory(ExportFolder & "\" & tmpName, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If

    End Sub

End Class
