' Sends one activity event to the server as a multipart POST built from PptMachine and settings,
' optionally with the current slide's PNG. Callers start it without awaiting, so it runs
' synchronously up to the first Await; the form is therefore built from the state current at the
' call, and the request finishes later. The outcome is stored in Status for the ribbon status
' label, and HeartBeat.ExitSleep is called once a request completes or fails with
' HttpRequestException.
Imports System.IO
Imports Microsoft.Office.Interop
Imports System.Security.Cryptography
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.Runtime.InteropServices

Partial Public Class ThisAddIn

    Private Shared ReadOnly client As New System.Net.Http.HttpClient()

    'Fire an event - so Cynotix can track what is going on - this code can be called for every operation WITHOUT significant slowdown (60ms per call) ON LOCALHOST at least
    Public Async Function SendEvent(strEventType, uploadSlide) As Task

        ' Check if we are enabled
        If My.Settings.enabled = False Then
            ' Both early returns leave Status and the ribbon untouched, since nothing is sent when
            ' disabled or when no presentation is open.
            LogMessage("Event (not sent as disabled): " & strEventType)
            Return
        End If

        ' Check if there's an active presentation
        If Me.Application.Presentations.Count = 0 Then
            LogMessage("Event (not sent as no active presentation): " & strEventType)
            Return
        End If

        ' Set up event to send to server using new method
        LogMessage("Sending event to API via POST: " & strEventType)

        ' Post object
        Dim client As New System.Net.Http.HttpClient()

        ' Build form
        ' NOTE - no need to encode this here, as this is done automatically when pass as a POST parameter
        Dim form As New System.Net.Http.MultipartFormDataContent
        ' PptMachine is late bound, so numeric and Boolean fields are converted to strings when
        ' passed to StringContent; a Boolean such as shareSlides is sent as True or False.
        form.Add(New System.Net.Http.StringContent(PptMachine.HostName), "hostName")
        form.Add(New System.Net.Http.StringContent(My.Settings.machineAlias), "alias")
        form.Add(New System.Net.Http.StringContent(My.Settings.shareSlides), "shareSlides")
        form.Add(New System.Net.Http.StringContent(PptMachine.CurrentIp), "ip")

        form.Add(New System.Net.Http.StringContent(strEventType), "eventType")

        form.Add(New System.Net.Http.StringContent(PptMachine.SlideCount), "slideCount")
        form.Add(New System.Net.Http.StringContent(PptMachine.FileName), "fileName")
        form.Add(New System.Net.Http.StringContent(PptMachine.FilePath), "filePath")
        form.Add(New System.Net.Http.StringContent(PptMachine.Saved), "saved")
        form.Add(New System.Net.Http.StringContent(PptMachine.FileCreated), "fileCreated")
        form.Add(New System.Net.Http.StringContent(PptMachine.FileLastWrite), "fileLastWrite")

        form.Add(New System.Net.Http.StringContent(PptMachine.Mode), "mode")
        form.Add(New System.Net.Http.StringContent(PptMachine.SlideId), "slideId")
        form.Add(New System.Net.Http.StringContent(PptMachine.CurrentSlide), "currentSlide")
        form.Add(New System.Net.Http.StringContent(PptMachine.BuildPos), "buildPosition")
        form.Add(New System.Net.Http.StringContent(PptMachine.BuildCount), "buildCount")

        ' Only slide advances pass uploadSlide True; the image is attached when no export is
        ' running and sharing is on, using the <SlideId>.png name the export methods write.
        If uploadSlide And Not Exporting And My.Settings.shareSlides Then
            Dim filename As String = ExportFolder & "\" & ImageDirectory & "\" & PptMachine.SlideId & ".png"

            Dim fil As FileInfo
            fil = New FileInfo(filename)

            If fil.Exists Then

                LogMessage("Adding slide " & PptMachine.SlideId & " to POST request")

                Dim fileSize = fil.Length

                ' The whole file is read into memory by its FileInfo length, so a 50,000-byte PNG
                ' becomes a 50,000-byte part named slide with file name file.png.
                Dim fstream As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read)
                Dim reader As BinaryReader = New BinaryReader(fstream)

                Dim loadedFile As Byte()
                loadedFile = reader.ReadBytes(fileSize)

                reader.Close()
                fstream.Close()

                form.Add(New System.Net.Http.ByteArrayContent(loadedFile, 0, loadedFile.Length), "slide", "file.png")
            Else
                LogMessage("Failed to attach slide " & PptMachine.SlideId & " to POST request - file doesn't exist")
            End If

        End If

        ' Set machine ID and Show ID in header

        ' Each call uses its own new client, so these headers are added once per request and never
        ' pile up.
        client.DefaultRequestHeaders.Add("x-api-key", My.Settings.api_key)
        client.DefaultRequestHeaders.Add("x-machine-id", PptMachine.ComputerId)
        client.DefaultRequestHeaders.Add("x-show-id", My.Settings.eventId)

        Dim ResponseMsg As String = ""
        Dim ResponseContent As String = ""

        ' Add for 2.4.0
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        ' TLS 1.2 has just been set for the whole process before posting.
        Try
            Dim response As System.Net.Http.HttpResponseMessage = Await client.PostAsync(My.Settings.server & "/api/v1/event", form)

            ' Assigning the StatusCode enum to a String stores its number, for example 401, which
            ' the failure log prints.
            ResponseMsg = response.StatusCode

            ResponseContent = Await response.Content.ReadAsStringAsync()
            Console.WriteLine(response.StatusCode.ToString())
            Console.WriteLine(ResponseContent)

            ' A non-success code throws HttpRequestException here, as do network failures in
            ' PostAsync, and the catch marks Status as notAuthorised.
            response.EnsureSuccessStatusCode()

            Dim responseBody = Await response.Content.ReadAsStringAsync()

            Me.Status = "ok"

        Catch e As HttpRequestException

            LogMessage("Event sending failed - check machine Is online And eventID/API key are correct.")
            LogMessage("Response from server was: " & ResponseMsg & " - " & ResponseContent)
            Me.Status = "notAuthorised"

        End Try

        ' The status label is refreshed only once the ribbon has supplied ribbonUI, and not for
        ' the two close events.
        If Not (ribbonUI Is Nothing) And strEventType <> "PPT close" And strEventType <> "File close" Then
            ribbonUI.InvalidateControl("statusLabel")
        End If

        HeartBeat.ExitSleep()

        LogMessage("Event sent")

    End Function

End Class
