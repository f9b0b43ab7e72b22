' Stand-in for PowerPoint's object model (PowerPoint.Application and what the add-in reads of it late-bound), which
' can't be had here: presentations and their slides from the data file's <PowerPoint> element, e.g.
'   <PowerPoint><Presentation Name="Talk.pptm" Path="/tmp"><Slide Name="Title"/><Slide Name="Agenda"/></Presentation></PowerPoint>
Imports System.Xml.Linq

Namespace OfficeApps.PowerPoint

    ''' <summary>
    ''' Builds presentations and slides from the data file, adding a default presentation or slide
    ''' when none is given. ActivePresentation is always the first presentation here, while
    ''' PowerPoint gives the one in the active window.
    ''' </summary>
    Public Class Application
        Inherits OfficeApplication

        Public Sub New(contents As XElement)
            MyBase.New("Microsoft PowerPoint", "Menu Bar")
            Presentations = New OfficeCollection(Of Presentation) With {.Parent = Me}
            For Each element In contents.Elements("Presentation")
                Presentations.Append(New Presentation(Me, element))
            Next
            If Presentations.Count = 0 Then Presentations.Append(New Presentation(Me, New XElement("Presentation")))
        End Sub

        Public ReadOnly Property Presentations As OfficeCollection(Of Presentation)

        Public ReadOnly Property ActivePresentation As Presentation
            Get
                Return If(Presentations.Count = 0, Nothing, Presentations(1))
            End Get
        End Property

        Public Overrides Function CodeDocuments() As List(Of OfficeDocument)
            Return Presentations.Cast(Of OfficeDocument)().ToList()
        End Function
    End Class

    Public Class Presentation
        Inherits OfficeDocument

        Public Sub New(application As Application, element As XElement)
            Me.Application = application
            Parent = application
            Name = OfficeApplication.Attr(element, "Name", "Presentation1.pptm")
            Path = OfficeApplication.Attr(element, "Path")
            Slides = New OfficeCollection(Of Slide) With {.Parent = Me}
            For Each slide In element.Elements("Slide")
                Slides.Append(New Slide With {.Parent = Me, .SlideIndex = Slides.Count + 1, .SlideID = 255 + Slides.Count + 1,
                    .Name = OfficeApplication.Attr(slide, "Name", "Slide" & (Slides.Count + 1))})
            Next
            If Slides.Count = 0 Then Slides.Append(New Slide With {.Parent = Me, .SlideIndex = 1, .SlideID = 256, .Name = "Slide1"})
        End Sub

        Public ReadOnly Property Slides As OfficeCollection(Of Slide)
    End Class

    Public Class Slide
        Inherits OfficeItem

        Public Property SlideIndex As Integer
        Public Property SlideID As Integer
    End Class

End Namespace
