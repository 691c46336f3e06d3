' Gathers this machine's identity and presentation state into one object with public fields. The
' constructor makes sure a persistent machine id exists, resolves the host name and an IPv4
' address, sets the file and slide-id fields to empty strings and sets the mode to "edit". The
' slide and build counters keep their default of zero.
Imports System
Imports System.Net
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows.Forms
Imports System.Timers


Public Class Machine
    Public CurrentSlide As Integer
    Public SlideCount As Integer
    Public BuildCount As Integer
    Public BuildPos As Integer
    Public Mode As String
    Public FileName As String
    Public FilePath As String
    Public FileCreated As String
    Public FileLastWrite As String
    Public HostName As String
    Public CurrentIp As String
    Public ComputerId As String
    Public SlideId As String
    Public Saved As Boolean

    Public Sub New()
        ' When the stored id is empty, a fresh GUID is generated and saved at once, so later
        ' constructions reuse the same id.
        If My.Settings.machineId = Guid.Empty Then
            My.Settings.machineId = Guid.NewGuid()
            My.Settings.Save()
        End If
        ComputerId = My.Settings.machineId.ToString()
        HostName = Dns.GetHostName()
        Dim ipEntry As IPHostEntry = Dns.GetHostEntry(HostName)
        Dim ips() As IPAddress = ipEntry.AddressList
        ' Each IPv4 address overwrites the previous one, so the last IPv4 entry in the list wins;
        ' with none, CurrentIp stays Nothing.
        For Each _ip As IPAddress In ips
            If _ip.AddressFamily = Sockets.AddressFamily.InterNetwork Then 'IPv4
                CurrentIp = _ip.ToString()
            End If
        Next
        HostName = Dns.GetHostName()
        FileName = ""
        FilePath = ""
        FileCreated = ""
        FileLastWrite = ""
        Mode = "edit"
        SlideId = ""
    End Sub

End Class
