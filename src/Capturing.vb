' Walks a Word document's main text, text boxes, footnotes, endnotes, headers, footers and
' comments to find floating shapes, inline shapes, equations and tables, and for each one either
' adds a numbered bookmark or exports pictures of it. Each walker selects one object in Word and
' calls captureSelection, so the active selection carries the object from the walkers to the
' capturing step. In the capture pass the selection is pasted as an enhanced metafile onto a blank
' slide of a temporary PowerPoint presentation, scaled, and exported as EMF and PNG, and Word's
' own metafile bits are written beside them. Tables are split into row blocks at rows holding
' ilgw_RENDERPAGEBRK bookmarks, and each block gets a part suffix. A running counter, reset at the
' start of each pass, numbers every capture.
Imports Microsoft.Office.Interop
Imports Word = Microsoft.Office.Interop.Word
Imports System.IO


Public Class Capturing

    ''' <summary>
    ''' Action values tested by doCapturing and the helpers. With any other string, objects are
    ''' still selected and counted, but nothing is bookmarked or exported.
    ''' </summary>
    Public Const setBookmark As String = "setbookmark"
    Public Const doCapture As String = "docapture"

    Private wordApplication As Word.Application
    Private wordDocument As Word.Document
    ''' <summary>
    ''' Shared by all helpers during one pass. captureSelection increments it and uses it as the
    ''' number in each ilgw_CAPTURE name.
    ''' </summary>
    Private capturedObjectCounter As Int32 = 0
    ''' <summary>
    ''' PowerPoint instance, presentation and single blank slide, created anew by every doCapturing
    ''' call. The slide is the paste target for each export and is emptied again after each paste.
    ''' </summary>
    Private pptApplication As PowerPoint.Application
    Private pptPresentation As PowerPoint.Presentation
    Private pptSlide As PowerPoint.Slide

    Private outputPathForImages As String

    Public Sub New(wordApplication As Word.Application, wordDocument As Word.Document, outputPathForImages As String)
        Me.wordApplication = wordApplication
        Me.wordDocument = wordDocument
        Me.outputPathForImages = outputPathForImages
        ' Keeps a trailing backslash so that file names can be appended directly. For example,
        ' "out" becomes "out\", and "out\" is left as it is.
        If (Not Me.outputPathForImages.EndsWith("\")) Then Me.outputPathForImages += "\"
    End Sub

    ''' <summary>
    ''' Runs one full pass with the given action. Empty types or within lists mean every object kind
    ''' or every area. PowerPoint is started even for the bookmark pass, and the Finally block
    ''' closes and quits it whether or not the walk throws.
    ''' </summary>
    Public Sub doCapturing(types As List(Of String), within As List(Of String), action As String)
        Me.pptApplication = New PowerPoint.Application
        ' Creates the presentation without a window.
        Me.pptPresentation = Me.pptApplication.Presentations.Add(Microsoft.Office.Core.MsoTriState.msoFalse)
        Me.pptSlide = Me.pptPresentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
        ' Earlier ilgw_CAPTURE bookmarks are removed so a rerun does not keep names from a
        ' previous numbering. They are listed first, as deleting from the live collection while
        ' walking it would skip some.
        If (action = setBookmark) Then
            Dim mybookmark As Microsoft.Office.Interop.Word.Bookmark
            For Each mybookmark In Me.wordDocument.Range.Bookmarks.Cast(Of Word.Bookmark)().ToList()
                If (mybookmark.Name.StartsWith("ilgw_CAPTURE")) Then
                    mybookmark.Delete()
                End If
            Next
        End If
        ' Numbering restarts in every pass. captureSelection increments before it builds a name,
        ' so the first capture is number 1.
        Me.capturedObjectCounter = 0
        Try
            Me.captureAllObjects(types, within, action)
        Finally
            Me.pptPresentation.Close()
            Me.pptApplication.Quit()
        End Try
    End Sub

    ''' <summary>
    ''' Fills in the defaults, then searches the requested areas in a fixed order: body, text boxes,
    ''' footnotes, endnotes, headers, footers, comments. This order, not the order of the within
    ''' list, decides the capture numbers.
    ''' </summary>
    Private Sub captureAllObjects(types As List(Of String), within As List(Of String), action As String)

        ' An empty list means all four object kinds.
        If (types.Count = 0) Then
            Dim mytypes As New List(Of String)
            mytypes.Add("SHAPE")
            mytypes.Add("INLINESHAPE")
            mytypes.Add("OMATH")
            mytypes.Add("TABLE")
            types = mytypes
        End If

        If (within.Count = 0) Then
            Dim mywithin As New List(Of String)
            mywithin.Add("BODY")
            mywithin.Add("TEXTBOX")
            mywithin.Add("FOOTNOTE")
            mywithin.Add("ENDNOTE")
            mywithin.Add("FOOTER")
            mywithin.Add("HEADER")
            mywithin.Add("COMMENT")
            within = mywithin
        End If

        Util.messageDebug("captureAllObjects(types " & Me.listToString(types) & ", within " & Me.listToString(within) & " enter")

        ' WholeStory widens the range to the main text story only, so the other stories are
        ' searched separately below.
        Dim myrange As Microsoft.Office.Interop.Word.Range = Me.wordDocument.Range()

        If (within.Contains("BODY")) Then
            myrange.WholeStory()
            Me.captureAllObjectsInRange(myrange, types, action)
        End If

        If (within.Contains("TEXTBOX")) Then
            For Each myshape As Microsoft.Office.Interop.Word.Shape In Me.wordDocument.Shapes
                ' Only text box shapes have their own text range searched here.
                If (myshape.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox) Then
                    Me.captureAllObjectsInRange(myshape.TextFrame.TextRange, types, action)
                End If
            Next
        End If

        If (within.Contains("FOOTNOTE")) Then
            For Each myfootnote As Microsoft.Office.Interop.Word.Footnote In Me.wordDocument.Footnotes
                Me.captureAllObjectsInRange(myfootnote.Range, types, action)
            Next
        End If

        If (within.Contains("ENDNOTE")) Then
            For Each myendnote As Microsoft.Office.Interop.Word.Endnote In Me.wordDocument.Endnotes
                Me.captureAllObjectsInRange(myendnote.Range, types, action)
            Next
        End If

        If (within.Contains("HEADER")) Then
            ' Each section's Headers collection holds several header kinds, and every one of them
            ' is searched, as are the footers below.
            For Each mysection As Microsoft.Office.Interop.Word.Section In Me.wordDocument.Sections
                For Each myheader As Microsoft.Office.Interop.Word.HeaderFooter In mysection.Headers
                    Me.captureAllObjectsInRange(myheader.Range, types, action)
                Next
            Next
        End If

        If (within.Contains("FOOTER")) Then
            For Each mysection As Microsoft.Office.Interop.Word.Section In Me.wordDocument.Sections
                For Each myfooter As Microsoft.Office.Interop.Word.HeaderFooter In mysection.Footers
                    Me.captureAllObjectsInRange(myfooter.Range, types, action)
                Next
            Next
        End If

        If (within.Contains("COMMENT")) Then
            ' Comment ranges are selected through the active window, so the comments pane is
            ' opened before they are walked, and only when the document has comments.
            If (Me.wordDocument.Comments.Count > 0) Then
                Me.wordApplication.ActiveWindow.View.SplitSpecial = Microsoft.Office.Interop.Word.WdSpecialPane.wdPaneComments
                For Each mycomment As Microsoft.Office.Interop.Word.Comment In Me.wordDocument.Comments
                    Me.captureAllObjectsInRange(mycomment.Range, types, action)
                Next
            End If
        End If

        Util.messageDebug("captureAllObjects() exit")

    End Sub

    ''' <summary>
    ''' Runs the requested helpers in a fixed order: tables, shapes, inline shapes, equations. Each
    ''' helper selects objects one at a time and hands them to captureSelection.
    ''' </summary>
    Private Sub captureAllObjectsInRange(myrange As Microsoft.Office.Interop.Word.Range, types As List(Of String), action As String)
        Util.messageDebug("captureAllObjectsInRange() enter")

        If (types.Contains("TABLE")) Then
            Me.captureAllTablesInRange(myrange, action)
        End If

        ' The inline shapes are listed before the shape pass, because the capture pass makes
        ' floating pictures inline, and they must not be captured and counted again.
        Dim myinlineshapes As List(Of Word.InlineShape) = myrange.InlineShapes.Cast(Of Word.InlineShape)().ToList()
        If (types.Contains("SHAPE")) Then
            Me.captureAllShapesInRange(myrange, action)
        End If
        If (types.Contains("INLINESHAPE")) Then
            Me.captureAllInlineShapesInRange(myinlineshapes, action)
        End If
        If (types.Contains("OMATH")) Then
            Me.captureAllOmathsInRange(myrange, action)
        End If

        Util.messageDebug("captureAllObjectsInRange() exit")
    End Sub

    ''' <summary>
    ''' Selects and captures each shape in the range's ShapeRange. A failing shape is logged and the
    ''' loop moves on. If Select throws, captureSelection is not reached and the counter does not
    ''' advance.
    ''' </summary>
    Private Sub captureAllShapesInRange(myrange As Microsoft.Office.Interop.Word.Range, action As String)

        Util.messageDebug("captureAllShapesInRange() enter")

        For Each myshape As Microsoft.Office.Interop.Word.Shape In myrange.ShapeRange
            Util.messageDebug("... capturing one shape")
            Try
                If (action = doCapture) Then
                    ' In the capture pass the shape is made inline before it is selected and
                    ' copied.
                    myshape.WrapFormat.Type = Word.WdWrapType.wdWrapInline
                End If
                myshape.Select()
                ' A negative part index gives a name without the "p" suffix.
                Me.captureSelection("SHAPE", -1, action)
            Catch ex As Exception
                Util.messageError("... error: " & ex.ToString)
            End Try
            Util.messageDebug("... done capturing shape")
        Next

        Util.messageDebug("captureAllShapesInRange() exit")

    End Sub

    ''' <summary>
    ''' Works on the list taken before the shape pass, so pictures made inline during that pass are
    ''' left out.
    ''' </summary>
    Private Sub captureAllInlineShapesInRange(myinlineshapes As List(Of Word.InlineShape), action As String)

        Util.messageDebug("captureAllInlineShapesInRange() enter")

        For Each myinlineshape As Microsoft.Office.Interop.Word.InlineShape In myinlineshapes
            Util.messageDebug("... capturing one inlineShape")
            Try
                myinlineshape.Select()
                Me.captureSelection("INLINESHAPE", -1, action)
            Catch ex As Exception
                Util.messageError("... error: " & ex.ToString)
            End Try
            Util.messageDebug("... done capturing one inlineShape")
        Next

        Util.messageDebug("captureAllInlineShapesInRange() exit")
    End Sub

    Private Sub captureAllOmathsInRange(myrange As Microsoft.Office.Interop.Word.Range, action As String)

        Util.messageDebug("captureAllOmathsInRange() enter")

        ' Each equation is captured by selecting its range rather than the OMath object itself.
        For Each myomath As Microsoft.Office.Interop.Word.OMath In myrange.OMaths
            Util.messageDebug("... capturing one omath")
            Try
                myomath.Range.Select()
                Me.captureSelection("OMATH", -1, action)
            Catch ex As Exception
                Util.messageError("... error: " & ex.ToString)
            End Try
            Util.messageDebug("... done capturing one omath")
        Next

        Util.messageDebug("captureAllOmathsInRange() exit")
    End Sub

    ''' <summary>
    ''' For each table, the capture pass first sets its layout. Every pass then marks the rows that
    ''' start a new render page, and copies and captures the table in row blocks split at those
    ''' rows. The blocks are numbered with a part index starting at 1.
    ''' </summary>
    Private Sub captureAllTablesInRange(myrange As Microsoft.Office.Interop.Word.Range, action As String)

        Util.messageDebug("captureAllTablesInRange() enter")

        For Each mytable As Microsoft.Office.Interop.Word.Table In myrange.Tables

            Util.messageDebug("... capture one table")

            mytable.Select()

            ' Capture pass only: the table is left aligned at position zero, does not wrap text,
            ' and gets a preferred width in points. That width is the sum of the first-row cell
            ' widths plus 5. For example, cells of 100 and 150 give 255.
            If (action = doCapture) Then

                mytable.Rows.HorizontalPosition = 0
                mytable.Rows.VerticalPosition = 0
                mytable.Rows.Alignment = Microsoft.Office.Interop.Word.WdRowAlignment.wdAlignRowLeft
                mytable.Rows.WrapAroundText = 0
                mytable.Rows.LeftIndent = 0
                mytable.PreferredWidthType = Microsoft.Office.Interop.Word.WdPreferredWidthType.wdPreferredWidthPoints

                Dim myprefwidth As Single = 0
                For Each mycell As Microsoft.Office.Interop.Word.Cell In mytable.Range.Cells
                    ' Cells are listed row by row, so the first cell of row 2 ends the sum. Cells
                    ' of undefined width are skipped.
                    If (mycell.RowIndex > 1) Then
                        Exit For
                    End If
                    If (mycell.Width <> Word.WdConstants.wdUndefined) Then
                        myprefwidth += mycell.Width
                    End If
                Next
                myprefwidth += 5
                mytable.PreferredWidth = myprefwidth

            End If

            Dim renderpagerowoffset As Int32 = 1

            ' In VB the size given is the upper bound, so indices run from 0 to Rows.Count. Index
            ' 0 is unused and rows are looked up by their row number.
            Dim renderpagebreaks(mytable.Range.Rows.Count) As Boolean
            For renderpagebreak = 1 To mytable.Range.Rows.Count
                renderpagebreaks(renderpagebreak) = False
            Next
            ' A row is marked when any of its cells holds an ilgw_RENDERPAGEBRK bookmark. In the
            ' first cell of row 1, the bookmark counts only when the span from the cell start to
            ' the bookmark end holds text. One matching bookmark per cell is enough.
            For Each mycell As Microsoft.Office.Interop.Word.Cell In mytable.Range.Cells
                For Each mybookmark As Microsoft.Office.Interop.Word.Bookmark In mycell.Range.Bookmarks
                    If (mybookmark.Name.StartsWith("ilgw_RENDERPAGEBRK")) Then
                        If (mycell.RowIndex = 1) Then
                            If (mycell.ColumnIndex = 1) Then
                                Dim myspan As Word.Range = mycell.Range
                                myspan.SetRange(mycell.Range.Start, mybookmark.End)
                                If (myspan.Text <> Nothing) Then
                                    renderpagebreaks(mycell.RowIndex) = True
                                End If
                            End If
                        Else
                            renderpagebreaks(mycell.RowIndex) = True
                        End If
                        Exit For
                    End If
                Next
            Next
            ' rowcounter scans the rows, startrow is the first row not yet captured, and rowssaved
            ' tells whether rows are pending. Example with 5 rows and a mark on row 3: rows 1–2
            ' are captured as part 1, then rows 3–5 as part 2 when the last row is reached.
            Dim rowcounter As Integer = 1
            Dim startrow As Integer = 1
            Dim rowssaved As Boolean = False
            While True

                ' Reached only after a mark on the last row. The pending last row is then captured
                ' as a final block.
                If (rowcounter > mytable.Range.Rows.Count) Then
                    If (rowssaved) Then
                        ' copyRows leaves the rows selected, and captureSelection then bookmarks
                        ' or copies that selection.
                        Me.copyRows(mytable, startrow, mytable.Range.Rows.Count)
                        Me.captureSelection("TABLE", renderpagerowoffset, action)
                        renderpagerowoffset += 1
                    End If
                    Exit While
                End If

                If (renderpagebreaks(rowcounter)) Then
                    ' A marked row reached with no rows pending is captured as a block of its own.
                    ' For example, a mark on row 1 captures row 1 alone as part 1.
                    If (Not rowssaved) Then
                        Me.copyRows(mytable, rowcounter, rowcounter)
                        rowcounter += 1
                        startrow = rowcounter
                        rowssaved = False
                    Else
                        Me.copyRows(mytable, startrow, rowcounter - 1)
                        startrow = rowcounter
                        rowcounter += 1
                        rowssaved = True
                    End If
                    Me.captureSelection("TABLE", renderpagerowoffset, action)
                    renderpagerowoffset += 1
                Else
                    ' On the last unmarked row, everything from startrow to the end forms the
                    ' final block, and the loop ends.
                    If (rowcounter = mytable.Range.Rows.Count) Then
                        Me.copyRows(mytable, startrow, rowcounter)
                        Me.captureSelection("TABLE", renderpagerowoffset, action)
                        Exit While
                    Else
                        rowcounter += 1
                        rowssaved = True
                    End If
                End If

            End While

            Util.messageDebug("... capture one table done")

        Next

        Util.messageDebug("captureAllTablesInRange() exit")
    End Sub

    ''' <summary>
    ''' Selects rows startRow through endRow and copies them. It starts from the first cell of
    ''' startRow, moves the end by one row unit, and then moves it one more row for each further
    ''' row. For example, rows 3 to 5 take two extra moves.
    ''' </summary>
    Private Sub copyRows(oTable As Microsoft.Office.Interop.Word.Table, startRow As Integer, endRow As Integer)

        Util.messageDebug("copyRows() enter")

        ' Collapses any earlier selection before the new one is set.
        Me.wordDocument.ActiveWindow.Selection.Collapse()
        Dim mycells As Microsoft.Office.Interop.Word.Cells = oTable.Range.Cells
        Dim found As Boolean = False
        For Each mycell As Microsoft.Office.Interop.Word.Cell In mycells
            If ((Not found) And (mycell.RowIndex = startRow)) Then
                Me.wordDocument.ActiveWindow.Selection.Start = mycell.Range.Start
                Me.wordDocument.ActiveWindow.Selection.End = mycell.Range.End
                Me.wordDocument.ActiveWindow.Selection.MoveEnd(Word.WdUnits.wdRow)
                found = True
                Exit For
            End If
        Next
        For myrow = 1 To (endRow - startRow)
            Me.wordDocument.ActiveWindow.Selection.MoveEnd(Word.WdUnits.wdRow)
        Next

        Me.wordDocument.ActiveWindow.Selection.Copy()

        Util.messageDebug("copyRows() exit")
    End Sub

    ''' <summary>
    ''' Builds the capture name from the type and the counter, plus "p" and the part index for table
    ''' blocks. For example, the third capture of the second block of a table gives
    ''' ilgw_CAPTURE_TABLE_3p2, and a seventh shape capture gives ilgw_CAPTURE_SHAPE_7.
    ''' </summary>
    Private Sub captureSelection(type As String, subIndex As Int32, action As String)

        Util.messageDebug("captureSelection() enter")

        Dim capturedObjectName As String
        ' Advances on every call, whatever the action, so both passes count objects the same way
        ' when they meet them in the same order.
        Me.capturedObjectCounter += 1

        If (subIndex >= 0) Then
            capturedObjectName = "ilgw_CAPTURE_" & type.ToUpper & "_" & Me.capturedObjectCounter & "p" & subIndex.ToString

        Else
            capturedObjectName = "ilgw_CAPTURE_" & type.ToUpper & "_" & Me.capturedObjectCounter
        End If

        If (action = setBookmark) Then

            Me.wordDocument.ActiveWindow.Selection.Range.Bookmarks.Add(capturedObjectName)

        ElseIf (action = doCapture) Then

            ' The clipboard carries the selection into PowerPoint, where it is pasted as an
            ' enhanced metafile.
            Me.wordDocument.ActiveWindow.Selection.Copy()
            Dim pastedShapes As PowerPoint.ShapeRange = Nothing
            Try
                pastedShapes = Me.pptSlide.Shapes.PasteSpecial(PowerPoint.PpPasteDataType.ppPasteEnhancedMetafile, Microsoft.Office.Core.MsoTriState.msoFalse)

                Dim pasted As PowerPoint.Shape = pastedShapes.Item(1)

                ' Lowers the top and right crop values by 20 points each, changing the picture
                ' frame on those two sides.
                pasted.PictureFormat.CropTop = pasted.PictureFormat.CropTop - 20
                pasted.PictureFormat.CropRight = pasted.PictureFormat.CropRight - 20
                ' With the aspect ratio locked, doubling the height doubles the width too. Each
                ' side is then capped at 2000 points, so a pasted height of 1500 becomes 3000 and
                ' is cut back to 2000, with the width scaled to match.
                pasted.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
                pasted.Height = 2 * pasted.Height
                If (pasted.Height > 2000) Then
                    pasted.Height = 2000
                End If
                If (pasted.Width > 2000) Then
                    pasted.Width = 2000
                End If
                ' Writes two exports from the same pasted shape: name-export.emf and
                ' name-export.png.
                pasted.Export(Me.outputPathForImages & capturedObjectName & "-export.emf", PowerPoint.PpShapeFormat.ppShapeFormatEMF, 0, 0, PowerPoint.PpExportMode.ppRelativeToSlide)
                pasted.Export(Me.outputPathForImages & capturedObjectName & "-export.png", PowerPoint.PpShapeFormat.ppShapeFormatPNG, 0, 0, PowerPoint.PpExportMode.ppRelativeToSlide)

                ' Word's own metafile bits for the selection are written to name.emf without going
                ' through PowerPoint. FileMode.Create replaces a file left by an earlier run.
                Using binWriter As BinaryWriter = New BinaryWriter(File.Open(Me.outputPathForImages & capturedObjectName & ".emf", FileMode.Create))
                    binWriter.Write(Me.wordDocument.ActiveWindow.Selection.EnhMetaFileBits)
                End Using

            Catch ex As Exception
                ' Errors are logged, and the pass carries on with the next object.
                Util.messageError("... error for " & capturedObjectName & "  : " & ex.ToString)
            End Try

            ' Removes the pasted picture so the slide is empty for the next capture. This also
            ' runs after an export error, as long as the paste itself succeeded.
            If (Not IsNothing(pastedShapes)) Then
                pastedShapes.Delete()
            End If

        End If

        Util.messageDebug("captureSelection() exit")
    End Sub

    ''' <summary>
    ''' Formats a list as "{A, B}". An empty list gives "{}".
    ''' </summary>
    Private Function listToString(ByRef list As List(Of String)) As String
        Dim result As String = "{"
        For i As Int32 = 0 To list.Count - 1
            If (i > 0) Then
                result += ", "
            End If
            result += list(i)
        Next
        result += "}"
        Return result
    End Function

    ''' <summary>
    ''' Opens one document, runs the bookmark pass and then the capture pass with all object kinds
    ''' and all areas, and returns 1 on success or -1 after an error.
    ''' </summary>
    Public Shared Function Main(ByVal CmdArgs() As String) As Int32

        Dim myword As Word.Application = Nothing
        Try
            Dim mydocument As String = "C:\Users\Jane Doe\Desktop\hbp-in\fail\4360a.doc"
            myword = New Word.Application
            Dim mydocuments As Word.Documents = myword.Documents
            ' Opens the document with ConfirmConversions and AddToRecentFiles set to False.
            Dim mydoc As Word.Document = mydocuments.Open(mydocument, False, , False)

            Dim myconv As New Capturing(myword, mydoc, "E:\emfs\")
            ' The bookmark pass runs first. The capture pass that follows changes table layouts
            ' and shape wrapping in the open document while it exports.
            Call myconv.doCapturing(New List(Of String), New List(Of String), Capturing.setBookmark)
            Call myconv.doCapturing(New List(Of String), New List(Of String), Capturing.doCapture)

            mydoc.Close()
            myword.Quit()
            Return (1)

        Catch ex As Exception
            Util.messageError("error '" & ex.ToString & "' in Main")
            ' Quitting without saving also closes the document.
            If (Not IsNothing(myword)) Then myword.Quit(False)
            Return (-1)
        End Try

    End Function

End Class
