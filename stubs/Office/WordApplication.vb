' Stand-in for Microsoft Word (see the README): Application, Documents, Document, Window, View and
' Options. Not Word: it reads a .docx with DocumentFormat.OpenXml, lets the program walk and change
' it, and writes it back; it renders nothing.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    ''' <summary>A snapshot collection, 1-based as Word's are.</summary>
    Public Class Coll(Of T)
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of T)
        Friend Sub New(items As IEnumerable(Of T))
            Me.Items.AddRange(items)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As T
            Get
                Return Items(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New List(Of T)(Items).GetEnumerator()
        End Function
    End Class

    Public Class Application
        Friend ReadOnly Docs As New List(Of Document)
        Friend ReadOnly Loaded As New List(Of Assembly)
        Private quitted As Boolean

        Public Property Visible As Boolean
        Public Property ScreenUpdating As Boolean = True
        Public Property DisplayAlerts As WdAlertLevel = WdAlertLevel.wdAlertsAll
        Public Property AutomationSecurity As MsoAutomationSecurity = MsoAutomationSecurity.msoAutomationSecurityByUI
        Public Property FileValidation As MsoFileValidationMode
        Public ReadOnly Property Options As New Options
        Public ReadOnly Property NormalTemplate As New Template
        ''' <summary>
        ''' Build and Version always give this fixed text rather than a version number as in Word.
        ''' </summary>
        Public ReadOnly Property Build As String = "stand-in"
        Public ReadOnly Property Version As String = "stand-in"

        Public ReadOnly Property Documents As Documents
            Get
                Check()
                Return New Documents(Me)
            End Get
        End Property

        Public ReadOnly Property AddIns As AddIns
            Get
                Check()
                Return New AddIns(Me)
            End Get
        End Property

        Public ReadOnly Property ActiveDocument As Document
            Get
                Check()
                If Docs.Count = 0 Then Throw New COMException("no document is open")
                Return Docs(Docs.Count - 1)
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return ActiveDocument.ActiveWindow
            End Get
        End Property

        ''' <summary>Calls the public Shared method "Class.Method" (or "Method") of an added add-in.</summary>
        Public Function Run(MacroName As String, ParamArray args() As Object) As Object
            Check()
            Dim dot As Integer = MacroName.LastIndexOf("."c)
            Dim typeName As String = If(dot > 0, MacroName.Substring(0, dot), Nothing)
            Dim methodName As String = MacroName.Substring(dot + 1)
            For Each asm In Loaded
                For Each t In asm.GetExportedTypes()
                    If typeName IsNot Nothing AndAlso t.Name <> typeName AndAlso t.FullName <> typeName Then Continue For
                    Dim m = t.GetMethods(BindingFlags.Public Or BindingFlags.Static).FirstOrDefault(Function(x) x.Name = methodName AndAlso x.GetParameters().Length = args.Length)
                    If m IsNot Nothing Then Return m.Invoke(Nothing, args)
                Next
            Next
            Throw New COMException("Unable to run the macro """ & MacroName & """")
        End Function

        ''' <summary>
        ''' SaveChanges is ignored and nothing is saved or prompted, unlike Word, whose default
        ''' prompts for unsaved documents.
        ''' </summary>
        Public Sub Quit(Optional SaveChanges As Object = Nothing)
            Check()
            For Each d In Docs.ToList()
                d.Close()
            Next
            quitted = True
        End Sub

        Friend Sub Check()
            If quitted Then Throw New COMException("The application has quit")
        End Sub
    End Class

    Public Class Template
        Public Property Saved As Boolean
    End Class

    Public Class Options
        Public Property WarnBeforeSavingPrintingSendingMarkup As Boolean = True
        Public Property Pagination As Boolean = True
        Public Property UpdateLinksAtOpen As Boolean = True
        Public Property DoNotPromptForConvert As Boolean
        Public Property PictureWrapType As WdWrapTypeMerged
        Public Property PasteSmartStyleBehavior As Boolean = True
        Public Property PasteMergeLists As Boolean = True
        Public Property PasteFormatWithinDocument As WdPasteOptions
        Public Property PasteAdjustTableFormatting As Boolean = True
        Public Property ConfirmConversions As Boolean = True
        Public Property AutoFormatApplyBulletedLists As Boolean = True
        Public Property AutoFormatApplyLists As Boolean = True
    End Class

    Public Class AddIns
        Private ReadOnly app As Application
        Friend Sub New(app As Application)
            Me.app = app
        End Sub
        ''' <summary>Loads the .NET assembly at the path as an add-in.</summary>
        Public Function Add(FileName As String) As Object
            ' Word's AddIns.Add takes a template or Word add-in file; here the file is loaded as a
            ' .NET assembly so that Run can find its methods.
            Dim asm As Assembly = Assembly.LoadFrom(FileName)
            app.Loaded.Add(asm)
            Return asm
        End Function
    End Class

    Public Class Documents
        Private ReadOnly app As Application
        Friend Sub New(app As Application)
            Me.app = app
        End Sub

        ''' <summary>
        ''' The optional arguments are ignored, so a document opened as read-only can still be
        ''' changed and saved. The file is read once into memory and is not kept open.
        ''' </summary>
        Public Function Open(FileName As Object, Optional ConfirmConversions As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional AddToRecentFiles As Object = Nothing) As Document
            Dim d As New Document(app, CStr(FileName))
            app.Docs.Add(d)
            Return d
        End Function

        Public Function OpenNoRepairDialog(FileName As Object, Optional ConfirmConversions As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional AddToRecentFiles As Object = Nothing, Optional PasswordDocument As Object = Nothing,
                             Optional PasswordTemplate As Object = Nothing, Optional Revert As Object = Nothing,
                             Optional WritePasswordDocument As Object = Nothing, Optional WritePasswordTemplate As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Encoding As Object = Nothing, Optional Visible As Object = Nothing,
                             Optional OpenAndRepair As Object = Nothing, Optional DocumentDirection As Object = Nothing,
                             Optional NoEncodingDialog As Object = Nothing) As Document
            ' Every argument but FileName is ignored, passwords included.
            Return Open(FileName)
        End Function
    End Class

    Public Class Document
        Friend ReadOnly App As Application
        Friend ReadOnly Pkg As WordprocessingDocument
        Private ReadOnly storyMap As New Dictionary(Of OpenXmlElement, Story)
        Private ReadOnly stateMap As New Dictionary(Of OpenXmlElement, Dictionary(Of String, Object))
        Private ReadOnly win As Window
        Private closed As Boolean
        Public ReadOnly Property FullName As String

        Friend Sub New(app As Application, path As String)
            Me.App = app
            Try
                Dim ms As New MemoryStream
                Dim bytes As Byte() = File.ReadAllBytes(path)
                ms.Write(bytes, 0, bytes.Length)
                Pkg = WordprocessingDocument.Open(ms, True)
                If Pkg.MainDocumentPart?.Document?.Body Is Nothing Then Throw New InvalidDataException("no document body")
            Catch ex As Exception
                Throw New COMException("Word could not open '" & path & "': " & ex.Message)
            End Try
            FullName = System.IO.Path.GetFullPath(path)
            win = New Window(Me)
        End Sub

#Region "stories and stored state"
        Friend Function StoryFor(root As OpenXmlElement, part As OpenXmlPart) As Story
            Dim s As Story = Nothing
            If Not storyMap.TryGetValue(root, s) Then
                s = New Story(Me, root, part)
                storyMap(root) = s
            End If
            Return s
        End Function

        Friend ReadOnly Property Main As Story
            Get
                Check()
                Return StoryFor(Pkg.MainDocumentPart.Document.Body, Pkg.MainDocumentPart)
            End Get
        End Property

        Friend Function TextBoxStories(part As OpenXmlPart, root As OpenXmlElement) As IEnumerable(Of Story)
            Return root.Descendants(Of W.TextBoxContent)().Select(Function(t) StoryFor(t, part))
        End Function

        Friend Function NoteStory(isFootnote As Boolean, id As Long) As Story
            Dim part As OpenXmlPart = If(isFootnote, CType(Pkg.MainDocumentPart.FootnotesPart, OpenXmlPart), Pkg.MainDocumentPart.EndnotesPart)
            If part Is Nothing Then Return Nothing
            Dim el = part.RootElement.ChildElements.FirstOrDefault(Function(n) n.GetAttributes().Any(Function(a) a.LocalName = "id" AndAlso a.Value = id.ToString()))
            Return If(el Is Nothing, Nothing, StoryFor(el, part))
        End Function

        ''' <summary>Every story: the main text, text boxes, notes, headers, footers, comments.</summary>
        Friend Function AllStories() As List(Of Story)
            Dim list As New List(Of Story) From {Main}
            Dim mp = Pkg.MainDocumentPart
            list.AddRange(TextBoxStories(mp, mp.Document.Body))
            If mp.FootnotesPart IsNot Nothing Then list.AddRange(mp.FootnotesPart.Footnotes.Elements(Of W.Footnote)().Where(Function(n) n.Type Is Nothing OrElse n.Type.Value = W.FootnoteEndnoteValues.Normal).Select(Function(n) StoryFor(n, mp.FootnotesPart)))
            If mp.EndnotesPart IsNot Nothing Then list.AddRange(mp.EndnotesPart.Endnotes.Elements(Of W.Endnote)().Where(Function(n) n.Type Is Nothing OrElse n.Type.Value = W.FootnoteEndnoteValues.Normal).Select(Function(n) StoryFor(n, mp.EndnotesPart)))
            For Each h In mp.HeaderParts
                list.Add(StoryFor(h.Header, h))
                list.AddRange(TextBoxStories(h, h.Header))
            Next
            For Each f In mp.FooterParts
                list.Add(StoryFor(f.Footer, f))
                list.AddRange(TextBoxStories(f, f.Footer))
            Next
            If mp.WordprocessingCommentsPart IsNot Nothing Then list.AddRange(mp.WordprocessingCommentsPart.Comments.Elements(Of W.Comment)().Select(Function(c) StoryFor(c, mp.WordprocessingCommentsPart)))
            Return list
        End Function

        Friend Sub InvalidateAll()
            For Each s In storyMap.Values
                s.Invalidate()
            Next
        End Sub

        Friend Function GetState(el As OpenXmlElement, key As String, defaultValue As Object) As Object
            Dim bag As Dictionary(Of String, Object) = Nothing
            If stateMap.TryGetValue(el, bag) AndAlso bag.ContainsKey(key) Then Return bag(key)
            Return defaultValue
        End Function

        Friend Sub SetState(el As OpenXmlElement, key As String, value As Object)
            If Not stateMap.ContainsKey(el) Then stateMap(el) = New Dictionary(Of String, Object)
            stateMap(el)(key) = value
        End Sub

        ''' <summary>The page margins (w:pgMar) of the last section, in points; 72 where unset.</summary>
        Friend Function Margin(top As Boolean) As Single
            Dim m = Pkg.MainDocumentPart.Document.Body.Descendants(Of W.PageMargin)().LastOrDefault()
            Dim twips As Object = If(top, CObj(m?.Top?.Value), m?.Left?.Value)
            If twips Is Nothing Then Return 72
            Return CSng(CDbl(twips) / 20.0)
        End Function

        Friend Sub Check()
            If closed Then Throw New COMException("The document has been closed")
            App.Check()
        End Sub
#End Region

        Public ReadOnly Property ActiveWindow As Window
            Get
                Check()
                Return win
            End Get
        End Property

        Public Function Range() As Range
            Dim s As Story = Main
            Return New Range(s, 0, s.Length)
        End Function

        Public ReadOnly Property Paragraphs As Coll(Of Paragraph)
            Get
                Return Range().Paragraphs
            End Get
        End Property
        Public ReadOnly Property Tables As Tables
            Get
                Return Range().Tables
            End Get
        End Property
        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Return Range().InlineShapes
            End Get
        End Property
        Public ReadOnly Property OMaths As OMaths
            Get
                Return Range().OMaths
            End Get
        End Property
        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(Range().ShapeRange.Items)
            End Get
        End Property
        Public ReadOnly Property Footnotes As Coll(Of Footnote)
            Get
                Return Range().Footnotes
            End Get
        End Property
        Public ReadOnly Property Endnotes As Coll(Of Endnote)
            Get
                Return Range().Endnotes
            End Get
        End Property

        Public ReadOnly Property Sections As Coll(Of Section)
            Get
                Return New Coll(Of Section)(Main.Elements(Of W.SectionProperties)().Select(Function(s) New Section(Me, s)))
            End Get
        End Property

        Public ReadOnly Property Comments As Coll(Of Comment)
            Get
                Check()
                Dim cp = Pkg.MainDocumentPart.WordprocessingCommentsPart
                If cp Is Nothing Then Return New Coll(Of Comment)(New Comment() {})
                Return New Coll(Of Comment)(cp.Comments.Elements(Of W.Comment)().Select(Function(c) New Comment(StoryFor(c, cp))))
            End Get
        End Property

        Public ReadOnly Property Bookmarks As Bookmarks
            Get
                Return New Bookmarks(Me, Nothing, AllStories().SelectMany(Function(s) New Range(s, 0, s.Length).Bookmarks.Items))
            End Get
        End Property

        Public ReadOnly Property StoryRanges As Coll(Of Range)
            Get
                Return New Coll(Of Range)(AllStories().Select(Function(s) New Range(s, 0, s.Length)))
            End Get
        End Property

#Region "revisions"
        Private Function Parts() As IEnumerable(Of OpenXmlPart)
            Dim mp = Pkg.MainDocumentPart
            Dim list As New List(Of OpenXmlPart) From {mp}
            list.AddRange(mp.HeaderParts)
            list.AddRange(mp.FooterParts)
            If mp.FootnotesPart IsNot Nothing Then list.Add(mp.FootnotesPart)
            If mp.EndnotesPart IsNot Nothing Then list.Add(mp.EndnotesPart)
            If mp.WordprocessingCommentsPart IsNot Nothing Then list.Add(mp.WordprocessingCommentsPart)
            Return list
        End Function

        Public ReadOnly Property Revisions As Coll(Of Revision)
            Get
                Check()
                ' Only w:ins and w:del run wrappers count, and a Revision holds no data, whereas
                ' Word also lists formatting and move revisions and exposes their type and text.
                Return New Coll(Of Revision)(Parts().SelectMany(Function(p) p.RootElement.Descendants().Where(Function(e) TypeOf e Is W.InsertedRun OrElse TypeOf e Is W.DeletedRun)).Select(Function(e) New Revision))
            End Get
        End Property

        ''' <summary>Deleted text goes, inserted text stays, and every revision mark goes.</summary>
        Public Sub AcceptAllRevisions()
            Check()
            For Each p In Parts()
                ' Move and formatting revisions are left in place, unlike Word, which accepts
                ' every kind.
                For Each e In p.RootElement.Descendants().Where(Function(x) TypeOf x Is W.DeletedRun OrElse TypeOf x Is W.Deleted OrElse TypeOf x Is W.Inserted).ToList()
                    e.Remove()
                Next
                For Each e In p.RootElement.Descendants(Of W.InsertedRun)().ToList()
                    For Each c In e.ChildElements.ToList()
                        c.Remove()
                        e.InsertBeforeSelf(c)
                    Next
                    e.Remove()
                Next
            Next
            InvalidateAll()
        End Sub

        Private Function Settings() As W.Settings
            Dim sp = Pkg.MainDocumentPart.DocumentSettingsPart
            If sp Is Nothing Then
                sp = Pkg.MainDocumentPart.AddNewPart(Of DocumentSettingsPart)()
                sp.Settings = New W.Settings
            End If
            Return sp.Settings
        End Function

        Private Sub SetFlag(Of T As {OpenXmlElement, New})(present As Boolean)
            Dim s = Settings()
            Dim el = s.GetFirstChild(Of T)()
            If present AndAlso el Is Nothing Then s.AppendChild(New T)
            If Not present AndAlso el IsNot Nothing Then el.Remove()
        End Sub

        Public Property TrackRevisions As Boolean
            Get
                Return Settings().GetFirstChild(Of W.TrackRevisions)() IsNot Nothing
            End Get
            Set(value As Boolean)
                SetFlag(Of W.TrackRevisions)(value)
            End Set
        End Property
        Public Property TrackFormatting As Boolean
            Get
                Return Settings().GetFirstChild(Of W.DoNotTrackFormatting)() Is Nothing
            End Get
            Set(value As Boolean)
                SetFlag(Of W.DoNotTrackFormatting)(Not value)
            End Set
        End Property
        Public Property TrackMoves As Boolean
            Get
                Return Settings().GetFirstChild(Of W.DoNotTrackMoves)() Is Nothing
            End Get
            Set(value As Boolean)
                SetFlag(Of W.DoNotTrackMoves)(Not value)
            End Set
        End Property
#End Region

#Region "protection"
        Private Function Protection() As W.DocumentProtection
            Dim p = Pkg.MainDocumentPart.DocumentSettingsPart?.Settings?.GetFirstChild(Of W.DocumentProtection)()
            ' without w:enforcement the protection is enforced, as Word reads it
            If p Is Nothing OrElse (p.Enforcement IsNot Nothing AndAlso Not p.Enforcement.Value) Then Return Nothing
            Return p
        End Function

        Public ReadOnly Property ProtectionType As WdProtectionType
            Get
                Check()
                Dim p = Protection()
                If p Is Nothing OrElse p.Edit Is Nothing Then Return WdProtectionType.wdNoProtection
                Dim edit = p.Edit.Value
                If edit = W.DocumentProtectionValues.ReadOnly Then Return WdProtectionType.wdAllowOnlyReading
                If edit = W.DocumentProtectionValues.Comments Then Return WdProtectionType.wdAllowOnlyComments
                If edit = W.DocumentProtectionValues.TrackedChanges Then Return WdProtectionType.wdAllowOnlyRevisions
                If edit = W.DocumentProtectionValues.Forms Then Return WdProtectionType.wdAllowOnlyFormFields
                Return WdProtectionType.wdNoProtection
            End Get
        End Property

        ''' <summary>Without a stored hash no password is needed. With one, the password must give
        ''' it: H(salt + UTF-16 password), then spinCount times H(hash + iterator), the iterator 4
        ''' bytes little-endian (ECMA-376 Part 1, 17.15.1.29).</summary>
        Public Sub Unprotect(Optional Password As Object = Nothing)
            Check()
            Dim p = Protection()
            If p Is Nothing Then Return
            Dim hash As String = If(p.HashValue?.Value, p.Hash?.Value)
            If hash IsNot Nothing Then
                If Password Is Nothing Then Throw New COMException("The password is incorrect")
                Dim algo = HashAlgorithm.Create(If(p.AlgorithmName?.Value, "SHA-1").Replace("-", ""))
                Dim salt = Convert.FromBase64String(If(If(p.SaltValue?.Value, p.Salt?.Value), ""))
                Dim h = algo.ComputeHash(salt.Concat(System.Text.Encoding.Unicode.GetBytes(CStr(Password))).ToArray())
                Dim spin As Integer = CInt(If(p.SpinCount?.Value, If(p.CryptographicSpinCount?.Value, 0UI)))
                For i As Integer = 0 To spin - 1
                    h = algo.ComputeHash(h.Concat(BitConverter.GetBytes(i)).ToArray())
                Next
                If Convert.ToBase64String(h) <> hash Then Throw New COMException("The password is incorrect")
            End If
            p.Remove()
        End Sub
#End Region

        ''' <summary>12 and 16 write a .docx; 2 and 7 write the main story's text.</summary>
        Public Sub SaveAs(Optional FileName As Object = Nothing, Optional FileFormat As Object = Nothing, Optional LockComments As Object = Nothing,
                          Optional Password As Object = Nothing, Optional AddToRecentFiles As Object = Nothing, Optional WritePassword As Object = Nothing,
                          Optional ReadOnlyRecommended As Object = Nothing, Optional EmbedTrueTypeFonts As Object = Nothing,
                          Optional SaveNativePictureFormat As Object = Nothing)
            Check()
            Dim format As Integer = If(FileFormat Is Nothing, 16, CInt(FileFormat))
            Dim path As String = CStr(FileName)
            Select Case format
                ' Password, WritePassword, LockComments and the other options are ignored.
                ' FullName keeps the opened path, whereas Word's SaveAs renames the document.
                Case WdSaveFormat.wdFormatXMLDocument, WdSaveFormat.wdFormatDocumentDefault
                    Using fs = File.Create(path)
                        Pkg.Clone(fs).Dispose()
                    End Using
                Case WdSaveFormat.wdFormatText, WdSaveFormat.wdFormatUnicodeText
                    Dim text As String = Main.Text(0, Main.Length).Replace(Chr(13), vbCrLf).Replace(Chr(7), vbCrLf)
                    File.WriteAllText(path, text, If(format = 7, System.Text.Encoding.Unicode, New System.Text.UTF8Encoding(False)))
                Case Else
                    Throw New COMException("The stand-in does not write format " & format)
            End Select
        End Sub

        ''' <summary>
        ''' SaveChanges is ignored and nothing is written, so only SaveAs reaches disk; Word would
        ''' save or prompt.
        ''' </summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing)
            Check()
            closed = True
            App.Docs.Remove(Me)
        End Sub

        Public Sub UndoClear()
            Check()
        End Sub

        ''' <summary>
        ''' Only checks that the document is open; Word recomputes the pages, while here page starts
        ''' come only from the breaks stored in the XML.
        ''' </summary>
        Public Sub Repaginate()
            Check()
        End Sub

        Public Sub Activate()
            Check()
            ' Moving the document to the end of the list is what makes ActiveDocument return it.
            App.Docs.Remove(Me)
            App.Docs.Add(Me)
        End Sub
    End Class

    Public Class Revision
    End Class

    Public Class Window
        Private ReadOnly doc As Document
        Public ReadOnly Property View As View
        Public ReadOnly Property Selection As Selection

        Friend Sub New(doc As Document)
            Me.doc = doc
            Selection = New Selection(doc)
            View = New View(Me)
        End Sub

        ''' <summary>The layout of a range in pixels (96 per inch): its vertical position, six points
        ''' a character wide and one 14-point line high.</summary>
        Public Sub GetPoint(ByRef ScreenPixelsLeft As Integer, ByRef ScreenPixelsTop As Integer, ByRef ScreenPixelsWidth As Integer,
                            ByRef ScreenPixelsHeight As Integer, obj As Object)
            Dim r As Range = CType(obj, Range)
            ' Left is always the left margin, whatever the range's horizontal place, and no window
            ' offset is added, unlike Word, which gives screen coordinates.
            ScreenPixelsLeft = CInt(doc.Margin(False) * 96 / 72)
            ScreenPixelsTop = CInt(r.Story.VerticalPosition(r.Start) * 96 / 72)
            ScreenPixelsWidth = CInt(6 * (r.End - r.Start) * 96 / 72)
            ScreenPixelsHeight = CInt(14 * 96 / 72)
        End Sub

        Public Sub ScrollIntoView(obj As Object)
        End Sub
    End Class

    Public Class View
        Private ReadOnly win As Window
        Private seek As WdSeekView
        Friend Sub New(win As Window)
            Me.win = win
        End Sub
        Public Property ReadingLayout As Boolean
        Public Property Draft As Boolean
        Public Property Panning As Boolean
        Public Property ShowDrawings As Boolean = True
        Public Property ShowHiddenText As Boolean
        Public Property ShowHyphens As Boolean
        Public Property ShowPicturePlaceHolders As Boolean
        Public Property Type As WdViewType = WdViewType.wdPrintView
        ''' <summary>wdSeekMainDocument puts a selection that is in another story at the start of the
        ''' main text.</summary>
        Public Property SeekView As WdSeekView
            Get
                Return seek
            End Get
            Set(value As WdSeekView)
                seek = value
                ' Other values are only stored, while Word moves the selection into the header,
                ' footer or notes they name.
                If value = WdSeekView.wdSeekMainDocument Then win.Selection.SeekMain()
            End Set
        End Property
        Public Property SplitSpecial As WdSpecialPane
    End Class

End Namespace
