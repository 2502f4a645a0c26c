' Stand-in for Microsoft Word (see the README): the objects of a story (paragraphs, tables, cells,
' pictures, shapes, equations, fields, bookmarks, notes, comments, sections). Not Word: each wraps
' the XML element that it was read from, and its positions come from the story's layout.
Imports System.Runtime.InteropServices
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports M = DocumentFormat.OpenXml.Math
Imports WP = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    Public Class Tables : Inherits Coll(Of Table)
        Friend Sub New(items As IEnumerable(Of Table))
            MyBase.New(items)
        End Sub
    End Class
    Public Class Cells : Inherits Coll(Of Cell)
        Friend Sub New(items As IEnumerable(Of Cell))
            MyBase.New(items)
        End Sub
    End Class
    Public Class InlineShapes : Inherits Coll(Of InlineShape)
        Friend Sub New(items As IEnumerable(Of InlineShape))
            MyBase.New(items)
        End Sub
    End Class
    Public Class Shapes : Inherits Coll(Of Shape)
        Friend Sub New(items As IEnumerable(Of Shape))
            MyBase.New(items)
        End Sub
    End Class
    Public Class OMaths : Inherits Coll(Of OMath)
        Friend Sub New(items As IEnumerable(Of OMath))
            MyBase.New(items)
        End Sub
    End Class

    ''' <summary>Base of the objects that wrap one element of a story.</summary>
    Public MustInherit Class StoryObject
        Friend ReadOnly Story As Story
        Friend ReadOnly El As OpenXmlElement
        Friend Sub New(story As Story, el As OpenXmlElement)
            Me.Story = story
            Me.El = el
        End Sub
        Public Overridable ReadOnly Property Range As Range
            Get
                Return New Range(Story, Story.StartOf(El), Story.EndOf(El))
            End Get
        End Property
        Friend Function State(key As String, defaultValue As Object) As Object
            Return Story.Doc.GetState(El, key, defaultValue)
        End Function
        Friend Sub SetState(key As String, value As Object)
            Story.Doc.SetState(El, key, value)
        End Sub
    End Class

    Public Class Paragraph : Inherits StoryObject
        Friend Sub New(story As Story, el As OpenXmlElement)
            MyBase.New(story, el)
        End Sub
    End Class

    Public Class Style
        Public ReadOnly Property NameLocal As String
        ''' <summary>
        ''' Fixed in this stub: every style reports wdStyleTypeTable and an empty description, while
        ''' Word's Style gives the style's own type and description.
        ''' </summary>
        Public ReadOnly Property Type As WdStyleType = WdStyleType.wdStyleTypeTable
        Public ReadOnly Property Description As String = ""
        Friend Sub New(name As String)
            NameLocal = name
        End Sub
    End Class

    Public Class Table : Inherits StoryObject
        Friend Sub New(story As Story, el As OpenXmlElement)
            MyBase.New(story, el)
        End Sub
        Private ReadOnly Property Props As W.TableProperties
            Get
                Return El.GetFirstChild(Of W.TableProperties)()
            End Get
        End Property

        ''' <summary>The style that w:tblStyle names, by its name in the styles part.</summary>
        Public ReadOnly Property Style As Style
            Get
                Dim id As String = Props?.TableStyle?.Val?.Value
                If id Is Nothing Then Return New Style("Table Normal")
                Dim st = Story.Doc.Pkg.MainDocumentPart.StyleDefinitionsPart?.Styles?.Elements(Of W.Style)().FirstOrDefault(Function(s) s.StyleId?.Value = id)
                Return New Style(If(st?.StyleName?.Val?.Value, id))
            End Get
        End Property

        Public ReadOnly Property Rows As Rows
            Get
                Return New Rows(Story, El, El.Elements(Of W.TableRow)().Select(Function(r) New Row(Story, r)))
            End Get
        End Property

        ''' <summary>The tables nested in this table's cells.</summary>
        Public ReadOnly Property Tables As Tables
            Get
                Return New Tables(El.Descendants(Of W.Table)().Where(Function(t) t.Ancestors(Of W.Table)().First() Is El).Select(Function(t) New Table(Story, t)))
            End Get
        End Property

        Public Sub [Select]()
            Range.Select()
        End Sub

        ''' <summary>
        ''' AllowAutoFit, PreferredWidthType and PreferredWidth are only kept in the document's
        ''' per-element state here, and the XML and the layout stay as they are; in Word, setting
        ''' them changes the table. PreferredWidth is also write-only here, while Word lets it be
        ''' read.
        ''' </summary>
        Public Property AllowAutoFit As Boolean
            Get
                Return CBool(State("AllowAutoFit", True))
            End Get
            Set(value As Boolean)
                SetState("AllowAutoFit", value)
            End Set
        End Property

        Public Property PreferredWidthType As WdPreferredWidthType
            Get
                Return CType(State("PreferredWidthType", Cell.WidthType(Props?.TableWidth?.Type?.Value)), WdPreferredWidthType)
            End Get
            Set(value As WdPreferredWidthType)
                SetState("PreferredWidthType", value)
            End Set
        End Property

        Public WriteOnly Property PreferredWidth As Single
            Set(value As Single)
                SetState("PreferredWidth", value)
            End Set
        End Property

        ''' <summary>
        ''' Read-only in this stub; Word's Table.Title and Table.Descr can also be set.
        ''' </summary>
        Public ReadOnly Property Title As String
            Get
                Return If(Props?.TableCaption?.Val?.Value, "")
            End Get
        End Property

        Public ReadOnly Property Descr As String
            Get
                Return If(Props?.TableDescription?.Val?.Value, "")
            End Get
        End Property
    End Class

    ''' <summary>A table's rows, or the rows of a range; a table's row settings are stored values.</summary>
    Public Class Rows : Inherits Coll(Of Row)
        Private ReadOnly story As Story
        Private ReadOnly table As OpenXmlElement
        Friend Sub New(story As Story, table As OpenXmlElement, items As IEnumerable(Of Row))
            MyBase.New(items)
            Me.story = story
            Me.table = table
        End Sub
        Private Function Value(key As String) As Single
            Return CSng(story.Doc.GetState(table, key, 0.0F))
        End Function
        Private Sub Put(key As String, v As Object)
            story.Doc.SetState(table, key, v)
        End Sub
        ''' <summary>
        ''' These row settings are stored values that start at 0 and never touch w:tblPr or the
        ''' layout, unlike Word, where they move, indent, align or float the rows.
        ''' </summary>
        Public Property HorizontalPosition As Single
            Get
                Return Value("HorizontalPosition")
            End Get
            Set(v As Single)
                Put("HorizontalPosition", v)
            End Set
        End Property
        Public Property VerticalPosition As Single
            Get
                Return Value("VerticalPosition")
            End Get
            Set(v As Single)
                Put("VerticalPosition", v)
            End Set
        End Property
        Public Property LeftIndent As Single
            Get
                Return Value("LeftIndent")
            End Get
            Set(v As Single)
                Put("LeftIndent", v)
            End Set
        End Property
        Public Property Alignment As WdRowAlignment
            Get
                Return CType(CInt(Value("Alignment")), WdRowAlignment)
            End Get
            Set(v As WdRowAlignment)
                Put("Alignment", CSng(v))
            End Set
        End Property
        Public Property WrapAroundText As Integer
            Get
                Return CInt(Value("WrapAroundText"))
            End Get
            Set(v As Integer)
                Put("WrapAroundText", CSng(v))
            End Set
        End Property
        ''' <summary>
        ''' RulerStyle is ignored, so only LeftIndent changes here; Word with a ruler style other
        ''' than wdAdjustNone also resizes the cells.
        ''' </summary>
        Public Sub SetLeftIndent(LeftIndent As Single, RulerStyle As WdRulerStyle)
            Me.LeftIndent = LeftIndent
        End Sub
    End Class

    Public Class Row : Inherits StoryObject
        Friend Sub New(story As Story, el As OpenXmlElement)
            MyBase.New(story, el)
        End Sub
        Public ReadOnly Property Cells As Cells
            Get
                Return New Cells(El.Elements(Of W.TableCell)().Select(Function(c) New Cell(Story, c)))
            End Get
        End Property
    End Class

    Public Class Cell : Inherits StoryObject
        Friend Sub New(story As Story, el As OpenXmlElement)
            MyBase.New(story, el)
        End Sub

        Friend Shared Function WidthType(type As Object) As WdPreferredWidthType
            If type Is Nothing Then Return WdPreferredWidthType.wdPreferredWidthAuto
            If type.Equals(W.TableWidthUnitValues.Dxa) Then Return WdPreferredWidthType.wdPreferredWidthPoints
            If type.Equals(W.TableWidthUnitValues.Pct) Then Return WdPreferredWidthType.wdPreferredWidthPercent
            Return WdPreferredWidthType.wdPreferredWidthAuto
        End Function

        Private ReadOnly Property CellWidth As W.TableCellWidth
            Get
                Return El.GetFirstChild(Of W.TableCellProperties)()?.TableCellWidth
            End Get
        End Property

        Public ReadOnly Property RowIndex As Integer
            Get
                Return El.Parent.ElementsBefore().OfType(Of W.TableRow)().Count() + 1
            End Get
        End Property

        Public ReadOnly Property ColumnIndex As Integer
            Get
                Return El.ElementsBefore().OfType(Of W.TableCell)().Count() + 1
            End Get
        End Property

        ''' <summary>From w:tcW in twips (dxa / 20 points), else wdUndefined (9999999).</summary>
        Public ReadOnly Property Width As Single
            Get
                Dim cw = CellWidth
                If cw?.Type Is Nothing OrElse Not cw.Type.Value.Equals(W.TableWidthUnitValues.Dxa) OrElse cw.Width Is Nothing Then Return WdConstants.wdUndefined
                Return CSng(Integer.Parse(cw.Width.Value) / 20.0)
            End Get
        End Property

        ''' <summary>
        ''' Gives Width whatever the width type, so a percent width reads as wdUndefined; Word gives
        ''' the percentage when PreferredWidthType is wdPreferredWidthPercent.
        ''' </summary>
        Public ReadOnly Property PreferredWidth As Single
            Get
                Return Width
            End Get
        End Property

        Public ReadOnly Property PreferredWidthType As WdPreferredWidthType
            Get
                Return WidthType(CellWidth?.Type?.Value)
            End Get
        End Property

        ''' <summary>
        ''' Reads only the table's default cell margins and falls back to 5.4 points; a cell's own
        ''' w:tcMar is never consulted, unlike Word's Cell.LeftPadding and RightPadding.
        ''' </summary>
        Private Function Margin(left As Boolean) As Single
            Dim mar = El.Ancestors(Of W.Table)().First().GetFirstChild(Of W.TableProperties)()?.TableCellMarginDefault
            Dim twips As Short? = Nothing
            If mar IsNot Nothing Then twips = If(left, mar.TableCellLeftMargin?.Width?.Value, mar.TableCellRightMargin?.Width?.Value)
            If twips Is Nothing Then Return 5.4F
            Return CSng(twips.Value / 20.0)
        End Function

        Public ReadOnly Property LeftPadding As Single
            Get
                Return Margin(True)
            End Get
        End Property

        Public ReadOnly Property RightPadding As Single
            Get
                Return Margin(False)
            End Get
        End Property
    End Class

    Public Class PictureFormat
        Private ReadOnly owner As StoryObject
        Friend Sub New(owner As StoryObject)
            Me.owner = owner
        End Sub
        ''' <summary>
        ''' Crop values are only stored, and the picture's XML and size don't change; in Word,
        ''' cropping trims the image that is shown.
        ''' </summary>
        Public Property CropRight As Single
            Get
                Return CSng(owner.State("CropRight", 0.0F))
            End Get
            Set(value As Single)
                owner.SetState("CropRight", value)
            End Set
        End Property
        Public Property CropBottom As Single
            Get
                Return CSng(owner.State("CropBottom", 0.0F))
            End Get
            Set(value As Single)
                owner.SetState("CropBottom", value)
            End Set
        End Property
    End Class

    ''' <summary>A picture (wp:inline) or a shape (wp:anchor): size in points from its extent,
    ''' title and description from wp:docPr.</summary>
    Public MustInherit Class DrawingObject : Inherits StoryObject
        Friend Sub New(story As Story, el As OpenXmlElement)
            MyBase.New(story, el)
            If State("OriginalCx", Nothing) Is Nothing Then
                SetState("OriginalCx", Extent.Cx.Value)
                SetState("OriginalCy", Extent.Cy.Value)
            End If
        End Sub
        Private ReadOnly Property Extent As WP.Extent
            Get
                Return El.Descendants(Of WP.Extent)().First()
            End Get
        End Property
        Private ReadOnly Property DocProperties As WP.DocProperties
            Get
                Return El.Descendants(Of WP.DocProperties)().FirstOrDefault()
            End Get
        End Property
        Friend Sub SetExtent(cx As Long, cy As Long)
            Extent.Cx = cx
            Extent.Cy = cy
            Dim ext = El.Descendants(Of DocumentFormat.OpenXml.Drawing.Extents)().FirstOrDefault()
            If ext IsNot Nothing Then
                ext.Cx = cx
                ext.Cy = cy
            End If
        End Sub
        Public Property Width As Single
            Get
                Return CSng(Extent.Cx.Value / 12700.0)
            End Get
            Set(value As Single)
                SetExtent(CLng(value * 12700), Extent.Cy.Value)
            End Set
        End Property
        Public Property Height As Single
            Get
                Return CSng(Extent.Cy.Value / 12700.0)
            End Get
            Set(value As Single)
                SetExtent(Extent.Cx.Value, CLng(value * 12700))
            End Set
        End Property
        Public ReadOnly Property Title As String
            Get
                Return If(DocProperties?.Title?.Value, "")
            End Get
        End Property
        Public ReadOnly Property AlternativeText As String
            Get
                Return If(DocProperties?.Description?.Value, "")
            End Get
        End Property
    End Class

    Public Class InlineShape : Inherits DrawingObject
        Friend Sub New(story As Story, el As OpenXmlElement)
            MyBase.New(story, el)
        End Sub
        Public ReadOnly Property PictureFormat As PictureFormat
            Get
                Return New PictureFormat(Me)
            End Get
        End Property
        Public Overrides ReadOnly Property Range As Range
            Get
                Dim p As Integer = Story.StartOf(El)
                Return New Range(Story, p, p + 1)
            End Get
        End Property
        Public Sub [Select]()
            Range.Select()
        End Sub
        ''' <summary>Gives back the size read from the file (or pasted) and clears the crops.</summary>
        Public Sub Reset()
            SetExtent(CLng(State("OriginalCx", 0L)), CLng(State("OriginalCy", 0L)))
            SetState("CropRight", 0.0F)
            SetState("CropBottom", 0.0F)
        End Sub
    End Class

    Public Class WrapFormat
        Private ReadOnly owner As StoryObject
        Friend Sub New(owner As StoryObject)
            Me.owner = owner
        End Sub
        ''' <summary>In line with text, a floating picture becomes an inline shape, as in Word; a
        ''' text box stays a floating shape.</summary>
        Public WriteOnly Property Type As WdWrapType
            Set(value As WdWrapType)
                ' Only wdWrapInline on a floating picture does anything here, and every other
                ' value is ignored, while Word applies the wrapping asked for. The property is
                ' also write-only here, unlike Word's.
                Dim anchor = owner.El.GetFirstChild(Of WP.Anchor)()
                If value <> WdWrapType.wdWrapInline OrElse anchor Is Nothing OrElse anchor.Descendants(Of W.TextBoxContent)().Any() Then Return
                anchor.InsertBeforeSelf(New WP.Inline(anchor.GetFirstChild(Of WP.Extent)().CloneNode(True), anchor.GetFirstChild(Of WP.DocProperties)().CloneNode(True),
                                                      anchor.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Graphic)().CloneNode(True)))
                anchor.Remove()
                owner.Story.Invalidate()
            End Set
        End Property
    End Class

    Public Class TextFrame
        Public ReadOnly Property TextRange As Range
        Friend Sub New(r As Range)
            TextRange = r
        End Sub
    End Class

    Public Class Shape : Inherits DrawingObject
        Friend Sub New(story As Story, el As OpenXmlElement)
            MyBase.New(story, el)
        End Sub
        Private ReadOnly Property Box As W.TextBoxContent
            Get
                Return El.Descendants(Of W.TextBoxContent)().FirstOrDefault()
            End Get
        End Property
        Public ReadOnly Property Type As MsoShapeType
            Get
                Return If(Box Is Nothing, MsoShapeType.msoPicture, MsoShapeType.msoTextBox)
            End Get
        End Property
        Public ReadOnly Property TextFrame As TextFrame
            Get
                If Box Is Nothing Then Throw New COMException("The shape holds no text")
                Dim s As Story = Story.Doc.StoryFor(Box, Story.Part)
                Return New TextFrame(New Range(s, 0, s.Length))
            End Get
        End Property
        Public ReadOnly Property WrapFormat As WrapFormat
            Get
                Return New WrapFormat(Me)
            End Get
        End Property
        ''' <summary>Selects the shape; the selection's range is collapsed at its anchor.</summary>
        Public Sub [Select]()
            Dim p As Integer = Story.StartOf(El)
            Story.Doc.ActiveWindow.Selection.SelectSpan(Story, p, p, Me)
        End Sub
    End Class

    Public Class OMath : Inherits StoryObject
        Friend Sub New(story As Story, el As OpenXmlElement)
            MyBase.New(story, el)
        End Sub
        Public ReadOnly Property Type As WdOMathType
            Get
                Return If(TypeOf El.Parent Is M.Paragraph, WdOMathType.wdOMathDisplay, WdOMathType.wdOMathInline)
            End Get
        End Property
    End Class

    ''' <summary>A w:fldSimple, or a complex field keyed by the run of its begin mark.</summary>
    Public Class Field : Inherits StoryObject
        Friend Sub New(story As Story, el As OpenXmlElement)
            MyBase.New(story, el)
        End Sub
        Private ReadOnly Property Complex As ComplexField
            Get
                Return Story.Fields().FirstOrDefault(Function(f) f.Key Is El)
            End Get
        End Property
        Friend ReadOnly Property Position As Integer
            Get
                Return If(TypeOf El Is W.SimpleField, Story.StartOf(El), Complex.Start)
            End Get
        End Property
        ''' <summary>From the first word of the instruction: SEQ is wdFieldSequence, XE
        ''' wdFieldIndexEntry, TC wdFieldTOCEntry, "=" an expression, else wdField + the word;
        ''' wdFieldEmpty when none fits.</summary>
        Public ReadOnly Property Type As WdFieldType
            Get
                Dim instr As String = If(TypeOf El Is W.SimpleField, CType(El, W.SimpleField).Instruction?.Value, Complex.Instr)
                Dim word As String = If(instr, "").Trim().Split(" "c)(0).ToUpperInvariant()
                If word = "SEQ" Then Return WdFieldType.wdFieldSequence
                If word = "XE" Then Return WdFieldType.wdFieldIndexEntry
                If word = "TC" Then Return WdFieldType.wdFieldTOCEntry
                If word.StartsWith("=") Then Return WdFieldType.wdFieldExpression
                ' Only names present in this stub's WdFieldType can match, so a field kind it
                ' lacks gives wdFieldEmpty where Word reports its real type.
                Dim t As WdFieldType
                If word <> "" AndAlso [Enum].TryParse("wdField" & word, True, t) Then Return t
                Return WdFieldType.wdFieldEmpty
            End Get
        End Property
        ''' <summary>The field's result stays as plain text; the field goes.</summary>
        Public Sub Unlink()
            If TypeOf El Is W.SimpleField Then
                For Each c In El.ChildElements.Where(Function(x) Not (TypeOf x Is W.FieldData)).ToList()
                    c.Remove()
                    El.InsertBeforeSelf(c)
                Next
                El.Remove()
            Else
                For Each r In Complex.CodeRuns
                    r.Remove()
                Next
            End If
            Story.Invalidate()
        End Sub
    End Class

    Public Class Bookmark
        Private ReadOnly story As Story
        Private ReadOnly startEl As W.BookmarkStart
        Friend Sub New(story As Story, startEl As W.BookmarkStart)
            Me.story = story
            Me.startEl = startEl
        End Sub
        Friend ReadOnly Property EndElement As W.BookmarkEnd
            Get
                Return story.Root.Descendants(Of W.BookmarkEnd)().FirstOrDefault(Function(e) e.Id?.Value = startEl.Id?.Value)
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return startEl.Name.Value
            End Get
        End Property
        Public ReadOnly Property Start As Integer
            Get
                Return story.StartOf(startEl)
            End Get
        End Property
        Public ReadOnly Property [End] As Integer
            Get
                Return story.StartOf(EndElement)
            End Get
        End Property
        Public ReadOnly Property Range As Range
            Get
                Return New Range(story, Start, [End])
            End Get
        End Property
        Public Sub Delete()
            EndElement?.Remove()
            startEl.Remove()
            story.Invalidate()
        End Sub
    End Class

    ''' <summary>Bookmarks of a range (Add marks that range) or of the document (Add marks the
    ''' selection); an existing name moves; Item takes a name.</summary>
    Public Class Bookmarks : Inherits Coll(Of Bookmark)
        Private ReadOnly doc As Document
        Private ReadOnly target As Range
        Friend Sub New(doc As Document, target As Range, items As IEnumerable(Of Bookmark))
            MyBase.New(items)
            Me.doc = doc
            Me.target = target
        End Sub

        ''' <summary>
        ''' Looks up by name only and turns a numeric index into a string; Word's Bookmarks.Item
        ''' also accepts a 1-based number.
        ''' </summary>
        Default Public Shadows ReadOnly Property Item(Index As Object) As Bookmark
            Get
                Dim b = doc.Bookmarks.Items.FirstOrDefault(Function(x) x.Name = CStr(Index))
                If b Is Nothing Then Throw New COMException("The requested member of the collection does not exist")
                Return b
            End Get
        End Property

        Public Function Exists(Name As String) As Boolean
            Return doc.Bookmarks.Items.Any(Function(b) b.Name = Name)
        End Function

        Public Function Add(Name As String) As Bookmark
            Dim r As Range = If(target, doc.ActiveWindow.Selection.Range)
            For Each old In doc.Bookmarks.Items.Where(Function(x) x.Name = Name)
                old.Delete()
            Next
            Dim id As Integer = 1 + doc.AllStories().SelectMany(Function(st) st.Root.Descendants(Of W.BookmarkStart)()).Select(Function(bs) CInt(If(bs.Id?.Value, "0"))).DefaultIfEmpty(0).Max()
            Dim startEl As New W.BookmarkStart With {.Name = Name, .Id = id.ToString()}
            Dim s As Integer = r.Start, e As Integer = r.End
            r.Story.InsertAt(s, startEl, True)
            r.Story.InsertAt(e, New W.BookmarkEnd With {.Id = id.ToString()}, True)
            Return New Bookmark(r.Story, startEl)
        End Function
    End Class

    ''' <summary>A note: Reference is its mark in the text, Range its own story.</summary>
    Public MustInherit Class Note : Inherits StoryObject
        Friend Sub New(story As Story, el As OpenXmlElement)
            MyBase.New(story, el)
        End Sub
        Private ReadOnly Property Id As Long
            Get
                Return Long.Parse(El.GetAttributes().First(Function(a) a.LocalName = "id").Value)
            End Get
        End Property
        Public ReadOnly Property Reference As Range
            Get
                Dim p As Integer = Story.StartOf(El)
                Return New Range(Story, p, p + 1)
            End Get
        End Property
        Public Overrides ReadOnly Property Range As Range
            Get
                Dim s As Story = Story.Doc.NoteStory(TypeOf Me Is Footnote, Id)
                Return New Range(s, 0, s.Length)
            End Get
        End Property
        ''' <summary>Its mark and its story go.</summary>
        Public Sub Delete()
            Dim p As Integer = Story.StartOf(El)
            Story.Doc.NoteStory(TypeOf Me Is Footnote, Id)?.Root.Remove()
            Dim run = El.Parent
            El.Remove()
            Story.RemoveIfEmpty(run)
            Story.Invalidate()
            Story.Shift(p, -1, Nothing)
        End Sub
    End Class

    Public Class Footnote : Inherits Note
        Friend Sub New(story As Story, el As OpenXmlElement)
            MyBase.New(story, el)
        End Sub
    End Class

    Public Class Endnote : Inherits Note
        Friend Sub New(story As Story, el As OpenXmlElement)
            MyBase.New(story, el)
        End Sub
    End Class

    ''' <summary>An object whose range is a whole story of its own.</summary>
    Public MustInherit Class StoryPart
        Private ReadOnly story As Story
        Friend Sub New(story As Story)
            Me.story = story
        End Sub
        Public ReadOnly Property Range As Range
            Get
                Return New Range(story, 0, story.Length)
            End Get
        End Property
    End Class

    Public Class Comment : Inherits StoryPart
        Friend Sub New(story As Story)
            MyBase.New(story)
        End Sub
    End Class

    Public Class HeaderFooter : Inherits StoryPart
        Friend Sub New(story As Story)
            MyBase.New(story)
        End Sub
    End Class

    ''' <summary>A w:sectPr; its headers and footers are the parts it names.</summary>
    Public Class Section
        Private ReadOnly doc As Document
        Private ReadOnly sectPr As W.SectionProperties
        Friend Sub New(doc As Document, sectPr As W.SectionProperties)
            Me.doc = doc
            Me.sectPr = sectPr
        End Sub
        Private Function Parts(Of T As W.HeaderFooterReferenceType)() As Coll(Of HeaderFooter)
            Dim mp = doc.Pkg.MainDocumentPart
            Return New Coll(Of HeaderFooter)(sectPr.Elements(Of T)().Select(Function(r) mp.GetPartById(r.Id.Value)).Select(Function(p) New HeaderFooter(doc.StoryFor(p.RootElement, p))))
        End Function
        ''' <summary>
        ''' Only the header or footer parts that this w:sectPr references appear, in the order of
        ''' their references; Word indexes a section's headers and footers by wdHeaderFooterPrimary,
        ''' FirstPage and EvenPages and always offers all three.
        ''' </summary>
        Public ReadOnly Property Headers As Coll(Of HeaderFooter)
            Get
                Return Parts(Of W.HeaderReference)()
            End Get
        End Property
        Public ReadOnly Property Footers As Coll(Of HeaderFooter)
            Get
                Return Parts(Of W.FooterReference)()
            End Get
        End Property
    End Class

End Namespace
