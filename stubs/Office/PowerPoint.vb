' Stand-in for Microsoft PowerPoint (see the README): a presentation whose slide takes the
' clipboard's metafile as a picture and exports it. Not PowerPoint: it renders nothing; a PNG export
' is a blank image of the shape's size, a metafile export writes the pasted metafile.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpSlideLayout
        ppLayoutBlank = 12
    End Enum
    Public Enum PpPasteDataType
        ppPasteDefault = 0
        ppPasteEnhancedMetafile = 2
    End Enum
    Public Enum PpShapeFormat
        ppShapeFormatPNG = 2
        ppShapeFormatEMF = 5
    End Enum
    Public Enum PpExportMode
        ppRelativeToSlide = 1
    End Enum

    Public Class Application
        Friend Quitted As Boolean
        Public ReadOnly Property Presentations As Presentations
            Get
                If Quitted Then Throw New COMException("The application has quit")
                Return New Presentations(Me)
            End Get
        End Property
        Public Sub Quit()
            Quitted = True
        End Sub
    End Class

    Public Class Presentations
        Private ReadOnly app As Application
        Friend Sub New(app As Application)
            Me.app = app
        End Sub
        ''' <summary>
        ''' WithWindow is ignored, whereas in PowerPoint it decides whether the new presentation
        ''' gets a window.
        ''' </summary>
        Public Function Add(Optional WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            Return New Presentation(app)
        End Function
    End Class

    Public Class Presentation
        Private ReadOnly app As Application
        Friend Closed As Boolean
        Public ReadOnly Property Slides As Slides
        Friend Sub New(app As Application)
            Me.app = app
            Slides = New Slides(Me)
        End Sub
        Friend Sub Check()
            If Closed OrElse app.Quitted Then Throw New COMException("The presentation has been closed")
        End Sub
        Public Sub Close()
            Check()
            Closed = True
        End Sub
    End Class

    Public Class Slides
        Private ReadOnly owner As Presentation
        Friend Sub New(owner As Presentation)
            Me.owner = owner
        End Sub
        ''' <summary>
        ''' Index and Layout are ignored. Each call gives a new empty slide that the presentation
        ''' does not keep, unlike PowerPoint, which inserts a slide of that layout at Index.
        ''' </summary>
        Public Function Add(Index As Integer, Layout As PpSlideLayout) As Slide
            owner.Check()
            Return New Slide(owner)
        End Function
    End Class

    Public Class Slide
        Public ReadOnly Property Shapes As Shapes
        Friend Sub New(owner As Presentation)
            Shapes = New Shapes(owner)
        End Sub
    End Class

    Public Class Shapes
        Private ReadOnly owner As Presentation
        Friend ReadOnly Items As New List(Of Shape)
        Friend Sub New(owner As Presentation)
            Me.owner = owner
        End Sub
        ''' <summary>Takes the clipboard's metafile as a picture sized by its frame.</summary>
        Public Function PasteSpecial(Optional DataType As PpPasteDataType = PpPasteDataType.ppPasteDefault, Optional DisplayAsIcon As MsoTriState = MsoTriState.msoFalse) As ShapeRange
            ' DataType and DisplayAsIcon are ignored, so every paste takes the clipboard's
            ' enhanced metafile or throws, while PowerPoint pastes in the requested format.
            owner.Check()
            Dim bytes As Byte() = Clipboard.GetMetafile()
            If bytes Is Nothing Then Throw New COMException("The clipboard holds no picture")
            Dim shape As New Shape(Me, bytes)
            Items.Add(shape)
            Return New ShapeRange(shape)
        End Function
    End Class

    Public Class ShapeRange
        Private ReadOnly list As New List(Of Shape)
        Friend Sub New(shape As Shape)
            list.Add(shape)
        End Sub
        Default Public ReadOnly Property Item(Index As Object) As Shape
            Get
                Return list(CInt(Index) - 1)
            End Get
        End Property
        Public Sub Delete()
            For Each s In list
                s.Delete()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The crop values are only stored and Export ignores them, whereas cropping in PowerPoint
    ''' trims the picture.
    ''' </summary>
    Public Class PictureFormat
        Public Property CropTop As Single
        Public Property CropRight As Single
    End Class

    Public Class Shape
        Private ReadOnly owner As Shapes
        Private ReadOnly metafileBytes As Byte()
        Private w, h As Single
        Public ReadOnly Property PictureFormat As New PictureFormat
        Public Property LockAspectRatio As MsoTriState = MsoTriState.msoFalse

        Friend Sub New(owner As Shapes, bytes As Byte())
            Me.owner = owner
            metafileBytes = bytes
            Dim size = Metafile.FrameSize(bytes)
            w = size.Width
            h = size.Height
        End Sub

        ''' <summary>While the aspect ratio is locked, a new height scales the width too.</summary>
        Public Property Height As Single
            Get
                Return h
            End Get
            Set(value As Single)
                If LockAspectRatio = MsoTriState.msoTrue AndAlso h > 0 Then w = w * value / h
                h = value
            End Set
        End Property

        Public Property Width As Single
            Get
                Return w
            End Get
            Set(value As Single)
                If LockAspectRatio = MsoTriState.msoTrue AndAlso w > 0 Then h = h * value / w
                w = value
            End Set
        End Property

        ''' <summary>
        ''' ScaleWidth, ScaleHeight and ExportMode are ignored. The PNG takes the shape's width and
        ''' height in points as its pixel size, at least 1 each.
        ''' </summary>
        Public Sub Export(PathName As String, Filter As PpShapeFormat, Optional ScaleWidth As Integer = 0, Optional ScaleHeight As Integer = 0,
                          Optional ExportMode As PpExportMode = PpExportMode.ppRelativeToSlide)
            If Not owner.Items.Contains(Me) Then Throw New COMException("The shape has been deleted")
            Select Case Filter
                Case PpShapeFormat.ppShapeFormatEMF
                    File.WriteAllBytes(PathName, metafileBytes)
                Case PpShapeFormat.ppShapeFormatPNG
                    Using bmp As New Bitmap(Math.Max(1, CInt(w)), Math.Max(1, CInt(h))), fs = File.Create(PathName)
                        bmp.Save(fs, Imaging.ImageFormat.Png)
                    End Using
                Case Else
                    Throw New COMException("The stand-in does not export format " & Filter)
            End Select
        End Sub

        Public Sub Delete()
            owner.Items.Remove(Me)
        End Sub
    End Class

End Namespace
