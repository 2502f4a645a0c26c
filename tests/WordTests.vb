Imports System.Xml.Linq
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports WP = DocumentFormat.OpenXml.Drawing.Wordprocessing

''' <summary>A macro for the add-in test: this assembly is the add-in.</summary>
Public Class MacroHost
    Public Shared Function Greet(a As String, b As String) As String
        ' Joins its two arguments with "+", which the runmacro test reads back as result=a+b.
        Return a & "+" & b
    End Function
End Class

Public Class WordTests

    Private Shared Function Word(doc As String, ParamArray commands() As String) As (Code As Integer, Output As String)
        ' Every call starts with word -c open -p filename doc, so any parameter placed first in
        ' commands belongs to the open command.
        Return Run({"word", "-c", "open", "-p", "filename", doc}.Concat(commands).ToArray())
    End Function

    Private Shared Function Files(dir As String, pattern As String) As String()
        ' Sorted by name so that results compare with literal arrays regardless of directory
        ' enumeration order.
        Return Directory.GetFiles(dir, pattern).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    Private Shared Function Saved(Of T)(file As String, read As Func(Of MainDocumentPart, T)) As T
        ' Opened read-only. read must finish its work (ToArray, Count) before End Using disposes
        ' the package.
        Using doc = WordprocessingDocument.Open(file, False)
            Return read(doc.MainDocumentPart)
        End Using
    End Function

    ''' <summary>Word's text holds control characters (a picture is one), which the files keep.</summary>
    Private Shared Function Load(file As String) As XDocument
        ' Without CheckCharacters False, the reader throws on characters that XML 1.0 forbids.
        Using reader = Xml.XmlReader.Create(file, New Xml.XmlReaderSettings With {.CheckCharacters = False})
            Return XDocument.Load(reader)
        End Using
    End Function

    Private Shared Function BookmarkNames(file As String) As String()
        ' Reads only bookmarkStart elements of the main document part, not those of headers, notes
        ' or comments.
        Return Saved(file, Function(m) m.Document.Descendants(Of W.BookmarkStart)().Select(Function(b) b.Name.Value).ToArray())
    End Function

    <Fact>
    Public Sub ObjectInfoWritesParagraphsAndTables()
        Dim dir = NewFolder()
        ' One run writes both reports, objectinfo to info.xml and objectinfo1 to info1.xml.
        Dim r = Word(WriteSample(dir), "-c", "objectinfo", "-p", "filename", dir & "info.xml", "-c", "objectinfo1", "-p", "filename", dir & "info1.xml")
        Assert.Equal(101, r.Code)
        Dim info = Load(dir & "info.xml")
        Dim paragraphs = info.Descendants("p").ToList()
        ' Seven is the count of the sample's top-level body paragraphs: intro, picture, equation,
        ' text box, notes, comment and the empty last one. Table cells are not counted here.
        Assert.Equal(7, paragraphs.Count)
        ' Paragraph text keeps Word's trailing paragraph mark, a carriage return.
        Assert.Equal({"1", "86", "Intro" & vbCr}, {paragraphs(0).Attribute("ilgw_p_").Value, paragraphs(0).Attribute("v").Value, paragraphs(0).Attribute("text").Value})
        Assert.Equal("7", paragraphs(6).Attribute("ilgw_p_").Value)
        Assert.Equal("1", info.Descendants("table").Single().Attribute("ilgw_table_").Value)
        Dim all = Load(dir & "info1.xml").Descendants("p").ToList()
        ' 17 is the 7 body paragraphs plus the 10 cell paragraphs of the 5 × 2 table, all on page
        ' 1.
        Assert.Equal(17, all.Count)
        Assert.All(all, Sub(p) Assert.Equal("1", p.Attribute("page").Value))
    End Sub

    ''' <summary>The hash of "secret" by ECMA-376 Part 1, 17.15.1.29, computed outside the stand-in;
    ''' without w:enforcement the protection is enforced.</summary>
    <Fact>
    Public Sub ProtectedDocumentNeedsTheRightPassword()
        Dim dir = NewFolder()
        WriteDocx(dir & "p.docx", P("x"), New Dictionary(Of String, String) From {{"settings",
            "<w:documentProtection w:edit=""readOnly"" w:algorithmName=""SHA-512"" w:spinCount=""10"" w:saltValue=""AAECAwQFBgcICQoLDA0ODw=="" " &
            "w:hashValue=""CoBj8C4LJFOzosCJXdhEU4RdNsPlIhFCwkr+U7x3wbUjL+uH1qt3FIP83qh0VJlKuokE7RJwMheXqYN4Yc1sdQ==""/>"}})
        ' The password is a parameter of the open command, following its filename; both runs use
        ' the same file.
        Dim right = Word(dir & "p.docx", "-p", "password", "secret")
        Assert.Contains("successfully removed with password", right.Output)
        Dim wrong = Word(dir & "p.docx", "-p", "password", "wrong")
        ' Only the message is checked for the wrong password, not the exit code.
        Assert.Contains("cannot unptotect document with password", wrong.Output)
    End Sub

    <Fact>
    Public Sub TagsSurviveSavingAndNameTheCaptures()
        Dim dir = NewFolder()
        ' Only tables and inline shapes are tagged, and saveas stores the tags in tagged.docx
        ' before close.
        Assert.Equal(101, Word(WriteSample(dir), "-c", "tag", "-p", "types", "table", "inlineshape", "-c", "saveas", "-p", "filename", dir & "tagged.docx", "-c", "close").Code)
        ' With namesource tag-only, capture names files from the stored tags. So only the tagged
        ' table and the two pictures appear, numbered 0, 1 and 2 with the _x1 suffix.
        Dim r = Word(dir & "tagged.docx", "-c", "capture", "-p", "namesource", "tag-only", "-p", "externalpath", dir)
        Assert.Equal(101, r.Code)
        Assert.Equal({"ilgw_CAPTURE_INLINESHAPE_1_x1.emf", "ilgw_CAPTURE_INLINESHAPE_2_x1.emf", "ilgw_CAPTURE_TABLE_0p1_x1.emf"}, Files(dir, "*.emf"))
    End Sub

    <Fact>
    Public Sub CaptureWritesOneFilePerObjectInEveryPart()
        Dim dir = NewFolder()
        Assert.Equal(101, Word(WriteSample(dir), "-c", "capture", "-p", "externalpath", dir).Code)
        ' Numbering runs 0 to 9 over all parts: table 0, text box shape 1, pictures 2 and 4, and
        ' six equations. With no types given, every kind is captured.
        Assert.Equal({"ilgw_CAPTURE_INLINESHAPE_2_x1.emf", "ilgw_CAPTURE_INLINESHAPE_4_x1.emf", "ilgw_CAPTURE_OMATH_3_x1.emf", "ilgw_CAPTURE_OMATH_5_x1.emf",
                      "ilgw_CAPTURE_OMATH_6_x1.emf", "ilgw_CAPTURE_OMATH_7_x1.emf", "ilgw_CAPTURE_OMATH_8_x1.emf", "ilgw_CAPTURE_OMATH_9_x1.emf",
                      "ilgw_CAPTURE_SHAPE_1_x1.emf", "ilgw_CAPTURE_TABLE_0p1_x1.emf"}, Files(dir, "*.emf"))
        ' Without a page-break mark the table is captured whole: 70 pt, five rows of 14.
        Assert.Equal(70, FrameHeight(dir & "ilgw_CAPTURE_TABLE_0p1_x1.emf"))
    End Sub

    <Fact>
    Public Sub MarkPagesMarksEachPageAndSplitsTables()
        Dim dir = NewFolder()
        ' The lastRenderedPageBreak goes into row 3, column 1, marking that row as the start of a
        ' rendered page.
        Dim doc = WriteSample(dir, "<w:r><w:lastRenderedPageBreak/></w:r>")
        Assert.Equal(101, Word(doc, "-c", "markpages", "-c", "capture", "-p", "types", "table", "-p", "externalpath", dir, "-c", "saveas", "-p", "filename", dir & "m.docx").Code)
        ' The table is split at that mark into part 1 (rows 1–2, 28 pt) and part 2 (rows 3–5, 42
        ' pt).
        Assert.Equal({"ilgw_CAPTURE_TABLE_0p1_x1.emf", "ilgw_CAPTURE_TABLE_0p2_x1.emf"}, Files(dir, "*.emf"))
        Assert.Equal(28, FrameHeight(dir & "ilgw_CAPTURE_TABLE_0p1_x1.emf"))
        Assert.Equal(42, FrameHeight(dir & "ilgw_CAPTURE_TABLE_0p2_x1.emf"))
        Dim names = BookmarkNames(dir & "m.docx")
        Assert.Contains("ilgw_RENDERPAGEBRK_2", names)
        ' markpages adds a bookmark showing that it finished, and it skips page 1 unless
        ' includefirstpage is true.
        Assert.Contains("ilgw_markPages_ok", names)
        Assert.DoesNotContain("ilgw_RENDERPAGEBRK_1", names)
        Word(doc, "-c", "markpages", "-p", "includefirstpage", "true", "-c", "saveas", "-p", "filename", dir & "m1.docx")
        Assert.Contains("ilgw_RENDERPAGEBRK_1", BookmarkNames(dir & "m1.docx"))

        ' Word marks a page that a break or pageBreakBefore begins with a lastRenderedPageBreak too
        WriteDocx(dir & "three.docx", P("one") & "<w:p><w:r><w:br w:type=""page""/></w:r><w:r><w:lastRenderedPageBreak/><w:t>two</w:t></w:r></w:p>" &
                  P("three", "<w:pPr><w:pageBreakBefore/></w:pPr><w:r><w:lastRenderedPageBreak/></w:r>") & P("still three", "<w:pPr><w:pageBreakBefore w:val=""0""/></w:pPr>"))
        ' Only pages 2 and 3 are marked: page 1 is skipped by default, and the paragraph with
        ' pageBreakBefore val 0 starts no page.
        Word(dir & "three.docx", "-c", "markpages", "-c", "saveas", "-p", "filename", dir & "m3.docx")
        Assert.Equal({"ilgw_RENDERPAGEBRK_2", "ilgw_RENDERPAGEBRK_3"}, BookmarkNames(dir & "m3.docx").Where(Function(n) n.Contains("PAGEBRK")).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub SkippedTableStyleStillReachesItsCells()
        Dim dir = NewFolder()
        ' The style is defined with styleId Skip but named "Skip Me", and r1c1 holds picture 5.
        WriteDocx(dir & "s.docx", Table(2, "Skip", Picture(5, 20, 20)) & "<w:p/>", New Dictionary(Of String, String) From {
            {"styles", "<w:style w:type=""table"" w:styleId=""Skip""><w:name w:val=""Skip Me""/></w:style>"}})
        ' skippedtablestyles takes the style's name. The skipped table makes no TABLE file, yet
        ' the picture in its cell is still captured, numbered 0.
        Assert.Equal(101, Word(dir & "s.docx", "-c", "capture", "-p", "types", "table", "inlineshape", "-p", "skippedtablestyles", "Skip Me", "-p", "externalpath", dir).Code)
        Assert.Empty(Files(dir, "*TABLE*"))
        Assert.Contains("ilgw_CAPTURE_INLINESHAPE_0_x1.emf", Files(dir, "*.emf"))

        ' a "!" entry for another style leaves this table as if nothing were skipped
        Dim plain = NewFolder(), other = NewFolder()
        ' plain and other run the same capture with recurseintotables, differing only in the
        ' "!Other" entry.
        Word(dir & "s.docx", "-c", "capture", "-p", "types", "table", "inlineshape", "-p", "recurseintotables", "true", "-p", "externalpath", plain)
        Word(dir & "s.docx", "-c", "capture", "-p", "types", "table", "inlineshape", "-p", "recurseintotables", "true", "-p", "skippedtablestyles", "!Other", "-p", "externalpath", other)
        Assert.Equal(Files(plain, "*.emf"), Files(other, "*.emf"))

        ' a nested table's own pass takes only the table: its picture is reached through the outer
        ' table's cells and the body
        Dim nested = NewFolder()
        ' Regex.Replace with count 1 changes only the first cell end, putting a one-row table with
        ' picture 6 into the outer r1c1. The following empty paragraph keeps the cell ending in a
        ' paragraph, as WordprocessingML requires.
        WriteDocx(dir & "n.docx", New Text.RegularExpressions.Regex("</w:p></w:tc>").Replace(Table(1), "</w:p>" & Table(1, "", Picture(6, 20, 20)) & "<w:p/></w:tc>", 1) & "<w:p/>")
        Word(dir & "n.docx", "-c", "capture", "-p", "types", "table", "inlineshape", "-p", "recurseintotables", "true", "-p", "externalpath", nested)
        ' Two TABLE files for the outer and inner table, and three INLINESHAPE files for the
        ' single picture.
        Assert.Equal(2, Files(nested, "*TABLE*").Length)
        Assert.Equal(3, Files(nested, "*INLINESHAPE*").Length)
    End Sub

    <Fact>
    Public Sub CaptureOptionsTakeTheirOwnPaths()
        Dim dir = NewFolder()
        Dim doc = WriteSample(dir)
        ' Only body inline shapes are captured. exportalttext writes a .alttext file, and format
        ' ooxml writes a package file in place of the EMF.
        Word(doc, "-c", "capture", "-p", "types", "inlineshape", "-p", "within", "body", "-p", "exportalttext", "true", "-p", "format", "ooxml", "-p", "externalpath", dir)
        ' The alt text comes from the title WriteSample gave picture 1, which is numbered 0 here
        ' because only inline shapes are counted.
        Assert.Equal("Title: Chart", IO.File.ReadAllText(dir & "ilgw_CAPTURE_INLINESHAPE_0.alttext"))
        Assert.Contains("<pkg:package", IO.File.ReadAllText(dir & "ilgw_CAPTURE_INLINESHAPE_0_x1.ooxml"))

        Dim clip = NewFolder()
        Word(doc, "-c", "capture", "-p", "types", "table", "-p", "useclipboardforcapturing", "true", "-p", "externalpath", clip)
        ' Capturing through the clipboard gives the same 70 pt frame that the default path gives.
        Assert.Equal(70, FrameHeight(clip & "ilgw_CAPTURE_TABLE_0p1_x1.emf"))

        Dim pasted = NewFolder()
        Word(doc, "-c", "capture", "-p", "types", "table", "inlineshape", "-p", "employcopypasteforcapturing", "true", "-p", "externalpath", pasted, "-c", "saveas", "-p", "filename", pasted & "p.docx")
        ' Copy-paste capturing names its file with _x2 and gives a 35 pt frame for the same table.
        Assert.Equal(35, FrameHeight(pasted & "ilgw_CAPTURE_TABLE_0p1_x2.emf"))
        ' the temporary pictures went to the main text and are gone; the text box keeps its own (p3)
        Assert.Equal({"p1", "box", "p3"}, Saved(pasted & "p.docx", Function(m) m.Document.Descendants(Of WP.DocProperties)().Select(Function(d) d.Name.Value).ToArray()))

        Dim replaced = NewFolder()
        ' With replacesourcewithcapture no EMF file stays in the folder. The saved body holds 4
        ' drawings, where the sample has 3: the picture, the text box and the picture inside it.
        Word(doc, "-c", "capture", "-p", "types", "inlineshape", "-p", "within", "body", "-p", "replacesourcewithcapture", "true", "-p", "externalpath", replaced, "-c", "saveas", "-p", "filename", replaced & "r.docx")
        Assert.Empty(Files(replaced, "*.emf"))
        Assert.Equal(4, Saved(replaced & "r.docx", Function(m) m.Document.Descendants(Of W.Drawing)().Count()))
    End Sub

    <Fact>
    Public Sub RevisionsAndFieldsAreEdited()
        Dim dir = NewFolder()
        WriteDocx(dir & "f.docx", "<w:p><w:r><w:t xml:space=""preserve"">keep </w:t></w:r><w:ins w:id=""1"" w:author=""a""><w:r><w:t>added</w:t></w:r></w:ins>" &
                  "<w:del w:id=""2"" w:author=""a""><w:r><w:delText>removed</w:delText></w:r></w:del></w:p>" &
                  "<w:p><w:fldSimple w:instr="" PAGE ""><w:r><w:t>7</w:t></w:r></w:fldSimple><w:fldSimple w:instr="" SEQ Figure ""><w:r><w:t>3</w:t></w:r></w:fldSimple>" &
                  "<w:fldSimple w:instr="" XE entry ""/><w:fldSimple w:instr="" TC heading ""/></w:p>")
        ' In order: a text save before any change, accept changes, turn tracking on, unlink PAGE,
        ' XE and TC fields, save a.docx, unlink SEQ fields, save b.docx, then a second text save.
        Dim r = Word(dir & "f.docx", "-c", "saveas", "-p", "filename", dir & "before.txt", "-p", "format", "2", "-c", "acceptchanges",
                     "-c", "trackchanges", "-p", "revisions", "true", "-c", "unlinkfields", "-p", "types", "page", "indexentry", "tocentry", "-c", "saveas", "-p", "filename", dir & "a.docx",
                     "-c", "unlinksequencefields", "-c", "saveas", "-p", "filename", dir & "b.docx", "-c", "saveas", "-p", "filename", dir & "after.txt", "-p", "format", "7")
        Assert.Equal(101, r.Code)
        ' Before acceptchanges, the deleted text is still in the text export.
        Assert.Contains("removed", IO.File.ReadAllText(dir & "before.txt"))
        ' Read as UTF-16. The deletion is gone and the insertion kept, while the unlinked PAGE
        ' result 7 and SEQ result 3 run together as 73; the XE and TC fields leave no text.
        Assert.Equal("keep added" & vbCrLf & "73" & vbCrLf, IO.File.ReadAllText(dir & "after.txt", Text.Encoding.Unicode))
        Assert.Equal({" SEQ Figure "}, Saved(dir & "a.docx", Function(m) m.Document.Descendants(Of W.SimpleField)().Select(Function(f) f.Instruction.Value).ToArray()))
        ' trackchanges leaves w:trackRevisions in the settings of the saved copy.
        Assert.True(Saved(dir & "a.docx", Function(m) m.DocumentSettingsPart.Settings.Elements(Of W.TrackRevisions)().Any()))
        Assert.Empty(Saved(dir & "b.docx", Function(m) m.Document.Descendants(Of W.SimpleField)().ToArray()))
    End Sub

    <Fact>
    Public Sub FreezeRefTypesTurnsNotesIntoNumbers()
        Dim dir = NewFolder()
        ' Footnote and endnote references are frozen, then the document is saved both as .docx and
        ' as text.
        Dim r = Word(WriteSample(dir), "-c", "freezereftypes", "-p", "types", "footnote", "endnote", "-c", "saveas", "-p", "filename", dir & "f.docx", "-c", "saveas", "-p", "filename", dir & "f.txt", "-p", "format", "2")
        Assert.Equal(101, r.Code)
        ' The footnote and endnote references, both numbered 1, become the plain text "11" after
        ' "Noted".
        Assert.Contains("Noted11" & vbCrLf, IO.File.ReadAllText(dir & "f.txt"))
        ' Neither the footnotes part nor the endnotes part keeps any child element after the
        ' freeze.
        Assert.Equal(0, Saved(dir & "f.docx", Function(m) m.FootnotesPart.Footnotes.ChildElements.Count + m.EndnotesPart.Endnotes.ChildElements.Count))
    End Sub

    <Fact>
    Public Sub SaveAsRefusesAnUnknownFormat()
        Dim dir = NewFolder()
        ' Format 99 is refused with -103 and nothing is written, yet the later saveas still runs
        ' because stoponerror is not set.
        Assert.Equal(-103, Word(WriteSample(dir), "-c", "saveas", "-p", "filename", dir & "x.bin", "-p", "format", "99", "-c", "saveas", "-p", "filename", dir & "x.docx").Code)
        Assert.False(IO.File.Exists(dir & "x.bin"))
        Assert.True(IO.File.Exists(dir & "x.docx"))
    End Sub

    <Fact>
    Public Sub MacrosRunFromAnInstalledAddIn()
        Dim dir = NewFolder()
        Dim doc = WriteSample(dir)
        ' The test assembly itself is installed as the add-in, so MacroHost.Greet is the macro
        ' that runs.
        Dim addIn As String = GetType(MacroHost).Assembly.Location
        ' params passes a and b, in that order, as Greet's two arguments.
        Dim r = Word(doc, "-c", "installaddin", "-p", "filename", addIn, "-c", "runmacro", "-p", "name", "MacroHost.Greet", "-p", "params", "a", "b")
        Assert.Equal(101, r.Code)
        Assert.Contains("DATA.word/runmacro:(name=MacroHost.Greet)%%%(result=a+b)", r.Output)

        ' A missing macro sets the exit code to -101, but the run carries on to saveas.
        Dim goesOn = Word(doc, "-c", "runmacro", "-p", "name", "Missing", "-c", "saveas", "-p", "filename", dir & "on.docx")
        Assert.Equal(-101, goesOn.Code)
        Assert.True(IO.File.Exists(dir & "on.docx"))
        ' stoponerror, given as a parameter of open, ends the run at the failed macro, so off.docx
        ' is never written.
        Dim stops = Word(doc, "-p", "stoponerror", "true", "-c", "runmacro", "-p", "name", "Missing", "-c", "saveas", "-p", "filename", dir & "off.docx")
        Assert.Equal(-101, stops.Code)
        Assert.False(IO.File.Exists(dir & "off.docx"))
    End Sub

    <Fact>
    Public Sub FindBookmarksListsTagsAndCloseQuitEndTheRun()
        Dim dir = NewFolder()
        ' With no types, tag marks at least the table and the text box shape, which findbookmarks
        ' then lists.
        Dim r = Word(WriteSample(dir), "-c", "tag", "-c", "findbookmarks", "-c", "close", "-c", "quit", "-c", "nosuchcommand")
        Assert.Equal(-101, r.Code)
        ' Line endings are normalised to LF so that the two-line pattern matches whatever newline
        ' the console wrote.
        Assert.Contains("INFO:Table has bookmarks:%%%" & vbLf & "INFO:    ilgw_CAPTURE_TABLE_0%%%", r.Output.Replace(vbCrLf, vbLf))
        Assert.Contains("INFO:Shape has bookmarks:%%%" & vbLf & "INFO:    ilgw_CAPTURE_SHAPE_1%%%", r.Output.Replace(vbCrLf, vbLf))
        Assert.Contains("word has quit", r.Output)
        ' A command after quit is reported as unexpected by WordControl, and that gives the -101
        ' above.
        Assert.Contains("ERROR:unexpected command 'nosuchcommand' in WordControl", r.Output)
    End Sub

End Class
