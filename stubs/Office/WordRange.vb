' Stand-in for Microsoft Word (see the README): Range and Selection. Not Word: a range is a story
' and two positions in its characters; edits move the live ranges behind them.
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports M = DocumentFormat.OpenXml.Math
Imports WP = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    Public Class Range
        Friend ReadOnly Story As Story
        Public Property Start As Integer
        Public Property [End] As Integer

        Friend Sub New(story As Story, s As Integer, e As Integer)
            Me.Story = story
            Start = s
            [End] = e
            story.Register(Me)
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return Story.Text(Start, [End])
            End Get
        End Property

        Default Public ReadOnly Property Information(Type As WdInformation) As Object
            Get
                Select Case Type
                    Case WdInformation.wdActiveEndPageNumber
                        Return Story.PageOf([End])
                    Case WdInformation.wdVerticalPositionRelativeToPage
                        Return Story.VerticalPosition(Start)
                End Select
                ' Any other WdInformation type gives -1 in this stub, whereas Word answers many
                ' more of them.
                Return -1
            End Get
        End Property

        Public Sub WholeStory()
            SetRange(0, Story.Length)
        End Sub

        Public Sub Collapse(Optional Direction As Object = WdCollapseDirection.wdCollapseStart)
            If CInt(Direction) = WdCollapseDirection.wdCollapseEnd Then Start = [End] Else [End] = Start
        End Sub

        Public Sub SetRange(Start As Integer, [End] As Integer)
            Me.Start = Start
            Me.End = [End]
        End Sub

        Public Function IsEqual(Range As Range) As Boolean
            Return Range.Story Is Story AndAlso Range.Start = Start AndAlso Range.End = [End]
        End Function

        Public Sub [Select]()
            Story.Doc.ActiveWindow.Selection.SelectSpan(Story, Start, [End], Nothing)
        End Sub

        ''' <summary>Whether the element lies wholly inside this range.</summary>
        Friend Function Holds(el As OpenXmlElement) As Boolean
            Return Story.StartOf(el) >= Start AndAlso Story.EndOf(el) <= [End]
        End Function

        Private Function Inside(Of T As OpenXmlElement)() As IEnumerable(Of T)
            Return Story.Elements(Of T)().Where(Function(e) Holds(e))
        End Function

        Public ReadOnly Property Bookmarks As Bookmarks
            Get
                Dim list = Inside(Of W.BookmarkStart)().Where(Function(b) b.Name IsNot Nothing AndAlso Not b.Name.Value.StartsWith("_")) _
                    .Select(Function(b) New Bookmark(Story, b)).Where(Function(b) b.EndElement IsNot Nothing AndAlso b.Start >= Start AndAlso b.End <= [End])
                Return New Bookmarks(Story.Doc, Me, list)
            End Get
        End Property

        ''' <summary>The outermost tables that overlap this range.</summary>
        Public ReadOnly Property Tables As Tables
            Get
                Dim overlapping = Story.Elements(Of W.Table)().Where(Function(t) Story.StartOf(t) < [End] AndAlso Story.EndOf(t) > Start OrElse (Start = [End] AndAlso Story.StartOf(t) <= Start AndAlso Story.EndOf(t) > Start)).ToList()
                Return New Tables(overlapping.Where(Function(t) Not t.Ancestors(Of W.Table)().Any(Function(a) overlapping.Contains(a))).Select(Function(t) New Table(Story, t)))
            End Get
        End Property

        Public ReadOnly Property Paragraphs As Coll(Of Paragraph)
            Get
                Return New Coll(Of Paragraph)(Story.Elements(Of W.Paragraph)().Where(Function(p) Story.EndOf(p) > Start AndAlso (Story.StartOf(p) < [End] OrElse (Start = [End] AndAlso Story.StartOf(p) <= Start))).Select(Function(p) New Paragraph(Story, p)))
            End Get
        End Property

        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Return New InlineShapes(Inside(Of W.Drawing)().Where(Function(d) d.GetFirstChild(Of WP.Inline)() IsNot Nothing).Select(Function(d) New InlineShape(Story, d)))
            End Get
        End Property

        Public ReadOnly Property ShapeRange As Shapes
            Get
                Return New Shapes(Inside(Of W.Drawing)().Where(Function(d) d.GetFirstChild(Of WP.Anchor)() IsNot Nothing).Select(Function(d) New Shape(Story, d)))
            End Get
        End Property

        Public ReadOnly Property OMaths As OMaths
            Get
                Return New OMaths(Inside(Of M.OfficeMath)().Where(Function(m) Not m.Ancestors(Of M.OfficeMath)().Any()).Select(Function(m) New OMath(Story, m)))
            End Get
        End Property

        Public ReadOnly Property Fields As Coll(Of Field)
            Get
                Dim list As New List(Of Field)
                list.AddRange(Inside(Of W.SimpleField)().Select(Function(f) New Field(Story, f)))
                list.AddRange(Story.Fields().Where(Function(f) f.Start >= Start AndAlso f.End <= [End]).Select(Function(f) New Field(Story, f.Key)))
                Return New Coll(Of Field)(list.OrderBy(Function(f) f.Position))
            End Get
        End Property

        Public ReadOnly Property Footnotes As Coll(Of Footnote)
            Get
                Return New Coll(Of Footnote)(Inside(Of W.FootnoteReference)().Select(Function(r) New Footnote(Story, r)))
            End Get
        End Property

        Public ReadOnly Property Endnotes As Coll(Of Endnote)
            Get
                Return New Coll(Of Endnote)(Inside(Of W.EndnoteReference)().Select(Function(r) New Endnote(Story, r)))
            End Get
        End Property

        Public ReadOnly Property Cells As Cells
            Get
                Return New Cells(Inside(Of W.TableCell)().Select(Function(c) New Cell(Story, c)))
            End Get
        End Property

        Public ReadOnly Property Rows As Rows
            Get
                Return New Rows(Story, Nothing, Inside(Of W.TableRow)().Select(Function(r) New Row(Story, r)))
            End Get
        End Property

        ''' <summary>Inserts the note's number as a NOTEREF field; this range becomes the field.</summary>
        Public Sub InsertCrossReference(ReferenceType As Object, ReferenceKind As Object, ReferenceItem As Object)
            ' ReferenceType and ReferenceKind are ignored in this stub, while Word uses them to
            ' choose what kind of reference is inserted.
            Dim number As String = CInt(ReferenceItem).ToString()
            Dim field As New W.SimpleField(New W.Run(New W.Text(number))) With {.Instruction = " NOTEREF _Ref" & number & " \f \h "}
            Story.InsertAt(Start, field, False)
            Story.Shift(Start, number.Length, Me)
            [End] = Start + number.Length
        End Sub
    End Class

    Public Class Selection
        Private ReadOnly doc As Document
        Private rng As Range
        Private shape As Shape

        Friend Sub New(doc As Document)
            Me.doc = doc
            rng = New Range(doc.Main, 0, 0)
        End Sub

        Friend Sub SelectSpan(story As Story, s As Integer, e As Integer, selectedShape As Shape)
            rng = New Range(story, s, e)
            shape = selectedShape
        End Sub

        Friend Sub SeekMain()
            If rng.Story IsNot doc.Main Then SelectSpan(doc.Main, 0, 0, Nothing)
        End Sub

        Public Property Start As Integer
            Get
                Return rng.Start
            End Get
            Set(value As Integer)
                shape = Nothing
                rng.Start = value
                If rng.End < value Then rng.End = value
            End Set
        End Property

        Public Property [End] As Integer
            Get
                Return rng.End
            End Get
            Set(value As Integer)
                shape = Nothing
                rng.End = value
                If rng.Start > value Then rng.Start = value
            End Set
        End Property

        Public ReadOnly Property Range As Range
            Get
                Return New Range(rng.Story, rng.Start, rng.End)
            End Get
        End Property

        Default Public ReadOnly Property Information(Type As WdInformation) As Object
            Get
                Return rng.Information(Type)
            End Get
        End Property

        Public ReadOnly Property Paragraphs As Coll(Of Paragraph)
            Get
                Return rng.Paragraphs
            End Get
        End Property

        Public Sub Collapse(Optional Direction As Object = WdCollapseDirection.wdCollapseStart)
            shape = Nothing
            rng.Collapse(Direction)
        End Sub

        Public Function HomeKey(Optional Unit As Object = Nothing, Optional Extend As Object = Nothing) As Integer
            ' Unit and Extend are ignored here, so the selection always jumps to the story's start
            ' and the call returns 0. Word instead moves to the start of the current line by
            ' default, can extend the selection, and returns how far it moved.
            SelectSpan(rng.Story, 0, 0, Nothing)
            Return 0
        End Function

        ''' <summary>The end of the story is before its final paragraph mark.</summary>
        Public Function EndKey(Optional Unit As Object = Nothing, Optional Extend As Object = Nothing) As Integer
            ' Unit and Extend are ignored here too. Word's default unit is the line, not the
            ' story, and it returns how far the selection moved rather than 0.
            Dim last As Integer = System.Math.Max(0, rng.Story.Length - 1)
            SelectSpan(rng.Story, last, last, Nothing)
            Return 0
        End Function

        ''' <summary>wdStory: Start moves to the story's start (Count &lt; 0) or end.</summary>
        Public Function MoveStart(Unit As Object, Count As Object) As Integer
            shape = Nothing
            ' Unit is ignored and only the sign of Count matters in this stub, whereas Word moves
            ' Start by Count units of the given kind.
            rng.Start = If(CInt(Count) < 0, 0, rng.Story.Length)
            If rng.End < rng.Start Then rng.End = rng.Start
            Return 0
        End Function

        ''' <summary>wdRow: End moves to the Count-th row end behind it, in the table of the row
        ''' that holds Start.</summary>
        Public Function MoveEnd(Unit As Object, Optional Count As Object = 1) As Integer
            shape = Nothing
            Dim s As Story = rng.Story
            ' Every Unit is handled as wdRow in this stub. Word honours characters, words,
            ' paragraphs and the other units.
            Dim row = s.Elements(Of W.TableRow)().LastOrDefault(Function(r) s.StartOf(r) <= rng.Start AndAlso s.EndOf(r) > rng.Start)
            If row Is Nothing Then Return 0
            Dim rowEnds = row.Parent.Elements(Of W.TableRow)().Select(Function(r) s.EndOf(r)).Where(Function(e) e > rng.End).OrderBy(Function(e) e).ToList()
            If rowEnds.Count = 0 Then Return 0
            rng.End = rowEnds(System.Math.Min(CInt(Count), rowEnds.Count) - 1)
            Return 1
        End Function

        ''' <summary>wdGoToPage: collapses the selection at the start of page Count.</summary>
        Public Function [GoTo](Optional What As Object = Nothing, Optional Which As Object = Nothing, Optional Count As Object = Nothing) As Range
            ' What and Which are ignored, so this stub always goes to a page of the main story.
            ' Word can also go to lines, sections, bookmarks and other targets.
            Dim s As Story = doc.Main
            Dim p As Integer = s.PageStart(CInt(If(Count, 1)))
            SelectSpan(s, p, p, Nothing)
            Return Range
        End Function

        Public Sub Copy()
            ' Only a blank placeholder picture reaches the clipboard here, while Word copies the
            ' selection's actual content in several formats.
            Clipboard.PutMetafile(EnhMetaFileBits)
        End Sub

        Public Function Delete() As Integer
            shape = Nothing
            Dim s As Story = rng.Story
            Dim p As Integer = rng.Start
            Dim n As Integer = s.DeleteSpan(p, rng.End)
            s.Shift(p, -n, rng)
            rng.SetRange(p, p)
            Return n
        End Function

        ''' <summary>Inserts the clipboard's metafile as an inline picture at the selection's start,
        ''' sized by its frame; the selection then stands behind it.</summary>
        Public Sub PasteSpecial(Optional IconIndex As Object = Nothing, Optional Link As Object = Nothing, Optional Placement As Object = Nothing,
                                Optional DisplayAsIcon As Object = Nothing, Optional DataType As Object = Nothing)
            ' Every argument is ignored in this stub. Word uses DataType, Placement and the icon
            ' options to decide what is pasted and how it is laid out.
            Dim bytes As Byte() = Clipboard.GetMetafile()
            If bytes Is Nothing Then Throw New COMException("The clipboard holds no picture")
            Dim size = Metafile.FrameSize(bytes)
            Dim s As Story = rng.Story
            Dim image = s.Part.AddNewPart(Of ImagePart)("image/x-emf", Nothing)
            Using ms As New IO.MemoryStream(bytes)
                image.FeedData(ms)
            End Using
            Dim id As Integer = 1 + doc.Pkg.MainDocumentPart.Document.Descendants(Of WP.DocProperties)().Select(Function(d) CInt(d.Id.Value)).DefaultIfEmpty(0).Max()
            Dim cx As Long = CLng(size.Width * 12700), cy As Long = CLng(size.Height * 12700)
            Dim xml As String = String.Format(
                "<w:drawing xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"" " &
                "xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"">" &
                "<wp:inline><wp:extent cx=""{0}"" cy=""{1}""/><wp:docPr id=""{2}"" name=""Picture {2}""/><a:graphic><a:graphicData uri=""http://schemas.openxmlformats.org/drawingml/2006/picture"">" &
                "<pic:pic><pic:nvPicPr><pic:cNvPr id=""{2}"" name=""Picture {2}""/><pic:cNvPicPr/></pic:nvPicPr><pic:blipFill><a:blip r:embed=""{3}""/><a:stretch><a:fillRect/></a:stretch></pic:blipFill>" &
                "<pic:spPr><a:xfrm><a:off x=""0"" y=""0""/><a:ext cx=""{0}"" cy=""{1}""/></a:xfrm><a:prstGeom prst=""rect""><a:avLst/></a:prstGeom></pic:spPr></pic:pic></a:graphicData></a:graphic></wp:inline></w:drawing>",
                cx, cy, id, s.Part.GetIdOfPart(image))
            Dim p As Integer = rng.Start
            s.InsertAt(p, New W.Run(New W.Drawing(xml)), False)
            s.Shift(p, 1, rng)
            SelectSpan(s, p + 1, p + 1, Nothing)
        End Sub

        ''' <summary>A blank placeholder metafile of the selection's size: a selected picture's or
        ''' shape's size; table rows: the widest row by 14 points a row; else 6 points a character
        ''' by 14 points a line.</summary>
        Public ReadOnly Property EnhMetaFileBits As Byte()
            Get
                Dim wPt, hPt As Single
                Dim pictures = rng.InlineShapes
                Dim rows = rng.Rows
                If shape IsNot Nothing Then
                    wPt = shape.Width
                    hPt = shape.Height
                ElseIf rng.End - rng.Start = 1 AndAlso pictures.Count = 1 Then
                    wPt = pictures(1).Width
                    hPt = pictures(1).Height
                ElseIf rows.Count > 0 Then
                    wPt = rows.Items.Select(Function(r) r.Cells.Items.Sum(Function(c) If(c.Width = WdConstants.wdUndefined, 0, c.Width))).Max()
                    hPt = 14 * rows.Count
                Else
                    Dim lines = rng.Text.TrimEnd(Chr(13), Chr(7)).Split(Chr(13), Chr(11), Chr(7))
                    wPt = 6 * lines.Max(Function(l) l.Length)
                    hPt = 14 * lines.Length
                End If
                Return Metafile.Placeholder(wPt, hPt)
            End Get
        End Property

        ''' <summary>A flat-OPC package whose document part holds the selection's paragraphs as text.</summary>
        Public ReadOnly Property WordOpenXML As String
            Get
                Dim body As New StringBuilder
                ' Formatting, tables, pictures and the package's other parts are dropped here,
                ' unlike Word's WordOpenXML, which carries them.
                For Each line In rng.Text.TrimEnd(Chr(13), Chr(7)).Split(Chr(13), Chr(7))
                    body.Append("<w:p><w:r><w:t xml:space=""preserve"">" & SecurityElement.Escape(line) & "</w:t></w:r></w:p>")
                Next
                Return "<?xml version=""1.0"" standalone=""yes""?><?mso-application progid=""Word.Document""?>" &
                    "<pkg:package xmlns:pkg=""http://schemas.microsoft.com/office/2006/xmlPackage""><pkg:part pkg:name=""/word/document.xml"" " &
                    "pkg:contentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""><pkg:xmlData>" &
                    "<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" & body.ToString() &
                    "</w:body></w:document></pkg:xmlData></pkg:part></pkg:package>"
            End Get
        End Property
    End Class

End Namespace
