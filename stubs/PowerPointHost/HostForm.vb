' Stand-in for the PowerPoint program: a window that loads the add-in as Office would (the class
' marked StartupObject, built with a Factory and this window as its service provider, then
' Initialize, Startup, ribbon and onLoad), draws the ribbon's XML as plain controls bound to its
' callbacks, and offers PowerPoint's commands, which raise PowerPoint's events through the
' stand-in object model. Start: PowerPointHost.exe [presentation files].
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.VisualStudio.Tools.Applications.Runtime

Public Class HostForm
    Inherits Form
    Implements IRibbonUI, IServiceProvider

    Public ReadOnly App As New Application
    Public ReadOnly AddIn As IStartup
    Public ReadOnly RibbonControls As New Dictionary(Of String, Control)
    Private ReadOnly ribbon As IRibbonExtensibility
    Private ReadOnly refreshers As New Dictionary(Of String, Action)
    Private ReadOnly presses As New Dictionary(Of String, Action)
    Private ReadOnly commands As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
    Private ReadOnly shows As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    Private ReadOnly slides As New ListBox With {.Dock = DockStyle.Fill}
    Private refreshing As Boolean

    Public Sub New(ByVal addInFile As String)
        Text = "PowerPoint (stand-in)"
        Size = New Size(1000, 560)
        Controls.Add(slides)
        Controls.Add(commands)
        Dim startup = Reflection.Assembly.LoadFrom(addInFile).GetTypes().First(Function(t) t.IsDefined(GetType(StartupObjectAttribute), False))
        AddIn = CType(Activator.CreateInstance(startup, New Microsoft.Office.Tools.Factory, Me), IStartup)
        AddIn.Initialize()
        AddIn.InitializeDataBindings()
        AddIn.FinishInitialization()
        ribbon = AddIn.CreateRibbonExtensibilityObject()
        Dim ui = XDocument.Parse(ribbon.GetCustomUI("Microsoft.PowerPoint.Presentation")).Root
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        For Each group In ui.Descendants().Where(Function(e) e.Name.LocalName = "group")
            Dim box As New GroupBox With {.Text = CStr(group.Attribute("label")), .AutoSize = True}
            Dim flow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True, .Padding = New Padding(0, 12, 0, 0)}
            For Each el In group.Elements()
                flow.Controls.AddRange(DrawControl(el))
            Next
            box.Controls.Add(flow)
            bar.Controls.Add(box)
        Next
        Controls.Add(bar)
        AddCommands()
        CallBack(CStr(ui.Attribute("onLoad")), Me)
    End Sub

    Private Function ServiceFor(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
        Return If(serviceType Is GetType(Application), App, Nothing)
    End Function

    ''' <summary>Calls one of the ribbon's callbacks; as in Office, an error in it is only reported.</summary>
    Private Function CallBack(ByVal name As String, ParamArray args() As Object) As Object
        Try
            Return ribbon.GetType().GetMethod(name).Invoke(ribbon, args)
        Catch ex As Reflection.TargetInvocationException
            Console.Error.WriteLine("Ribbon callback " & name & " failed: " & ex.InnerException.ToString())
            Return Nothing
        End Try
    End Function

    Private Function DrawControl(ByVal el As XElement) As Control()
        Dim id = CStr(el.Attribute("id"))
        Dim control As New RibbonControl(id)
        Dim attr = Function(name As String) CStr(el.Attribute(name))
        Dim shown As Control
        Select Case el.Name.LocalName
            Case "editBox"
                Dim box As New TextBox With {.Width = 140}
                ' Here onChange fires on every keystroke, whereas Office calls it only once the
                ' user commits the text, by pressing Enter or leaving the box.
                AddHandler box.TextChanged, Sub() If Not refreshing Then CallBack(attr("onChange"), control, box.Text)
                refreshers(id) = Sub() box.Text = CStr(CallBack(attr("getText"), control))
                shown = box
            Case "toggleButton"
                Dim toggle As New CheckBox With {.Appearance = Appearance.Button, .AutoCheck = False, .AutoSize = True, .Text = attr("label")}
                presses(id) = Sub()
                                  toggle.Checked = Not toggle.Checked
                                  CallBack(attr("onAction"), control, toggle.Checked)
                              End Sub
                refreshers(id) = Sub() toggle.Checked = CBool(CallBack(attr("getPressed"), control))
                shown = toggle
            ' Every element other than editBox and toggleButton lands here, so a checkBox,
            ' dropDown or menu is drawn as a plain Label without its callbacks, unlike in Office.
            Case Else ' button, labelControl
                shown = If(el.Name.LocalName = "button", New Button With {.AutoSize = True}, New Label With {.AutoSize = True})
                shown.Text = attr("label")
                If attr("onAction") IsNot Nothing Then presses(id) = Sub() CallBack(attr("onAction"), control)
                ' These getters run only when the add-in invalidates the control, so until then
                ' the control shows its XML label; Office also calls them when it first draws the
                ' ribbon.
                refreshers(id) = Sub()
                                     If attr("getLabel") IsNot Nothing Then shown.Text = CStr(CallBack(attr("getLabel"), control))
                                     ' An Office icon name is kept in Tag, since the stand-in has no Office icons to draw.
                                     Dim image = If(attr("getImage") Is Nothing, Nothing, CallBack(attr("getImage"), control))
                                     If TypeOf image Is Image Then CType(shown, Button).Image = CType(image, Image) Else shown.Tag = image
                                 End Sub
        End Select
        RibbonControls(id) = shown
        If presses.ContainsKey(id) Then AddHandler shown.Click, Sub() Press(id)
        If el.Name.LocalName = "editBox" Then Return {New Label With {.Text = attr("label"), .AutoSize = True}, shown}
        Return {shown}
    End Function

    ''' <summary>Clicks a ribbon button or toggle, as a user would.</summary>
    Public Sub Press(ByVal id As String)
        presses(id)()
    End Sub

    ''' <summary>Types into a ribbon edit box, as a user would.</summary>
    Public Sub TypeText(ByVal id As String, ByVal text As String)
        RibbonControls(id).Text = text
    End Sub

    Public Sub InvalidateRibbon() Implements IRibbonUI.Invalidate
        For Each id In refreshers.Keys.ToList()
            InvalidateControl(id)
        Next
    End Sub

    ''' <summary>Re-reads a control's getters, on the window's thread as Office does.</summary>
    Public Sub InvalidateControl(ByVal ControlID As String) Implements IRibbonUI.InvalidateControl
        If InvokeRequired Then
            BeginInvoke(New Action(Of String)(AddressOf InvalidateControl), ControlID)
            Return
        End If
        refreshing = True
        Try
            refreshers(ControlID)()
        Finally
            refreshing = False
        End Try
    End Sub

    Private Function Active() As Presentation
        Return If(App.Presentations.Count = 0, Nothing, App.ActivePresentation)
    End Function

    Private Sub AddCommands()
        commands.Controls.Add(shows)
        AddHandler shows.SelectionChangeCommitted, Sub() App.Windows(shows.SelectedIndex + 1).Activate()
        AddHandler slides.SelectedIndexChanged, Sub() If Not refreshing AndAlso slides.SelectedIndex >= 0 Then App.SelectSlide(Active().Slides(slides.SelectedIndex + 1))
        Command("New", Sub() App.AddPresentation())
        Command("Open", Sub()
                            Using dialog As New OpenFileDialog
                                If dialog.ShowDialog(Me) = DialogResult.OK Then App.OpenPresentation(dialog.FileName)
                            End Using
                        End Sub)
        Command("Save", Sub()
                            If Active().Path <> "" Then App.SavePresentation(Active()) : Return
                            Using dialog As New SaveFileDialog With {.FileName = Active().Name & ".pptx"}
                                If dialog.ShowDialog(Me) = DialogResult.OK Then App.SavePresentation(Active(), dialog.FileName)
                            End Using
                        End Sub)
        Command("Close", Sub() App.ClosePresentation(Active()))
        Command("New slide", Sub() App.AddSlide(Active()))
        Command("Edit slide", Sub() App.EditSlide(Active().Slides(slides.SelectedIndex + 1)))
        Command("Start show", Sub() App.StartShow(Active()))
        Command("Next", AddressOf App.NextSlide)
        Command("Next build", AddressOf App.NextBuild)
        Command("Previous", AddressOf App.Previous)
        Command("End show", AddressOf App.EndShow)
        Command("Quit", AddressOf Close)
    End Sub

    Private Sub Command(ByVal name As String, ByVal run As Action)
        Dim button As New Button With {.Text = name, .AutoSize = True}
        AddHandler button.Click, Sub()
                                     Try
                                         If App.Presentations.Count > 0 OrElse name = "New" OrElse name = "Open" OrElse name = "Quit" Then run()
                                     Catch ex As ArgumentException ' no slide picked
                                     End Try
                                     ShowPresentations()
                                 End Sub
        commands.Controls.Add(button)
    End Sub

    ''' <summary>Lists the open presentations and the active one's slides.</summary>
    Public Sub ShowPresentations()
        refreshing = True
        Dim picked = slides.SelectedIndex
        shows.Items.Clear()
        slides.Items.Clear()
        For Each pres In App.Presentations
            shows.Items.Add(pres.Name)
        Next
        If Active() IsNot Nothing Then
            shows.SelectedItem = Active().Name
            For Each sld In Active().Slides
                slides.Items.Add("Slide " & sld.SlideIndex & " (id " & sld.SlideID & ", " & sld.Builds & " builds)")
            Next
            slides.SelectedIndex = Math.Min(picked, slides.Items.Count - 1)
        End If
        refreshing = False
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Presentations that are still open get no PresentationClose before Shutdown, whereas
        ' PowerPoint raises that event for each one as it quits.
        AddIn.Shutdown()
        MyBase.OnFormClosing(e)
    End Sub

    Private Class RibbonControl
        Implements IRibbonControl

        Public ReadOnly Property Id As String Implements IRibbonControl.Id

        Public Sub New(ByVal id As String)
            Me.Id = id
        End Sub
    End Class

End Class

Module PowerPointHost

    <STAThread>
    Sub Main(ByVal args As String())
        System.Windows.Forms.Application.EnableVisualStyles()
        Dim host As New HostForm(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PPTMonitoraddin.dll"))
        AddHandler host.Shown, Sub()
                                   For Each file In args
                                       host.App.OpenPresentation(file)
                                   Next
                                   host.ShowPresentations()
                               End Sub
        System.Windows.Forms.Application.Run(host)
        ' Gives the add-in's last event time to leave, as Office waits for its add-ins to unload.
        Threading.Thread.Sleep(1000)
    End Sub

End Module
