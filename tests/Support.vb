Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs the program as a user does and writes the .docx files that the tests open.</summary>
Public Module Support

    ''' <summary>
    ''' Namespace declarations pasted into each part's root element, so that the XML fragments built
    ''' below can use the w, wp, a, m, r and wps prefixes.
    ''' </summary>
    Public Const NS As String = "xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" " &
        "xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" " &
        "xmlns:m=""http://schemas.openxmlformats.org/officeDocument/2006/math"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"" " &
        "xmlns:wps=""http://schemas.microsoft.com/office/word/2010/wordprocessingShape"""

    Public Function NewFolder() As String
        ' GUID format N gives 32 hex digits without hyphens, so each call makes a fresh folder and
        ' no two tests share files.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "ilgw3-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' The trailing slash lets callers append file names with & instead of Path.Combine, and
        ' every test relies on this.
        Return dir & "/"
    End Function

    ''' <summary>Runner.Main with the arguments; gives its exit code and what it wrote.</summary>
    Public Function Run(ParamArray args() As String) As (Code As Integer, Output As String)
        Dim code As Integer
        ' The lambda assigns code from inside the captured action; Main runs in this process and
        ' shares its console and environment.
        Dim output As String = Captured(Sub() code = il_gw3.Runner.Main(args))
        Return (code, output)
    End Function

    ''' <summary>What the action writes to the console.</summary>
    Public Function Captured(action As Action) As String
        ' Console.Out is process-wide. The assembly attribute turning off parallel tests keeps
        ' other tests from writing into this buffer while it is redirected.
        Dim saved = Console.Out
        Dim buffer As New StringWriter
        Console.SetOut(buffer)
        Try
            action()
        Finally
            ' Restored in Finally so that an exception from the action still leaves later output
            ' on the real console; the exception then propagates and nothing is returned.
            Console.SetOut(saved)
        End Try
        Return buffer.ToString()
    End Function

    ''' <summary>The height in points of a metafile's frame.</summary>
    Public Function FrameHeight(file As String) As Integer
        Dim bytes = IO.File.ReadAllBytes(file)
        ' Reads rclFrame.top (offset 28) and rclFrame.bottom (offset 36) of the EMF header, in
        ' 0.01 mm units, and converts with 72/2540. For example, 2469 units give 2469 × 72 / 2540
        ' ≈ 69.99, which CInt rounds to 70.
        Return CInt((BitConverter.ToInt32(bytes, 36) - BitConverter.ToInt32(bytes, 28)) * 72 / 2540.0)
    End Function

    Public Function P(text As String, Optional extra As String = "") As String
        ' extra goes before the text run, so it can hold a w:pPr or runs that must precede the
        ' text; xml:space preserve keeps leading and trailing spaces.
        Return "<w:p>" & extra & "<w:r><w:t xml:space=""preserve"">" & text & "</w:t></w:r></w:p>"
    End Function

    Public Function Picture(id As Integer, widthPt As Integer, heightPt As Integer, Optional title As String = "") As String
        ' Extents are in EMU, 12700 per point, so 100 × 50 pt gives cx 1270000 and cy 635000. The
        ' title attribute is what later comes back as the alt text "Title: Chart".
        Return "<w:r><w:drawing><wp:inline><wp:extent cx=""" & widthPt * 12700 & """ cy=""" & heightPt * 12700 & """/><wp:docPr id=""" & id & """ name=""p" & id & """ title=""" & title & """ descr=""""/>" &
            "<a:graphic><a:graphicData uri=""http://schemas.openxmlformats.org/drawingml/2006/picture""/></a:graphic></wp:inline></w:drawing></w:r>"
    End Function

    Public Function Equation(text As String) As String
        Return "<w:p><m:oMathPara><m:oMath><m:r><m:t>" & text & "</m:t></m:r></m:oMath></m:oMathPara></w:p>"
    End Function

    ''' <summary>A text box (wp:anchor) holding a picture.</summary>
    Public Function TextBox(id As Integer) As String
        ' The anchor's 1270000 EMU extent is a 100 pt square. The inner picture takes id + 1, so
        ' TextBox(2) holds picture 3, and a trailing run adds the text "box".
        Return "<w:p><w:r><w:drawing><wp:anchor><wp:extent cx=""1270000"" cy=""1270000""/><wp:docPr id=""" & id & """ name=""box""/><a:graphic><a:graphicData uri=""http://schemas.microsoft.com/office/word/2010/wordprocessingShape"">" &
            "<wps:wsp><wps:txbx><w:txbxContent><w:p>" & Picture(id + 1, 40, 30) & "</w:p></w:txbxContent></wps:txbx></wps:wsp></a:graphicData></a:graphic></wp:anchor></w:drawing></w:r><w:r><w:t>box</w:t></w:r></w:p>"
    End Function

    Public Function Table(rows As Integer, Optional style As String = "", Optional cellExtra As String = "", Optional row3Mark As String = "") As String
        ' The style reference is written only for a non-empty style; otherwise tblPr stays empty.
        Dim xml As String = "<w:tbl><w:tblPr>" & If(style = "", "", "<w:tblStyle w:val=""" & style & """/>") & "</w:tblPr>"
        For r As Integer = 1 To rows
            xml &= "<w:tr>"
            For c As Integer = 1 To 2
                ' row3Mark lands only in row 3, column 1, before the cell's text run; the tests
                ' put page-break markers and bookmarks there.
                Dim mark As String = If(r = 3 AndAlso c = 1, row3Mark, "")
                ' Every cell is 2000 twips wide and holds text such as r2c1, and cellExtra is
                ' appended only after the r1c1 run.
                xml &= "<w:tc><w:tcPr><w:tcW w:w=""2000"" w:type=""dxa""/></w:tcPr><w:p>" & mark & "<w:r><w:t>r" & r & "c" & c & "</w:t></w:r>" & If(r = 1 AndAlso c = 1, cellExtra, "") & "</w:p></w:tc>"
            Next
            xml &= "</w:tr>"
        Next
        Return xml & "</w:tbl>"
    End Function

    ''' <summary>Writes a .docx: the body, and where given the footnotes, endnotes, comments, a
    ''' header, a footer, styles and settings parts (each the inner XML of its root).</summary>
    Public Sub WriteDocx(file As String, body As String, Optional parts As Dictionary(Of String, String) = Nothing)
        ' A missing dictionary counts as empty, so only the body and section properties are
        ' written.
        parts = If(parts, New Dictionary(Of String, String))
        Using doc = WordprocessingDocument.Create(file, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            Dim main = doc.AddMainDocumentPart()
            Dim sect As String = "<w:sectPr>"
            ' Header and footer parts get fixed relationship ids because sectPr must name them, so
            ' they are added before the body XML holding sectPr is built.
            If parts.ContainsKey("header") Then
                main.AddNewPart(Of HeaderPart)("rIdH").Header = New W.Header("<w:hdr " & NS & ">" & parts("header") & "</w:hdr>")
                sect &= "<w:headerReference w:type=""default"" r:id=""rIdH""/>"
            End If
            If parts.ContainsKey("footer") Then
                main.AddNewPart(Of FooterPart)("rIdF").Footer = New W.Footer("<w:ftr " & NS & ">" & parts("footer") & "</w:ftr>")
                sect &= "<w:footerReference w:type=""default"" r:id=""rIdF""/>"
            End If
            ' sectPr closes here, after any references; the 1440-twip top and left margins are one
            ' inch.
            main.Document = New W.Document("<w:document " & NS & "><w:body>" & body & sect & "<w:pgMar w:top=""1440"" w:left=""1440""/></w:sectPr></w:body></w:document>")
            ' Notes, comments, styles and settings need no reference from the body XML, so their
            ' relationship ids are left to the SDK.
            If parts.ContainsKey("footnotes") Then main.AddNewPart(Of FootnotesPart)().Footnotes = New W.Footnotes("<w:footnotes " & NS & ">" & parts("footnotes") & "</w:footnotes>")
            If parts.ContainsKey("endnotes") Then main.AddNewPart(Of EndnotesPart)().Endnotes = New W.Endnotes("<w:endnotes " & NS & ">" & parts("endnotes") & "</w:endnotes>")
            If parts.ContainsKey("comments") Then main.AddNewPart(Of WordprocessingCommentsPart)().Comments = New W.Comments("<w:comments " & NS & ">" & parts("comments") & "</w:comments>")
            If parts.ContainsKey("styles") Then main.AddNewPart(Of StyleDefinitionsPart)().Styles = New W.Styles("<w:styles " & NS & ">" & parts("styles") & "</w:styles>")
            If parts.ContainsKey("settings") Then main.AddNewPart(Of DocumentSettingsPart)().Settings = New W.Settings("<w:settings " & NS & ">" & parts("settings") & "</w:settings>")
        End Using
    End Sub

    ''' <summary>The sample: a five-row table, a picture, an equation, a text box holding a picture,
    ''' and an equation in a footnote, an endnote, the header, the footer and a comment.</summary>
    Public Function WriteSample(folder As String, Optional row3Mark As String = "", Optional cellExtra As String = "") As String
        Dim file As String = folder & "sample.docx"
        ' Body order is the intro, the five-row table, picture 1 titled Chart, an equation, the
        ' text box (ids 2 and 3), a paragraph with footnote and endnote references, one with a
        ' comment reference, and an empty last paragraph.
        Dim body As String = P("Intro", "") & Table(5, "", cellExtra, row3Mark) & "<w:p>" & Picture(1, 100, 50, "Chart") & "</w:p>" & Equation("x=1") & TextBox(2) &
            "<w:p><w:r><w:t>Noted</w:t></w:r><w:r><w:footnoteReference w:id=""1""/></w:r><w:r><w:endnoteReference w:id=""1""/></w:r></w:p>" &
            "<w:p><w:r><w:t>Said</w:t></w:r><w:r><w:commentReference w:id=""0""/></w:r></w:p><w:p/>"
        ' Note and comment ids match the references in the body. Each of these five parts holds
        ' one equation, which with the body's makes six.
        WriteDocx(file, body, New Dictionary(Of String, String) From {
            {"footnotes", "<w:footnote w:id=""1"">" & Equation("f") & "</w:footnote>"},
            {"endnotes", "<w:endnote w:id=""1"">" & Equation("e") & "</w:endnote>"},
            {"comments", "<w:comment w:id=""0"" w:author=""a"">" & Equation("c") & "</w:comment>"},
            {"header", Equation("h")}, {"footer", Equation("g")}})
        ' The full path is returned so that callers can pass it straight to Word or to Run.
        Return file
    End Function

End Module
