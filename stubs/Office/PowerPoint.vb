' Stand-in for PowerPoint's object model (Microsoft.Office.Interop.PowerPoint): the members the
' add-in reads and the events it handles. The stand-in host calls Application's commands, which do
' PowerPoint's part and raise its events. A presentation is a plain text file of slides and tags;
' exports write blank PNG images of the asked size.
Imports System.Drawing
Imports System.IO

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpSelectionType
        ppSelectionNone = 0
        ppSelectionSlides = 1
        ppSelectionShapes = 2
        ppSelectionText = 3
    End Enum

    ''' <summary>A collection indexed from 1, as PowerPoint's are.</summary>
    Public Class Items(Of T)
        Implements IEnumerable(Of T)

        Friend ReadOnly List As New List(Of T)

        Default Public ReadOnly Property Item(ByVal Index As Integer) As T
            Get
                Return List(Index - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return List.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Tags
        Private ReadOnly names As New List(Of String)
        Private ReadOnly values As New List(Of String)

        ''' <summary>The value of a tag, or an empty string when there is none.</summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As String
            Get
                Dim i = names.IndexOf(Name.ToUpperInvariant())
                Return If(i < 0, "", values(i))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return names.Count
            End Get
        End Property

        Public Function Name(ByVal Index As Integer) As String
            Return names(Index - 1)
        End Function

        Public Function Value(ByVal Index As Integer) As String
            Return values(Index - 1)
        End Function

        Public Sub Add(ByVal Name As String, ByVal Value As String)
            Delete(Name)
            names.Add(Name.ToUpperInvariant())
            values.Add(Value)
        End Sub

        Public Sub Delete(ByVal Name As String)
            Dim i = names.IndexOf(Name.ToUpperInvariant())
            If i >= 0 Then
                names.RemoveAt(i)
                values.RemoveAt(i)
            End If
        End Sub
    End Class

    Public Class Slide
        Friend ReadOnly Parent As Presentation

        Public ReadOnly Property SlideID As Integer
        Public ReadOnly Property Tags As New Tags
        ''' <summary>Animation steps on the slide; each edit in the stand-in adds one.</summary>
        Public Property Builds As Integer

        Friend Sub New(ByVal parent As Presentation, ByVal id As Integer)
            Me.Parent = parent
            SlideID = id
        End Sub

        Public ReadOnly Property SlideIndex As Integer
            Get
                Return Parent.Slides.List.IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property SlideNumber As Integer
            Get
                ' This is always equal to the slide's position in this stub, whereas in PowerPoint
                ' the number also shifts with the presentation's first slide number in its page
                ' setup.
                Return SlideIndex
            End Get
        End Property

        ''' <summary>Writes a blank image; a scale of 0 keeps the slide's 16:9 shape.</summary>
        Public Sub Export(ByVal FileName As String, ByVal FilterName As String, Optional ByVal ScaleWidth As Integer = 0, Optional ByVal ScaleHeight As Integer = 0)
            Dim width = If(ScaleWidth > 0, ScaleWidth, 960)
            Dim height = If(ScaleHeight > 0, ScaleHeight, width * 9 \ 16)
            ' FilterName is ignored here, so the file is always an empty PNG of the computed size;
            ' PowerPoint renders the slide's content in the format that the filter names.
            Using image As New Bitmap(width, height), file As New FileStream(FileName, FileMode.Create)
                image.Save(file, Imaging.ImageFormat.Png)
            End Using
        End Sub
    End Class

    Public Class Presentation
        Public Property Name As String
        Public Property Path As String = ""
        ''' <summary>
        ''' This is a Boolean in this stub, whereas PowerPoint's Presentation.Saved is an
        ''' MsoTriState.
        ''' </summary>
        Public Property Saved As Boolean
        Public ReadOnly Property Slides As New Items(Of Slide)
        Public ReadOnly Property Tags As New Tags

        Public ReadOnly Property FullName As String
            Get
                Return If(Path = "", Name, IO.Path.Combine(Path, Name))
            End Get
        End Property

        ''' <summary>Writes Slide1.PNG, Slide2.PNG and so on into the folder.</summary>
        Public Sub Export(ByVal Path As String, ByVal FilterName As String, Optional ByVal ScaleWidth As Integer = 0, Optional ByVal ScaleHeight As Integer = 0)
            For Each sld In Slides
                sld.Export(IO.Path.Combine(Path, "Slide" & sld.SlideNumber & "." & FilterName), FilterName, ScaleWidth, ScaleHeight)
            Next
        End Sub

        Friend Function AddSlide(ByVal id As Integer) As Slide
            Dim sld As New Slide(Me, id)
            Slides.List.Add(sld)
            Return sld
        End Function

        Friend Function NextSlideId() As Integer
            Return If(Slides.Count = 0, 256, Slides.List.Max(Function(s) s.SlideID) + 1)
        End Function

        ''' <summary>One line a tag or slide: "tag", "slide" (id, builds) or "slidetag" (of the last slide).</summary>
        Friend Sub Write(ByVal file As String)
            Dim lines As New List(Of String)
            For i = 1 To Tags.Count
                lines.Add("tag" & vbTab & Tags.Name(i) & vbTab & Tags.Value(i))
            Next
            For Each sld In Slides
                lines.Add("slide" & vbTab & sld.SlideID & vbTab & sld.Builds)
                For i = 1 To sld.Tags.Count
                    lines.Add("slidetag" & vbTab & sld.Tags.Name(i) & vbTab & sld.Tags.Value(i))
                Next
            Next
            IO.File.WriteAllLines(file, lines)
        End Sub

        Friend Sub Read(ByVal file As String)
            For Each line In IO.File.ReadAllLines(file)
                Dim f = line.Split(ControlChars.Tab)
                Select Case f(0)
                    Case "tag" : Tags.Add(f(1), f(2))
                    Case "slide" : AddSlide(CInt(f(1))).Builds = CInt(f(2))
                    Case "slidetag" : Slides(Slides.Count).Tags.Add(f(1), f(2))
                End Select
            Next
        End Sub
    End Class

    Public Class Selection
        Public ReadOnly Property Type As PpSelectionType
        Public ReadOnly Property SlideRange As New Items(Of Slide)

        Friend Sub New(ByVal type As PpSelectionType, ByVal sld As Slide)
            Me.Type = type
            ' The range always holds just this one slide, whereas PowerPoint's SlideRange can hold
            ' every slide the user has selected.
            SlideRange.List.Add(sld)
        End Sub
    End Class

    Public Class DocumentWindow
        Private ReadOnly app As Application
        Public ReadOnly Property Presentation As Presentation

        Friend Sub New(ByVal app As Application, ByVal pres As Presentation)
            Me.app = app
            Presentation = pres
        End Sub

        Public Sub Activate()
            app.ActivateWindow(Me)
        End Sub
    End Class

    Public Class SlideShowView
        Private ReadOnly pres As Presentation
        Public Property CurrentShowPosition As Integer = 1
        Friend ClickIndex As Integer

        Friend Sub New(ByVal pres As Presentation)
            Me.pres = pres
        End Sub

        Public ReadOnly Property Slide As Slide
            Get
                Return pres.Slides(CurrentShowPosition)
            End Get
        End Property

        Public Function GetClickCount() As Integer
            Return Slide.Builds
        End Function

        Public Function GetClickIndex() As Integer
            Return ClickIndex
        End Function
    End Class

    Public Class SlideShowWindow
        Public ReadOnly Property Presentation As Presentation
        Public ReadOnly Property View As SlideShowView

        Friend Sub New(ByVal pres As Presentation)
            Presentation = pres
            View = New SlideShowView(pres)
        End Sub

        ''' <summary>The stand-in draws no show window, so there is nothing to bring forward.</summary>
        Public Sub Activate()
        End Sub
    End Class

    Public Class Application
        Public Event NewPresentation(ByVal Pres As Presentation)
        Public Event PresentationOpen(ByVal Pres As Presentation)
        Public Event PresentationSave(ByVal Pres As Presentation)
        Public Event PresentationClose(ByVal Pres As Presentation)
        Public Event PresentationNewSlide(ByVal Sld As Slide)
        Public Event WindowActivate(ByVal Pres As Presentation, ByVal Wn As DocumentWindow)
        Public Event WindowSelectionChange(ByVal Sel As Selection)
        Public Event SlideShowBegin(ByVal Wn As SlideShowWindow)
        Public Event SlideShowNextSlide(ByVal Wn As SlideShowWindow)
        Public Event SlideShowNextBuild(ByVal Wn As SlideShowWindow)
        Public Event SlideShowOnPrevious(ByVal Wn As SlideShowWindow)
        Public Event SlideShowEnd(ByVal Pres As Presentation)

        Public ReadOnly Property Presentations As New Items(Of Presentation)
        Public ReadOnly Property Windows As New Items(Of DocumentWindow)
        Public ReadOnly Property SlideShowWindows As New Items(Of SlideShowWindow)
        Private activeWindow As DocumentWindow
        Private newCount As Integer

        Public ReadOnly Property ActivePresentation As Presentation
            Get
                If activeWindow Is Nothing Then Throw New System.Runtime.InteropServices.COMException("There is no active presentation.")
                Return activeWindow.Presentation
            End Get
        End Property

        Friend Sub ActivateWindow(ByVal wn As DocumentWindow)
            activeWindow = wn
            RaiseEvent WindowActivate(wn.Presentation, wn)
        End Sub

        Private Function Show(ByVal pres As Presentation) As DocumentWindow
            Presentations.List.Add(pres)
            Dim wn As New DocumentWindow(Me, pres)
            Windows.List.Add(wn)
            ' A new window is in front while its presentation's events run; WindowActivate follows them.
            activeWindow = wn
            Return wn
        End Function

        Public Function AddPresentation() As Presentation
            newCount += 1
            Dim pres As New Presentation With {.Name = "Presentation" & newCount}
            Dim wn = Show(pres)
            RaiseEvent NewPresentation(pres)
            wn.Activate()
            Return pres
        End Function

        Public Function OpenPresentation(ByVal file As String) As Presentation
            file = IO.Path.GetFullPath(file)
            Dim pres As New Presentation With {.Name = IO.Path.GetFileName(file), .Path = IO.Path.GetDirectoryName(file), .Saved = True}
            pres.Read(file)
            Dim wn = Show(pres)
            RaiseEvent PresentationOpen(pres)
            wn.Activate()
            Return pres
        End Function

        ''' <summary>Saves to the file given, or where it was saved before.</summary>
        Public Sub SavePresentation(ByVal pres As Presentation, Optional ByVal file As String = Nothing)
            file = IO.Path.GetFullPath(If(file, pres.FullName))
            pres.Write(file)
            pres.Name = IO.Path.GetFileName(file)
            pres.Path = IO.Path.GetDirectoryName(file)
            pres.Saved = True
            RaiseEvent PresentationSave(pres)
        End Sub

        Public Sub ClosePresentation(ByVal pres As Presentation)
            RaiseEvent PresentationClose(pres)
            Presentations.List.Remove(pres)
            Windows.List.RemoveAll(Function(w) w.Presentation Is pres)
            activeWindow = Nothing
            If Windows.Count > 0 Then Windows(Windows.Count).Activate()
        End Sub

        Public Function AddSlide(ByVal pres As Presentation) As Slide
            Dim sld = pres.AddSlide(pres.NextSlideId())
            pres.Saved = False
            RaiseEvent PresentationNewSlide(sld)
            SelectSlide(sld)
            Return sld
        End Function

        ''' <summary>Picks the slide's thumbnail.</summary>
        Public Sub SelectSlide(ByVal sld As Slide)
            RaiseEvent WindowSelectionChange(New Selection(PpSelectionType.ppSelectionSlides, sld))
        End Sub

        ''' <summary>Adds an animated shape to the slide and selects it.</summary>
        Public Sub EditSlide(ByVal sld As Slide)
            sld.Builds += 1
            sld.Parent.Saved = False
            RaiseEvent WindowSelectionChange(New Selection(PpSelectionType.ppSelectionShapes, sld))
        End Sub

        Public Sub StartShow(ByVal pres As Presentation)
            If pres.Slides.Count = 0 OrElse SlideShowWindows.Count > 0 Then Return
            Dim wn As New SlideShowWindow(pres)
            SlideShowWindows.List.Add(wn)
            RaiseEvent SlideShowBegin(wn)
            RaiseEvent SlideShowNextSlide(wn)
        End Sub

        ''' <summary>Moves the running show to the next slide; past the last one the show ends.</summary>
        Public Sub NextSlide()
            If SlideShowWindows.Count = 0 Then Return
            Dim wn = SlideShowWindows(1)
            If wn.View.CurrentShowPosition = wn.Presentation.Slides.Count Then
                EndShow()
            Else
                wn.View.CurrentShowPosition += 1
                wn.View.ClickIndex = 0
                RaiseEvent SlideShowNextSlide(wn)
            End If
        End Sub

        ''' <summary>Plays the slide's next animation step, or moves on when all have played.</summary>
        Public Sub NextBuild()
            If SlideShowWindows.Count = 0 Then Return
            Dim view = SlideShowWindows(1).View
            If view.ClickIndex >= view.GetClickCount() Then
                NextSlide()
            Else
                view.ClickIndex += 1
                RaiseEvent SlideShowNextBuild(SlideShowWindows(1))
            End If
        End Sub

        ''' <summary>Takes back the last animation step, or goes to the previous slide.</summary>
        Public Sub Previous()
            If SlideShowWindows.Count = 0 Then Return
            Dim wn = SlideShowWindows(1)
            If wn.View.ClickIndex > 0 Then
                wn.View.ClickIndex -= 1
                RaiseEvent SlideShowOnPrevious(wn)
            ElseIf wn.View.CurrentShowPosition > 1 Then
                wn.View.CurrentShowPosition -= 1
                wn.View.ClickIndex = wn.View.GetClickCount()
                RaiseEvent SlideShowOnPrevious(wn)
                RaiseEvent SlideShowNextSlide(wn)
            End If
        End Sub

        Public Sub EndShow()
            If SlideShowWindows.Count = 0 Then Return
            Dim pres = SlideShowWindows(1).Presentation
            SlideShowWindows.List.Clear()
            RaiseEvent SlideShowEnd(pres)
        End Sub
    End Class

End Namespace
