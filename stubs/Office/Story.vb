' Stand-in for Microsoft Word (see the README): the layout of one story. Not Word: a story is one
' sequence of characters read from the document's XML; the XML stays the model, and every edit is
' made there, so that SaveAs writes it back.
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports M = DocumentFormat.OpenXml.Math

Namespace Microsoft.Office.Interop.Word

    ''' <summary>One character of a story and the XML node that holds it.</summary>
    Friend Class Atom
        Public Node As OpenXmlElement
        Public Offset As Integer
    End Class

    ''' <summary>A complex field (fldChar begin ... end) as the layout found it.</summary>
    Friend Class ComplexField
        Public Key As OpenXmlElement
        Public Instr As String = ""
        Public Start, [End] As Integer
        Public CodeRuns As New List(Of OpenXmlElement)
        Public InCode As Boolean = True
    End Class

    Friend Class Story
        Public ReadOnly Doc As Document
        Public ReadOnly Root As OpenXmlElement
        Public ReadOnly Part As OpenXmlPart
        Private built As Boolean
        Private textBuf As StringBuilder
        Private atomList As List(Of Atom)
        Private starts, ends As Dictionary(Of OpenXmlElement, Integer)
        Private order As List(Of OpenXmlElement)
        Private complex As List(Of ComplexField)
        Private pageStartList As List(Of Integer)
        Private ReadOnly live As New List(Of WeakReference)
        ' walk state
        Private fieldStack As Stack(Of ComplexField)
        Private currentRun As OpenXmlElement

        Public Sub New(doc As Document, root As OpenXmlElement, part As OpenXmlPart)
            Me.Doc = doc
            Me.Root = root
            Me.Part = part
        End Sub

        Public Sub Invalidate()
            built = False
        End Sub

        Private Sub Build()
            If built Then Return
            textBuf = New StringBuilder
            atomList = New List(Of Atom)
            starts = New Dictionary(Of OpenXmlElement, Integer)
            ends = New Dictionary(Of OpenXmlElement, Integer)
            order = New List(Of OpenXmlElement)
            complex = New List(Of ComplexField)
            pageStartList = New List(Of Integer)
            fieldStack = New Stack(Of ComplexField)
            Walk(Root)
            built = True
        End Sub

        Private Sub Add(ch As Char, node As OpenXmlElement, Optional offset As Integer = 0)
            textBuf.Append(ch)
            atomList.Add(New Atom With {.Node = node, .Offset = offset})
        End Sub

        Private Sub Walk(el As OpenXmlElement)
            starts(el) = atomList.Count
            order.Add(el)
            If TypeOf el Is W.Run Then
                currentRun = el
                If fieldStack.Count > 0 AndAlso fieldStack.Peek.InCode Then fieldStack.Peek.CodeRuns.Add(el)
            End If
            If TypeOf el Is W.Text OrElse TypeOf el Is W.DeletedText OrElse TypeOf el Is M.Text Then
                Dim t As String = el.InnerText
                For i As Integer = 0 To t.Length - 1
                    Add(t(i), el, i)
                Next
            ElseIf TypeOf el Is W.TabChar Then
                Add(ControlChars.Tab, el)
            ElseIf TypeOf el Is W.Break Then
                Dim br As W.Break = CType(el, W.Break)
                If br.Type IsNot Nothing AndAlso br.Type.Value = W.BreakValues.Page Then
                    Add(Chr(12), el)
                    StartPage()
                Else
                    Add(Chr(11), el)
                End If
            ElseIf TypeOf el Is W.LastRenderedPageBreak Then
                StartPage()
            ElseIf TypeOf el Is W.Drawing Then
                ' An inline picture is one character; an anchored shape is a point, and the text
                ' box it may hold is a story of its own.
                If el.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Inline)() IsNot Nothing Then Add(Chr(1), el)
            ElseIf TypeOf el Is W.FootnoteReference OrElse TypeOf el Is W.EndnoteReference Then
                Add(Chr(2), el)
            ElseIf TypeOf el Is W.FieldChar Then
                Dim kind = CType(el, W.FieldChar).FieldCharType.Value
                If kind = W.FieldCharValues.Begin Then
                    Dim f As New ComplexField With {.Key = currentRun, .Start = atomList.Count}
                    f.CodeRuns.Add(currentRun)
                    fieldStack.Push(f)
                ElseIf fieldStack.Count > 0 Then
                    Dim f As ComplexField = fieldStack.Peek
                    If Not f.CodeRuns.Contains(currentRun) Then f.CodeRuns.Add(currentRun)
                    If kind = W.FieldCharValues.Separate Then
                        f.InCode = False
                    Else
                        f.End = atomList.Count
                        complex.Add(fieldStack.Pop)
                    End If
                End If
            ElseIf TypeOf el Is W.FieldCode Then
                If fieldStack.Count > 0 Then fieldStack.Peek.Instr &= el.InnerText
            ElseIf TypeOf el Is W.TextBoxContent AndAlso el IsNot Root Then
                ' a story of its own
            ElseIf TypeOf el Is AlternateContent Then
                Dim choice = el.Elements(Of AlternateContentChoice)().FirstOrDefault()
                If choice IsNot Nothing Then Walk(choice)
            ElseIf TypeOf el Is W.Paragraph Then
                Dim pPr = CType(el, W.Paragraph).ParagraphProperties
                If pPr?.PageBreakBefore IsNot Nothing AndAlso (pPr.PageBreakBefore.Val Is Nothing OrElse pPr.PageBreakBefore.Val.Value) Then StartPage()
                WalkChildren(el)
                ' the last paragraph of a cell ends with the cell's mark
                If TypeOf el.Parent Is W.TableCell AndAlso el.ElementsAfter().OfType(Of W.Paragraph)().Count() = 0 Then
                    Add(Chr(7), el)
                Else
                    Add(Chr(13), el)
                End If
            ElseIf TypeOf el Is W.TableRow Then
                WalkChildren(el)
                Add(Chr(7), el)
            Else
                WalkChildren(el)
            End If
            ends(el) = atomList.Count
        End Sub

        ''' <summary>A page starts at the next character, unless a page already starts there (page 1
        ''' starts at 0): Word marks a page that a break begins with a lastRenderedPageBreak too.</summary>
        Private Sub StartPage()
            Dim pos As Integer = atomList.Count
            If pos > If(pageStartList.Count = 0, 0, pageStartList.Last()) Then pageStartList.Add(pos)
        End Sub

        Private Sub WalkChildren(el As OpenXmlElement)
            For Each c As OpenXmlElement In el.ChildElements
                Walk(c)
            Next
        End Sub

#Region "reading the layout"
        Public ReadOnly Property Length As Integer
            Get
                Build()
                Return atomList.Count
            End Get
        End Property

        Public Function Text(s As Integer, e As Integer) As String
            Build()
            s = System.Math.Max(0, System.Math.Min(s, textBuf.Length))
            e = System.Math.Max(s, System.Math.Min(e, textBuf.Length))
            Return textBuf.ToString(s, e - s)
        End Function

        Public Function StartOf(el As OpenXmlElement) As Integer
            Build()
            Dim p As Integer
            If starts.TryGetValue(el, p) Then Return p
            Return -1
        End Function

        Public Function EndOf(el As OpenXmlElement) As Integer
            Build()
            Dim p As Integer
            If ends.TryGetValue(el, p) Then Return p
            Return -1
        End Function

        ''' <summary>The story's elements of one type, in document order.</summary>
        Public Function Elements(Of T As OpenXmlElement)() As List(Of T)
            Build()
            Return order.OfType(Of T)().ToList()
        End Function

        Public Function Fields() As List(Of ComplexField)
            Build()
            Return complex
        End Function

        Public Function AtomAt(pos As Integer) As Atom
            Build()
            If pos < 0 OrElse pos >= atomList.Count Then Return Nothing
            Return atomList(pos)
        End Function

        ''' <summary>Page of a position: page 1, plus one for each page start at or before it.</summary>
        Public Function PageOf(pos As Integer) As Integer
            Build()
            Return 1 + pageStartList.Where(Function(s) s <= pos).Count()
        End Function

        Public Function PageStart(page As Integer) As Integer
            Build()
            Dim sorted = pageStartList.OrderBy(Function(s) s).ToList()
            If page <= 1 OrElse sorted.Count = 0 Then Return 0
            Return sorted(System.Math.Min(page, sorted.Count + 1) - 2)
        End Function

        ''' <summary>The page's top margin plus 14 points for each paragraph (outside tables) or
        ''' table row above the position on its page.</summary>
        Public Function VerticalPosition(pos As Integer) As Single
            Dim top As Integer = PageStart(PageOf(pos))
            Dim lines As Integer = 0
            For Each p In Elements(Of W.Paragraph)()
                If p.Ancestors(Of W.TableCell)().Count() = 0 AndAlso StartOf(p) >= top AndAlso EndOf(p) <= pos Then lines += 1
            Next
            For Each r In Elements(Of W.TableRow)()
                If StartOf(r) >= top AndAlso EndOf(r) <= pos Then lines += 1
            Next
            Return Doc.Margin(True) + 14 * lines
        End Function
#End Region

#Region "editing"
        Public Sub Register(r As Range)
            live.RemoveAll(Function(ref) Not ref.IsAlive)
            live.Add(New WeakReference(r))
        End Sub

        ''' <summary>Moves the live ranges behind an edit at pos that adds delta characters
        ''' (or removes -delta of them).</summary>
        Public Sub Shift(pos As Integer, delta As Integer, except As Range)
            For Each ref In live
                Dim r As Range = TryCast(ref.Target, Range)
                If r Is Nothing OrElse r Is except Then Continue For
                If delta > 0 Then
                    If r.Start >= pos Then r.Start += delta
                    If r.End >= pos Then r.End += delta
                Else
                    If r.Start > pos Then r.Start = System.Math.Max(pos, r.Start + delta)
                    If r.End > pos Then r.End = System.Math.Max(pos, r.End + delta)
                End If
            Next
        End Sub

        ''' <summary>Splits the run that holds the atom so that the atom begins a run; gives the
        ''' element before which new content goes.</summary>
        Private Function SplitBefore(a As Atom) As OpenXmlElement
            Dim run As OpenXmlElement = a.Node.Parent
            Dim node As OpenXmlElement = a.Node
            If Not (TypeOf run Is W.Run OrElse TypeOf run Is M.Run) Then Return node
            Dim children = run.ChildElements.ToList()
            Dim idx As Integer = children.IndexOf(node)
            Dim before As Boolean = children.Take(idx).Any(Function(c) Not IsRunProperties(c))
            If a.Offset = 0 AndAlso Not before Then Return run
            Dim second As OpenXmlElement = run.CloneNode(True)
            Dim secondChildren = second.ChildElements.ToList()
            For i As Integer = 0 To children.Count - 1
                If i > idx OrElse (i = idx AndAlso a.Offset = 0) Then
                    children(i).Remove()
                ElseIf i < idx AndAlso Not IsRunProperties(children(i)) Then
                    secondChildren(i).Remove()
                End If
            Next
            If a.Offset > 0 Then
                Dim full As String = node.InnerText
                SetText(node, full.Substring(0, a.Offset))
                SetText(secondChildren(idx), full.Substring(a.Offset))
            End If
            run.InsertAfterSelf(second)
            Return second
        End Function

        Private Shared Function IsRunProperties(el As OpenXmlElement) As Boolean
            Return TypeOf el Is W.RunProperties OrElse TypeOf el Is M.RunProperties
        End Function

        ''' <summary>Removes a run that holds nothing but its properties.</summary>
        Public Shared Sub RemoveIfEmpty(run As OpenXmlElement)
            If run IsNot Nothing AndAlso run.Parent IsNot Nothing AndAlso (TypeOf run Is W.Run OrElse TypeOf run Is M.Run) _
               AndAlso run.ChildElements.All(AddressOf IsRunProperties) Then run.Remove()
        End Sub

        Private Shared Sub SetText(node As OpenXmlElement, value As String)
            Dim leaf = CType(node, OpenXmlLeafTextElement)
            leaf.Text = value
            If TypeOf node Is W.Text Then CType(node, W.Text).Space = SpaceProcessingModeValues.Preserve
        End Sub

        ''' <summary>Puts an element at a position: before the character there, inside its
        ''' paragraph. At the story's end it goes behind the last block where blockLevel allows,
        ''' else into the last paragraph.</summary>
        Public Sub InsertAt(pos As Integer, el As OpenXmlElement, blockLevel As Boolean)
            Dim a As Atom = AtomAt(pos)
            If a Is Nothing Then
                Dim lastBlock = Root.ChildElements.LastOrDefault(Function(c) TypeOf c Is W.Paragraph OrElse TypeOf c Is W.Table)
                If blockLevel AndAlso lastBlock IsNot Nothing Then
                    lastBlock.InsertAfterSelf(el)
                Else
                    Root.Descendants(Of W.Paragraph)().Last().AppendChild(el)
                End If
            ElseIf TypeOf a.Node Is W.Paragraph Then
                a.Node.AppendChild(el)
            ElseIf TypeOf a.Node Is W.TableRow Then
                a.Node.Elements(Of W.TableCell)().Last().Elements(Of W.Paragraph)().Last().AppendChild(el)
            Else
                Dim target As OpenXmlElement = SplitBefore(a)
                ' climb out of containers (an equation, a field) that begin at this character
                Dim p As Integer
                While target.Parent IsNot Nothing AndAlso Not (TypeOf target.Parent Is W.Paragraph) _
                      AndAlso starts.TryGetValue(target.Parent, p) AndAlso p = pos
                    target = target.Parent
                End While
                target.InsertBeforeSelf(el)
            End If
            Invalidate()
        End Sub

        ''' <summary>Removes the characters s..e (paragraph, cell and row marks stay).</summary>
        Public Function DeleteSpan(s As Integer, e As Integer) As Integer
            Dim removed As Integer = 0
            For pos As Integer = e - 1 To s Step -1
                Dim a As Atom = AtomAt(pos)
                If a Is Nothing OrElse TypeOf a.Node Is W.Paragraph OrElse TypeOf a.Node Is W.TableRow Then Continue For
                Dim run As OpenXmlElement = a.Node.Parent
                If TypeOf a.Node Is OpenXmlLeafTextElement AndAlso a.Node.InnerText.Length > 1 Then
                    SetText(a.Node, a.Node.InnerText.Remove(a.Offset, 1))
                Else
                    a.Node.Remove()
                End If
                RemoveIfEmpty(run)
                removed += 1
            Next
            Invalidate()
            Return removed
        End Function
#End Region

    End Class

End Namespace
