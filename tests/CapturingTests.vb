Imports Word = Microsoft.Office.Interop.Word

Public Class CapturingTests

    ''' <summary>
    ''' Bookmark that WriteSample puts in table row 3, column 1, before the cell text. The asserted
    ''' segment names 1p1 and 2p2, with heights 28 and 42, fit a split of the table at that row.
    ''' </summary>
    Private Const Mark As String = "<w:bookmarkStart w:id=""8"" w:name=""ilgw_RENDERPAGEBRK_2""/><w:bookmarkEnd w:id=""8""/>"

    ''' <summary>
    ''' Reads names from the live Word document through interop, so the list reflects what
    ''' doCapturing changed without any save.
    ''' </summary>
    Private Shared Function Bookmarks(doc As Word.Document) As List(Of String)
        Dim names As New List(Of String)
        For Each b As Word.Bookmark In doc.Bookmarks
            names.Add(b.Name)
        Next
        Return names
    End Function

    <Fact>
    Public Sub SetBookmarkTagsEachObjectAndReplacesEarlierTags()
        Dim dir = NewFolder()
        Dim word As New Word.Application
        ' The second bookmark goes into cell r1c1 (cellExtra) under a capture name. setBookmark
        ' must drop it while numbering the sample's objects 1 to 5: two table segments, the text
        ' box shape, the picture and an equation.
        Dim doc = word.Documents.Open(WriteSample(dir, Mark, "<w:bookmarkStart w:id=""9"" w:name=""ilgw_CAPTURE_OLD""/><w:bookmarkEnd w:id=""9""/>"))
        Dim capture As New il_gw3.Capturing(word, doc, dir)
        capture.doCapturing(New List(Of String), New List(Of String), il_gw3.Capturing.setBookmark)
        Dim names = Bookmarks(doc)
        Assert.DoesNotContain("ilgw_CAPTURE_OLD", names)
        Assert.Contains("ilgw_CAPTURE_TABLE_1p1", names)
        Assert.Contains("ilgw_CAPTURE_TABLE_2p2", names)
        Assert.Contains("ilgw_CAPTURE_SHAPE_3", names)
        Assert.Contains("ilgw_CAPTURE_INLINESHAPE_4", names)
        Assert.Contains("ilgw_CAPTURE_OMATH_5", names)
    End Sub

    <Fact>
    Public Sub DoCaptureExportsEachObjectAndTableSegment()
        Dim dir = NewFolder()
        Dim word As New Word.Application
        Dim doc = word.Documents.Open(WriteSample(dir, Mark))
        Dim capture As New il_gw3.Capturing(word, doc, dir)
        ' doCapture runs without a prior setBookmark call, yet every object still gets files named
        ' like the bookmarks above, each in three forms.
        capture.doCapturing(New List(Of String), New List(Of String), il_gw3.Capturing.doCapture)
        For Each name In {"ilgw_CAPTURE_TABLE_1p1", "ilgw_CAPTURE_TABLE_2p2", "ilgw_CAPTURE_SHAPE_3", "ilgw_CAPTURE_INLINESHAPE_4", "ilgw_CAPTURE_OMATH_5"}
            For Each suffix In {"-export.emf", "-export.png", ".emf"}
                Assert.True(IO.File.Exists(dir & name & suffix), name & suffix)
            Next
        Next
        ' The heights fit 14 pt per table row: rows 1–2 give 28, rows 3–5 give 42, and all five
        ' give 70 elsewhere.
        Assert.Equal(28, FrameHeight(dir & "ilgw_CAPTURE_TABLE_1p1.emf"))
        Assert.Equal(42, FrameHeight(dir & "ilgw_CAPTURE_TABLE_2p2.emf"))
        ' The picture inside the text box is captured too, numbered 6 after the five objects
        ' above.
        Assert.True(IO.File.Exists(dir & "ilgw_CAPTURE_INLINESHAPE_6.emf"))
        ' Six equation exports, because the sample places one equation each in the body, footnote,
        ' endnote, header, footer and comment.
        Assert.Equal(6, Directory.GetFiles(dir, "ilgw_CAPTURE_OMATH_*-export.png").Length)
        ' The 100 × 50 pt picture comes out at 200 × 100 px, two pixels per point.
        Using png = Drawing.Image.FromFile(dir & "ilgw_CAPTURE_INLINESHAPE_4-export.png")
            Assert.Equal(New Drawing.Size(200, 100), png.Size)
        End Using

        ' a floating picture made inline by the capture pass is not captured again as an inline shape
        Dim floating = NewFolder()
        ' Replace turns both the opening and the closing wp:inline tags of picture 1 into
        ' wp:anchor, making it floating; picture 2 stays inline.
        WriteDocx(floating & "f.docx", "<w:p>" & Picture(1, 40, 30).Replace("wp:inline", "wp:anchor") & "</w:p><w:p>" & Picture(2, 100, 50) & "</w:p>")
        doc = word.Documents.Open(floating & "f.docx")
        capture = New il_gw3.Capturing(word, doc, floating)
        capture.doCapturing(New List(Of String), New List(Of String), il_gw3.Capturing.setBookmark)
        capture.doCapturing(New List(Of String), New List(Of String), il_gw3.Capturing.doCapture)
        ' Sorted before comparing, so only the set of names is checked. Exactly two names means
        ' the second doCapturing call added no third INLINESHAPE bookmark.
        Assert.Equal({"ilgw_CAPTURE_INLINESHAPE_2", "ilgw_CAPTURE_SHAPE_1"}, Bookmarks(doc).OrderBy(Function(n) n))
        Assert.Equal({"ilgw_CAPTURE_INLINESHAPE_2.emf", "ilgw_CAPTURE_SHAPE_1.emf"}, Directory.GetFiles(floating, "ilgw_*.emf").Where(Function(f) Not f.Contains("-export")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub OneTypeListedCapturesOnlyThatType()
        Dim dir = NewFolder()
        Dim word As New Word.Application
        Dim doc = word.Documents.Open(WriteSample(dir))
        Dim capture As New il_gw3.Capturing(word, doc, dir)
        ' Only OMATH is listed as a type, with FOOTNOTE in the second list. The run yields exactly
        ' one equation file, numbered 1, and no table, shape or picture file.
        capture.doCapturing(New List(Of String) From {"OMATH"}, New List(Of String) From {"FOOTNOTE"}, il_gw3.Capturing.doCapture)
        ' Export files are filtered out so that only the plain .emf names are compared.
        Assert.Equal({"ilgw_CAPTURE_OMATH_1.emf"}, Directory.GetFiles(dir, "*.emf").Where(Function(f) Not f.Contains("-export")).Select(Function(f) Path.GetFileName(f)))
    End Sub

End Class
