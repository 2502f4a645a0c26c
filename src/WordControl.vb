' Drives one Word instance through COM. doIt reads named commands and sends them to methods that
' open, adjust, save and close a document, and to a tag and capture pipeline for tables, floating
' shapes, inline shapes and equations. Settings such as stopOnError and the capture options live
' in fields, so a value given to one command also governs later ones. The tag pass puts a
' generated bookmark on each object; the capture pass walks the parts in the same order, names
' each object from that bookmark or from the running counter, and writes it out through
' captureSelection. Tables are split into several images only where bookmarks left by markPages
' fall inside them, so markPages must run before such a capture. New starts Word, open must come
' before the document commands, and close and quit release the document and the application.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Drawing.Imaging
Imports System.Drawing


''' <summary>
''' Holds one Word application and at most one open document in wordDocument. Every document command
''' works on that field, so it needs a successful open first; a second open replaces the reference
''' without closing the earlier document.
''' </summary>
Public Class WordControl

#Region "CONSTANTS"

    ''' <summary>
    ''' Used as the source label of the Util.messageData lines written by this class.
    ''' </summary>
    Private Const MODULE_NAME As String = "word"
    ''' <summary>
    ''' Both action names are doIt command names and are handed down as the action argument of the
    ''' process methods. TAG_ACTION also serves as the "tag" nameSource value tested in
    ''' calculateCaptureTag.
    ''' </summary>
    Public Const TAG_ACTION As String = "tag"
    Public Const CAPTURE_ACTION As String = "capture"
    ''' <summary>
    ''' Every tag bookmark and capture file name starts with this prefix, followed by an object
    ''' selector, an underscore and the running index, for example ilgw_CAPTURE_TABLE_3.
    ''' </summary>
    Private Const CAPTURETAG_PREFIX As String = "ilgw_CAPTURE_"


    ''' <summary>
    ''' Windows clipboard format identifiers for a metafile picture and an enhanced metafile;
    ''' saveClipboardToFormat asks the clipboard for the enhanced form.
    ''' </summary>
    Private Const CF_METAFILEPICT As Integer = 15
    Private Const CF_ENHMETAFILE As Integer = 14

    ' return value to indicate success
    Private Const IL_SUCCESS As Integer = 101
    ''' <summary>
    ''' doIt returns IL_ERROR01 at once for an unknown command and stores it in gErrorState when a
    ''' command throws; saveDocumentAs reports its failures with IL_ERROR03.
    ''' </summary>
    Private Const IL_ERROR01 As Integer = -101 ' wrong parameters
    Private Const IL_ERROR02 As Integer = -102 ' error while trying to save
    Private Const IL_ERROR03 As Integer = -103 ' output format not supported
    ''' <summary>
    ''' saveClipboardToFormat writes this into gErrorState when a clipboard export fails; capturing
    ''' goes on, and doIt returns the value at the end of the run.
    ''' </summary>
    Private Const IL_ERROR_CAPTURING As Integer = -104 ' capturing error of object

#Region "OBJECT_SELECTORS"
    ''' <summary>
    ''' Selector strings used as the middle part of generated tag names and as the within value
    ''' passed down from processAllParts, so a table in the body is tagged ilgw_CAPTURE_TABLE_n.
    ''' </summary>
    Public Const C_SHAPE As String = "SHAPE"
    Public Const C_INLINESHAPE As String = "INLINESHAPE"
    Public Const C_OMATH As String = "OMATH"
    Public Const C_TABLE As String = "TABLE"
    Public Const C_BODY As String = "BODY"
    Public Const C_TEXTBOX As String = "TEXTBOX"
    Public Const C_FOOTNOTE As String = "FOOTNOTE"
    Public Const C_ENDNOTE As String = "ENDNOTE"
    Public Const C_FOOTER As String = "FOOTER"
    Public Const C_HEADER As String = "HEADER"
    Public Const C_COMMENT As String = "COMMENT"
#End Region
#End Region

#Region "PRIVATE MEMBERS"

    ''' <summary>
    ''' The document every command acts on; openDocument sets it, and closeDocument and quitWord set
    ''' it to Nothing.
    ''' </summary>
    Private wordDocument As Word.Document
    Private oWord As Word.Application
    ''' <summary>
    ''' documentIsOpen decides whether closeDocument calls Close; wordIsOpen is set by New and
    ''' decides whether quitWord calls Quit.
    ''' </summary>
    Private documentIsOpen As Boolean = False
    Private wordIsOpen As Boolean = False
    ''' <summary>
    ''' Id of the winword process that New saw appear, or -1 when GetProcessDelta found no new one;
    ''' this class only logs it.
    ''' </summary>
    Private wordProcessId As Integer = 0

    ''' <summary>
    ''' Set by the open command and kept for later commands. debug forces Word visible with screen
    ''' updating in openDocument, and stopOnError makes doIt return at the first command that
    ''' throws.
    ''' </summary>
    Private debug As Boolean = False
    Private appVisible As Boolean = False
    Private screenUpdates As Boolean = False
    Private stopOnError As Boolean = False
    ''' <summary>
    ''' When True, every object a tag or capture pass reaches is passed to exportAltTextForObject,
    ''' which writes a .alttext file beside the captures.
    ''' </summary>
    Private exportAltText As Boolean = False

    ' for keeping global capture info
    Private capturedObjectId As Integer = 0

    ''' <summary>
    ''' Whether or not to use global clipboard for capturing objects
    ''' </summary>
    Private useClipboardForCapturing As Boolean = False

    ''' <summary>
    ''' Whether or not to extra-copy-paste objects for capturing (with the intent of maximally optimizing for capturing)
    ''' </summary>
    Private employCopyPasteForCapturing As Boolean = False

    ''' <summary>
    ''' Reset by openDocument so each new document starts with it False.
    ''' </summary>
    Private capturePageAdded As Boolean = False
    ''' <summary>
    ''' When True, captureSelection pastes a picture of the selection right after the source object
    ''' inside the document and writes no file.
    ''' </summary>
    Private replaceSourceWithCapture As Boolean = False

    ''' <summary>
    ''' Whether or not to export the present OOXML math equation
    ''' </summary>
    Private exportOMathXML As Boolean = False

    ''' <summary>
    ''' Whether or not to correct the width (right crop) of tables that are captured in chunks
    ''' </summary>
    Private cropCorrectionRight As Single = 0
    ''' <summary>
    ''' Added to CropBottom of the pasted picture in the copy-paste capture path, as
    ''' cropCorrectionRight is added to CropRight; both are read from the capture command with CSng,
    ''' so text that is not a number throws and is reported by doIt.
    ''' </summary>
    Private cropCorrectionBottom As Single = 0

    ''' <summary>
    ''' One of "generate", "tag" or "tag-only" (see calculateCaptureTag); it persists across capture
    ''' commands. Any other value makes calculateCaptureTag return Nothing, so a capture pass then
    ''' skips every object.
    ''' </summary>
    Private captureNameMode As String = "generate"
    ''' <summary>
    ''' When True, each capture bookmark is deleted right after its object has been captured, so a
    ''' later "tag" or "tag-only" pass cannot find it again.
    ''' </summary>
    Private deleteCaptureTagAfterCapturing As Boolean = False

    ''' <summary>
    ''' gErrorState=101 is SUCCESS
    ''' </summary>
    Private gErrorState As Integer = IL_SUCCESS


    Private timer As System.Windows.Forms.Timer

#End Region

#Region "PUBLIC METHODS"

#Region "CLIPBOARD HELPERS"
    ''' <summary>
    ''' Win32 clipboard calls. OpenClipboard with a zero handle ties the clipboard to the current
    ''' task; EmptyClipboard and GetClipboardData need it open, and each successful open must be
    ''' followed by CloseClipboard.
    ''' </summary>
    Private Declare Auto Function OpenClipboard Lib "user32.dll" (ByVal hwnd As IntPtr) As Boolean
    Private Declare Auto Function CloseClipboard Lib "user32.dll" () As Boolean
    Private Declare Auto Function IsClipboardFormatAvailable Lib "user32.dll" (ByVal wFormat As UInteger) As IntPtr
    Private Declare Auto Function GetClipboardData Lib "user32.dll" (ByVal uFormat As UInteger) As IntPtr
    Private Declare Auto Function EmptyClipboard Lib "user32.dll" () As Boolean
    Private Declare Auto Function CountClipboardFormats Lib "user32.dll" () As Integer

    Private Declare Auto Function GetClipboardSequenceNumber Lib "user32.dll" () As Integer

    ''' <summary>
    ''' CopyEnhMetaFile with a file name writes the metafile to that file and returns a handle to
    ''' the copy, which the caller frees with DeleteEnhMetaFile.
    ''' </summary>
    Private Declare Auto Function CopyEnhMetaFile Lib "gdi32.dll" (ByVal hemfSrc As IntPtr, ByVal lpszFile As String) As IntPtr

    Private Declare Auto Function DeleteEnhMetaFile Lib "gdi32.dll" (ByVal hemf As IntPtr) As Boolean

    ''' <summary>
    ''' GlobalLock and GlobalUnlock pin and release a global memory handle; saveClipboardToFormat
    ''' wraps its metafile copy in this pair.
    ''' </summary>
    Private Declare Auto Function GlobalLock Lib "kernel32" (ByVal hMem As IntPtr) As IntPtr

    Private Declare Auto Function GlobalUnlock Lib "kernel32" (ByVal hMem As IntPtr) As Boolean

#End Region

#Region "COMMANDS"

    ''' <summary>
    ''' Runs the word commands in order until the parser returns an empty command name. A setting
    ''' given to one command stays for the commands behind it. An unknown command returns
    ''' IL_ERROR01 at once; a command that throws is reported, and with stopOnError the run ends
    ''' there. Returns gErrorState.
    ''' </summary>
    Public Function doIt(ByVal commandParser As CommandParser) As Integer

        Util.messageDebug("doIt() enter")

        ' An empty command name ends the loop, so the parser must yield "" after its last command.
        Dim commandName As String = commandParser.getNextCommandName()
        While (Not commandName = "")

            ' A fresh ParameterParser per command means parameters never carry over; only values
            ' this method copies into fields persist.
            Dim paramParser As ParameterParser = New ParameterParser
            paramParser.parseParameters(commandParser.getCurrentCommandParameters)
            ' Read for every command; commands that take no file name ignore it.
            Dim fileName As String = paramParser.getAsSingleParameterValue(paramParser.getParameterValues("filename"))

            Try
                If (commandName = "open") Then
                    ' These settings are stored before openDocument runs because it reads them
                    ' from the fields; later commands keep them until another open changes them.
                    debug = getBooleanParameter(paramParser, "debug", debug)
                    appVisible = getBooleanParameter(paramParser, "appvisible", appVisible)
                    screenUpdates = getBooleanParameter(paramParser, "screenupdates", screenUpdates)
                    stopOnError = getBooleanParameter(paramParser, "stoponerror", stopOnError)
                    ' A missing password becomes "", which openDocument treats as no password;
                    ' readonly falls back to False on each open instead of persisting.
                    openDocument(fileName, paramParser.getAsSingleParameterValue(paramParser.getParameterValues("password"), ""), getBooleanParameter(paramParser, "readonly", False))

                ElseIf (commandName = "installaddin") Then
                    installAddIn(fileName)

                ElseIf (commandName = "saveas") Then
                    ' The format text goes through CInt, so a non-numeric value throws and the
                    ' Catch reports it; the default "16" is handed to SaveAs unchanged. Only a
                    ' failing result touches gErrorState, so an earlier error stays recorded after
                    ' a later successful save.
                    Dim result As Integer = saveDocumentAs(fileName, CInt(paramParser.getAsSingleParameterValue(paramParser.getParameterValues("format"), "16")))
                    If (result <> IL_SUCCESS) Then gErrorState = result

                ElseIf (commandName = "close") Then
                    closeDocument()

                ElseIf (commandName = "quit") Then
                    quitWord()

                ElseIf (commandName = "objectinfo") Then
                    objectInfo(fileName)

                ElseIf (commandName = "objectinfo1") Then
                    objectInfo1(fileName)

                ElseIf (commandName = "acceptchanges") Then
                    acceptChanges()

                ElseIf (commandName = "trackchanges") Then
                    ' Each flag falls back to False, so omitting one switches that kind of
                    ' tracking off rather than leaving it as it was.
                    trackchanges(getBooleanParameter(paramParser, "revisions", False), getBooleanParameter(paramParser, "moves", False), getBooleanParameter(paramParser, "formatting", False))

                ElseIf (commandName = "unlinkfields") Then
                    ' An empty types list unlinks every field; otherwise names are matched in
                    ' lowercase as unlinkFields derives them.
                    unlinkFields(paramParser.getParameterValuesLowercase("types"))

                ElseIf (commandName = "unlinksequencefields") Then
                    unlinkSequenceFields()

                ElseIf (commandName = "markpages") Then
                    markPages(getBooleanParameter(paramParser, "includefirstpage", False))

                ElseIf (commandName = TAG_ACTION) Or (commandName = CAPTURE_ACTION) Then
                    ' The capture settings are copied into fields, so a later tag or capture
                    ' command that omits one keeps the value from an earlier command.
                    exportAltText = getBooleanParameter(paramParser, "exportalttext", exportAltText)
                    useClipboardForCapturing = getBooleanParameter(paramParser, "useclipboardforcapturing", useClipboardForCapturing)
                    employCopyPasteForCapturing = getBooleanParameter(paramParser, "employcopypasteforcapturing", employCopyPasteForCapturing)
                    replaceSourceWithCapture = getBooleanParameter(paramParser, "replacesourcewithcapture", replaceSourceWithCapture)
                    deleteCaptureTagAfterCapturing = getBooleanParameter(paramParser, "deletecapturetagaftercapturing", deleteCaptureTagAfterCapturing)
                    cropCorrectionRight = CSng(paramParser.getAsSingleParameterValue(paramParser.getParameterValues("cropcorrectionright"), cropCorrectionRight.ToString))
                    cropCorrectionBottom = CSng(paramParser.getAsSingleParameterValue(paramParser.getParameterValues("cropcorrectionbottom"), cropCorrectionBottom.ToString))
                    ' The name mode is lowercased and persists like the flags above; its default
                    ' is whatever the field holds, initially "generate".
                    captureNameMode = paramParser.getAsSingleParameterValue(paramParser.getParameterValuesLowercase("namesource"), captureNameMode)

                    ' externalpath is joined to the capture file names with no separator, so it
                    ' must end with its own directory separator; format defaults to "emf".
                    processAllParts(paramParser.getParameterValuesLowercase("types"), paramParser.getParameterValuesLowercase("within"), _
                                    paramParser.getAsSingleParameterValue(paramParser.getParameterValues("format"), "emf"), _
                                    paramParser.getAsSingleParameterValue(paramParser.getParameterValues("externalpath")), _
                                    commandName, paramParser.getParameterValues("skippedtablestyles"), _
                                    getBooleanParameter(paramParser, "recurseintotables", False), captureNameMode)

                ElseIf (commandName = "runmacro") Then
                    Dim macroName As String = paramParser.getAsSingleParameterValue(paramParser.getParameterValues("name"))
                    ' The result is logged as is; for more than ten parameters runNamedMacro
                    ' returns -1 without running the macro.
                    Dim result As Object = runNamedMacro(macroName, paramParser.getParameterValues("params"))
                    Util.messageData(MODULE_NAME, commandName, Util.nameValuePair("name", macroName) & Util.nameValuePair("result", result))

                ElseIf (commandName = "freezereftypes") Then
                    freezeReftypes(paramParser.getParameterValuesLowercase("types"))

                ElseIf (commandName = "findbookmarks") Then
                    findBookmarksForObjects()

                Else
                    ' An unknown command returns at once, whatever stopOnError is, so the commands
                    ' after it are not run.
                    Util.messageError("unexpected command '" + commandName + "' in WordControl")
                    Return IL_ERROR01
                End If

            Catch ex As Exception
                Util.messageError("error '" & ex.ToString & "' in command '" & commandName & "' in WordControl")
                ' Any thrown exception records IL_ERROR01; without stopOnError the loop moves on
                ' to the next command and the error still decides the final result.
                gErrorState = IL_ERROR01
                If stopOnError Then Return gErrorState
            End Try

            commandName = commandParser.getNextCommandName()

        End While

        Util.messageDebug("doIt() exit")
        ' IL_SUCCESS unless some command or capture left an error state behind.
        Return gErrorState

    End Function

    ''' <summary>
    ''' "true" or "false", in any case; an absent parameter gives defaultValue.
    ''' </summary>
    Private Function getBooleanParameter(ByVal paramParser As ParameterParser, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Dim value As String = paramParser.getAsSingleParameterValue(paramParser.getParameterValuesLowercase(name), "")
        If (value = "") Then Return defaultValue
        ' The value is lowercased, so "TRUE" counts as true, while any other non-empty text such
        ' as "yes" or "1" gives False rather than the default.
        Return (value = "true")
    End Function

#End Region

#Region "MANAGE WORD PROCESS"

    Public Sub New()
        Util.messageDebug("New() enter")

        ' The winword process list is taken before and after creating the Application so that
        ' GetProcessDelta can find the process Word started.
        Dim beforeProcs As Process() = System.Diagnostics.Process.GetProcessesByName("winword")
        oWord = New Word.Application
        Util.messageDebug("Word build=" + oWord.Build.ToString)

        Dim afterProcs As Process() = System.Diagnostics.Process.GetProcessesByName("winword")
        ' wordProcessId gets -1 when every process after the call was already there before, for
        ' example when Word reused a running instance.
        wordProcessId = GetProcessDelta(beforeProcs, afterProcs)
        Util.messageData(MODULE_NAME, Util.nameValuePair("pid", wordProcessId.ToString))
        Util.messageData(MODULE_NAME, "environment", Util.nameValuePair("version", System.Environment.Version.ToString))
        Util.messageData(MODULE_NAME, Util.nameValuePair("version", oWord.Version))

        ' if we get here, everything is ok
        wordIsOpen = True
        documentIsOpen = False
        Util.messageDebug("New() exit")
    End Sub

    ''' <summary>
    ''' Returns the id of the first process in afterProcs whose id is absent from beforeProcs.
    ''' Example: before ids {100, 200}, after ids {100, 200, 300} gives 300; with two new processes
    ''' the one listed first in afterProcs wins; with none, -1.
    ''' </summary>
    Private Shared Function GetProcessDelta(beforeProcs() As Process, afterProcs() As Process) As Integer
        Dim result As Integer = -1
        For Each pAfter As Process In afterProcs
            result = pAfter.Id
            For Each pBefore As Process In beforeProcs
                If pAfter.Id = pBefore.Id Then
                    result = -1
                    Exit For
                End If
            Next
            If Not result = -1 Then
                Util.messageData("word.delta", Util.nameValuePair("pid", result))
                Return result
            End If
        Next
        Util.messageData("word.delta", Util.nameValuePair("pid", result))
        Return result
    End Function
#End Region

#Region "MANAGE DOCUMENT"

    Public Sub openDocument(ByVal name As String, ByVal password As String, ByVal ro As Boolean)
        Util.messageDebug("openDocument(" & name & ", pw=***) enter")

        ' optional parameters
        If debug Then
            ' debug overrides appVisible and screenUpdates and always shows Word with screen
            ' updating on.
            oWord.Visible = True
            oWord.ScreenUpdating = True
        Else
            oWord.Visible = appVisible
            oWord.ScreenUpdating = screenUpdates
        End If
        Util.messageDebug("  -> visibility=" + oWord.Visible.ToString + " screenUpdating=" + oWord.ScreenUpdating.ToString)

        ' Both settings belong to the whole application, so they are saved here and put back after
        ' the document has been opened.
        Dim savedAS As MsoAutomationSecurity = oWord.AutomationSecurity
        Dim savedFV As MsoFileValidationMode = oWord.FileValidation


        ' reset memorized undesired addition of image capture pages
        capturePageAdded = False

        ' Alerts are switched off before opening so that no message box stops automation.
        oWord.DisplayAlerts = WdAlertLevel.wdAlertsNone 'avoid any warnings

        ' set Word options avoid saving caus dialog
        oWord.Options.WarnBeforeSavingPrintingSendingMarkup = False 'no warning when saving doc with comments

        ' Turns off background repagination; markPages asks for a repagination itself when it
        ' needs current page numbers.
        oWord.Options.Pagination = False

        ' set Word options to prevent "Update Links" Dialog and "This document contains links to other files. Do you want print the content of linked files?"
        oWord.Options.UpdateLinksAtOpen = False

        ' controlling conversion. Here, prevents the pop-up dialog in case no converter is present
        oWord.Options.DoNotPromptForConvert = True

        ' no popup when importing the same image twice in a document
        oWord.Options.PictureWrapType = WdWrapTypeMerged.wdWrapMergeInline

        ' paste with keep source formatting
        oWord.Options.PasteSmartStyleBehavior = False

        ' no merging of lists when copying list (otherwise lists will sometimes not be exported fully)
        oWord.Options.PasteMergeLists = False

        ' keep source formatting when pasting
        oWord.Options.PasteFormatWithinDocument = WdPasteOptions.wdKeepSourceFormatting

        ' do not adjust the table upon paste
        oWord.Options.PasteAdjustTableFormatting = False

        ' IMPORTANT setting: prevent the "Confirm Formatting Option dialog" (options false dont work)
        oWord.Options.ConfirmConversions = False

        ' avoid unwanted list formatting conversion
        oWord.Options.AutoFormatApplyBulletedLists = False
        oWord.Options.AutoFormatApplyLists = False

        Util.messageDebug("  -> adjusting security settings")
        ' disable macros of the opened document without prompting
        ' (if not, we get trouble with e.g. evil.docm documents and DELETE macros which trigger popups asking
        ' whether to enable macros)
        oWord.AutomationSecurity = MsoAutomationSecurity.msoAutomationSecurityForceDisable 'avoid macro security popup dialogs
        ' File validation is skipped only for the open call below; both this and the macro setting
        ' are restored right after.
        oWord.FileValidation = MsoFileValidationMode.msoFileValidationSkip

        Util.messageDebug("  -> Word options set")
        ' An empty password selects the call without password arguments.
        If Not (password = "") Then
            ' open WORD with password
            Util.messageDebug("  -> opening WITH password")
            ' Positional arguments: ConfirmConversions False, ReadOnly ro, AddToRecentFiles False,
            ' the same password as open and write password for document and template, Revert True,
            ' OpenAndRepair True and NoEncodingDialog True.
            wordDocument = oWord.Documents.OpenNoRepairDialog(name, False, ro, False, password, password, True, password, password, , , , True, , True)
        Else
            ' open WORD without password
            Util.messageDebug("  -> opening WITHOUT password")
            wordDocument = oWord.Documents.OpenNoRepairDialog(name, False, ro, False _
                                                    , , , True, , , , , , True, , True _
                                                    )
        End If

        Util.messageDebug("  -> reverting security settings")
        oWord.AutomationSecurity = savedAS
        oWord.FileValidation = savedFV

        ' The window is put into print layout with drawings shown and hidden text hidden; later
        ' page queries, selections and pastes all run in this view.
        With wordDocument.ActiveWindow.View
            .ReadingLayout = False
            .Draft = False
            .Panning = False
            .ShowDrawings = True
            .ShowHiddenText = False
            .ShowHyphens = False
            .ShowPicturePlaceHolders = False
            .Type = WdViewType.wdPrintView
        End With

        With wordDocument
            ' Removing protection is tried first without a password and then with the given one;
            ' if both fail the document stays protected and the failure is only logged, so edits
            ' made by later commands may then throw.
            Try
                If (.ProtectionType <> WdProtectionType.wdNoProtection) Then
                    .Unprotect()
                    Util.messageInfo("editing restriction " & .ProtectionType.ToString & " successfully removed")
                End If
            Catch exc As Exception
                Util.messageInfo("cannot unptotect document without using a password, which is in protection state " & .ProtectionType.ToString & " (exc=" & exc.ToString & ")")
                Try
                    If (.ProtectionType <> WdProtectionType.wdNoProtection) Then
                        .Unprotect(password)
                        Util.messageInfo("editing restriction " & .ProtectionType.ToString & " successfully removed with password")
                    End If
                Catch exc2 As Exception
                    Util.messageInfo("cannot unptotect document with password, which is in protection state " & .ProtectionType.ToString & " (exc=" & exc2.ToString & ")")
                End Try
            End Try
        End With

        ' documentIsOpen follows whether a document object came back, and closeDocument relies on
        ' it to decide whether to call Close.
        If IsNothing(wordDocument) Then
            Util.messageError("word document " & name _
                        & " could not be opened in Word (wordDocument==null). Last DLL error: " _
                        & Err.LastDllError.ToString)
            documentIsOpen = False
        Else
            Util.messageDebug("word document " & name & " successfully opened. Full name=" & wordDocument.FullName)
            documentIsOpen = True
        End If

        Util.messageDebug("openDocument() exit")
    End Sub


    Public Sub installAddIn(ByVal name As String)
        Util.messageDebug("installAddIn(" & name & ") enter")

        ' The file is added to Word's AddIns collection; an exception goes to doIt's handler and
        ' counts as a failed command.
        oWord.AddIns.Add(name)

        Util.messageDebug("installAddIn() exit")
    End Sub

    ''' <summary>
    ''' Returns IL_SUCCESS or IL_ERROR03; format is passed straight to SaveAs as its file format
    ''' number.
    ''' </summary>
    Public Function saveDocumentAs(ByVal name As String, ByVal format As Integer) As Integer
        Util.messageDebug("saveDocumentAs(" & name & "," & format & ") enter")
        Try
            ' With no document, the SaveAs call below throws and the Catch also returns
            ' IL_ERROR03.
            If IsNothing(wordDocument) Then
                Util.messageError("no word document open for saving (wordDocument==null)!")
                saveDocumentAs = IL_ERROR03
            End If
            ' Positional arguments: file name, format, AddToRecentFiles False, EmbedTrueTypeFonts
            ' False and SaveNativePictureFormat False; the others keep Word's defaults.
            wordDocument.SaveAs(name, format, , , False, , , False, False)
            saveDocumentAs = IL_SUCCESS
        Catch e As Exception
            Util.messageError("error while writing document to '" & name & "' in format '" & format & "': " & e.ToString)
            saveDocumentAs = IL_ERROR03
        End Try
        Util.messageDebug("saveDocumentAs() exit")
    End Function

    Public Sub closeDocument()
        Util.messageDebug("closeDocument() enter")
        Try

            ' ensure clipboard is cleared
            OpenClipboard(IntPtr.Zero)
            ' The clipboard is emptied before closing because captures copy tables, shapes and
            ' pictures onto it; the open, empty, close order is required by the Win32 clipboard
            ' API.
            EmptyClipboard()
            CloseClipboard()

            ' The document closes without saving, so edits from earlier commands survive only if a
            ' saveas ran before this.
            If documentIsOpen Then wordDocument.Close(WdSaveOptions.wdDoNotSaveChanges) Else Util.messageDebug("word document was not open")

        Catch e As Exception
            Util.messageError("error while closing document")
        Finally
            ' Runs in Finally so that a failed Close still leaves the state as no open document.
            documentIsOpen = False
            wordDocument = Nothing
        End Try

        Util.messageDebug("closeDocument() exit")
    End Sub

    Public Sub quitWord()
        Util.messageDebug("quitWord() enter")
        Try
            If wordIsOpen Then
                ' ensure clipboard is cleared
                OpenClipboard(IntPtr.Zero)
                ' Same clipboard emptying as in closeDocument, done before Word quits.
                EmptyClipboard()
                CloseClipboard()

                ' note: the following sequence of command will, in oder, unloading the WordAddIn.dll and even remove the WordAddIn registration completely. This will happen in case Word is asking the user, upon executing the Quit or CloseDocuments() command, that the .normal.dotm template should be saved. If we explicitly switch to .Saved=True, the problem will not occur.
                oWord.NormalTemplate.Saved = True
                ' Quits without saving any open document.
                oWord.Quit(WdSaveOptions.wdDoNotSaveChanges)

                wordDocument = Nothing
                Util.messageDebug("word has quit")
            Else
                Util.messageDebug("word was not running")
            End If
        Catch e As Exception
            Util.messageError("error while quitting: " + e.ToString)
        Finally
            Try
                ' Releasing the COM reference and collecting garbage lets the Word process end; it
                ' sits in Finally so it also runs after a failed Quit, and oWord is Nothing
                ' afterwards in both outcomes.
                Marshal.ReleaseComObject(oWord)
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Catch e As Exception
                Util.messageError("error while releasing during quitting: " + e.ToString)
                oWord = Nothing
            End Try
            oWord = Nothing
        End Try
        Util.messageDebug("quitWord() exit")
    End Sub

#End Region

    ''' <summary>
    ''' Writes an XML file with one element per paragraph outside tables and one per top-level table
    ''' of the main text, and bookmarks each as ilgw_p_n or ilgw_table_n with numbering that starts
    ''' at 1 for each kind.
    ''' </summary>
    Public Sub objectInfo(ByVal fileName As String)
        Util.messageDebug("objectInfo(" & fileName & ") enter")


        ' The whole main-text range; its Paragraphs and Tables collections drive the two loops
        ' below.
        Dim all As Word.Range = wordDocument.Range()
        Dim utf8 As New UTF8Encoding
        Dim writer As New XmlTextWriter(fileName, utf8)


        Try
            writer.WriteStartDocument()
            writer.WriteStartElement("info")

            Dim cPara As Integer = 0

            For Each pObj As Word.Paragraph In all.Paragraphs
                ' only consider nontabled paragraphs
                If (pObj.Range.Tables.Count = 0) Then
                    cPara = cPara + 1
                    pObj.Range.Bookmarks.Add("ilgw_p_" & cPara)
                    ' The undo list is cleared after each added bookmark so it does not grow
                    ' across a long document.
                    wordDocument.UndoClear()

                    ' put cursor at end of current paragraph
                    Dim rangeObj As Word.Range = pObj.Range
                    ' Collapsing to the end makes the vertical position below refer to the point
                    ' after the paragraph's last character.
                    rangeObj.Collapse(WdCollapseDirection.wdCollapseEnd)

                    writer.WriteStartElement("p")
                    writer.WriteAttributeString("ilgw_p_", cPara)
                    ' Indexing a Range with a WdInformation value reads its Information property;
                    ' here the vertical position of that point relative to the top of its page.
                    writer.WriteAttributeString("v", rangeObj(WdInformation.wdVerticalPositionRelativeToPage))
                    ' The text attribute holds at most the first ten characters; for example
                    ' "Introduction" becomes "Introducti".
                    If (pObj.Range.Text.Length > 10) Then
                        writer.WriteAttributeString("text", pObj.Range.Text.Substring(0, 10))
                    Else
                        writer.WriteAttributeString("text", pObj.Range.Text)
                    End If
                    writer.WriteEndElement()
                End If


            Next pObj

            Dim cTable As Integer = 0
            For Each oTable As Word.Table In all.Tables
                cTable = cTable + 1
                oTable.Range.Bookmarks.Add("ilgw_table_" & cTable)
                wordDocument.UndoClear()
                writer.WriteStartElement("table")
                writer.WriteAttributeString("ilgw_table_", cTable)
                ' A table's position is read from its whole range, not from a collapsed end as for
                ' paragraphs.
                writer.WriteAttributeString("v", oTable.Range(WdInformation.wdVerticalPositionRelativeToPage))
                If (oTable.Range.Text.Length > 10) Then
                    writer.WriteAttributeString("text", oTable.Range.Text.Substring(0, 10))
                Else
                    writer.WriteAttributeString("text", oTable.Range.Text)

                End If

                writer.WriteEndElement()
            Next oTable

            writer.WriteEndElement()

        Catch excp As Exception
            ' Errors are only printed to the console; the Finally still closes the writer, so the
            ' file keeps whatever was written before the failure.
            Console.WriteLine("exception in objectinfo:" + excp.ToString)
        Finally
            writer.Close()
        End Try


        Util.messageDebug("objectInfo() exit")
    End Sub
    ''' <summary>
    ''' Like objectInfo but over every paragraph of the document, table paragraphs included, with
    ''' screen coordinates and the page number of each paragraph start and its full text.
    ''' </summary>
    Public Sub objectInfo1(ByVal fileName As String)
        Util.messageDebug("objectInfo(" & fileName & ") enter")


        Dim utf8 As New UTF8Encoding
        Dim writer As New XmlTextWriter(fileName, utf8)
        Dim cPara As Integer = 0
        Dim l, t, w, h As Integer

        Try
            writer.WriteStartDocument()
            writer.WriteStartElement("info")

            For Each pObj As Word.Paragraph In wordDocument.Paragraphs
                cPara = cPara + 1
                ' Numbering runs over all paragraphs here, so a ilgw_p_n name can point to a
                ' different paragraph than objectInfo's numbering does.
                pObj.Range.Bookmarks.Add("ilgw_p_" & cPara)
                wordDocument.UndoClear()

                writer.WriteStartElement("p")

                writer.WriteAttributeString("ilgw_p_", cPara)
                Dim rangeObj As Word.Range = pObj.Range
                Try
                    ' The paragraph start is scrolled into view before GetPoint, which reports the
                    ' on-screen rectangle of the range into l, t, w and h; only the top t is
                    ' written.
                    rangeObj.Collapse(WdCollapseDirection.wdCollapseStart)
                    oWord.ActiveWindow.ScrollIntoView(rangeObj)
                    oWord.ActiveWindow.GetPoint(l, t, w, h, rangeObj)
                    writer.WriteAttributeString("v", t)
                    writer.WriteAttributeString("page", rangeObj(WdInformation.wdActiveEndPageNumber))
                Catch excp As Exception
                    ' A failure for one paragraph is written as an Exception attribute and the
                    ' listing goes on with the next paragraph.
                    writer.WriteAttributeString("Exception", excp.ToString)
                End Try
                writer.WriteAttributeString("text", pObj.Range.Text)
                writer.WriteEndElement()
            Next pObj

            writer.WriteEndElement()

        Catch excp As Exception
            Console.WriteLine(cPara)
            Console.WriteLine("exception in objectinfo:" + excp.ToString)
        Finally
            writer.Close()
        End Try


        Util.messageDebug("objectInfo() exit")
    End Sub

#Region "ACCEPT ALL CHANGES"

    Public Sub acceptChanges()
        Util.messageDebug("acceptChanges() enter")
        ' Revisions are accepted only when there are any, so a document without tracked changes is
        ' left untouched.
        If wordDocument.Revisions.Count <> 0 Then
            Util.messageVerbose("... AcceptAll() enter")
            wordDocument.AcceptAllRevisions()
            Util.messageVerbose("... AcceptAll() exit")
        End If
        Util.messageDebug("acceptChanges() exit")
    End Sub

    ''' <summary>
    ''' change tracking property settings for the document 
    ''' </summary>
    Public Sub trackchanges(ByVal revisions As Boolean, ByVal moves As Boolean, ByVal formatting As Boolean)
        Util.messageDebug("trackchanges(" & revisions.ToString & "," & moves.ToString & "," & formatting.ToString & ") enter")
        ' Each of the three tracking switches is set to exactly the value passed, True or False.
        wordDocument.TrackRevisions = revisions
        wordDocument.TrackFormatting = formatting
        wordDocument.TrackMoves = moves
        Util.messageDebug("trackchanges() exit")
    End Sub

#End Region

#Region "TEXT OUTPUT TEXT, PLAINTEXT CONVERSION and FIELD UNLINKING"

    ''' <summary>
    ''' unlink field codes of the document
    ''' </summary>
    Public Sub unlinkFields(ByVal types As List(Of String))
        Util.messageDebug("unlinkFields(" & Util.listToString(types) & ") enter")
        ' Every story range the document reports (main text, notes, headers and so on) is searched
        ' for fields.
        For Each RangeObj As Word.Range In wordDocument.StoryRanges
            For Each FieldObj As Word.Field In RangeObj.Fields
                ' The selector is the enum name lowercased with the "wdfield" prefix removed, for
                ' example wdFieldNoteRef becomes "noteref", which is the name
                ' freezeFootnoteRefsAsText passes in.
                Dim selector As String = FieldObj.Type.ToString.ToLower
                If selector.StartsWith("wdfield") Then
                    selector = selector.Substring("wdfield".Length)
                End If
                Util.messageVerbose("examining field of type: " + FieldObj.Type.ToString + " (ilgw3 selector:" + selector + ")")
                ' An empty list matches every field; Unlink replaces a field with its current
                ' result as plain text.
                If (types.Count = 0) Or (types.Contains(selector)) Then
                    FieldObj.Unlink()
                End If
            Next
        Next
        Util.messageDebug("unlinkFields() exit")
    End Sub

    Public Sub unlinkSequenceFields()
        Util.messageDebug("unlinkSequenceFields() enter")
        For Each RangeObj As Word.Range In wordDocument.StoryRanges
            For Each FieldObj As Word.Field In RangeObj.Fields
                ' Only SEQ fields are unlinked, which freezes numbering such as figure and table
                ' captions at its current values.
                If (FieldObj.Type = WdFieldType.wdFieldSequence) Then
                    FieldObj.Unlink()
                End If
            Next
        Next
        Util.messageDebug("processFields() exit")
    End Sub
#Region "PAGINATION"
    Public Sub markPages(ByVal includeFirstPage As Boolean)
        Util.messageDebug("markPages(includeFirstPage=" & includeFirstPage.ToString & ") enter")
        ' delete existing markings
        For Each b As Word.Bookmark In wordDocument.Bookmarks
            ' Markers from an earlier run are removed first so that pages which have moved do not
            ' keep stale bookmarks.
            If (b.Name.StartsWith("ilgw_RENDERPAGEBRK_") Or b.Name.StartsWith("ilgw_markPages")) Then b.Delete()
        Next

        ' The cursor goes to the start of the document, where the ilgw_markPages_start bookmark is
        ' set at the collapsed selection.
        wordDocument.ActiveWindow.Selection.HomeKey(Unit:=WdUnits.wdStory, Extend:=WdMovementType.wdMove)
        ' select pagebreak for page cut
        wordDocument.Bookmarks.Add("ilgw_markPages_start")
        ' Repaginating before reading page numbers makes the last page number below match the
        ' current layout.
        wordDocument.Repaginate()
        ' With the cursor at the end of the story, the page number of the selection's active end
        ' is the number of the last page.
        wordDocument.ActiveWindow.Selection.EndKey(Unit:=WdUnits.wdStory, Extend:=WdMovementType.wdMove)

        Dim rangeObj As Word.Range = wordDocument.Range
        rangeObj.WholeStory()

        Dim firstPage As Integer = 1
        Dim pageCountMax As Integer = CInt(wordDocument.ActiveWindow.Selection(WdInformation.wdActiveEndPageNumber))
        ' Without the first page the loop starts at page 2; for a five-page document the bookmarks
        ' are then ilgw_RENDERPAGEBRK_2 to ilgw_RENDERPAGEBRK_5.
        If (includeFirstPage) Then
            firstPage = 1
        Else
            firstPage = 2
        End If
        Util.messageDebug("firstPage=" & firstPage.ToString & ", lastPage=" & pageCountMax.ToString)

        Dim pageNum As Integer

        For pageNum = firstPage To pageCountMax
            ' GoTo with wdGoToFirst and a Count moves the insertion point to the start of page
            ' pageNum, so each bookmark marks where that page begins; processSingleTable looks for
            ' these names inside table cells to decide where to split a table.
            wordDocument.ActiveWindow.Selection.GoTo(What:=WdGoToItem.wdGoToPage, Which:=WdGoToDirection.wdGoToFirst, Count:=pageNum)
            wordDocument.Bookmarks.Add("ilgw_RENDERPAGEBRK_" & pageNum)
        Next
        wordDocument.ActiveWindow.Selection.HomeKey(Unit:=WdUnits.wdStory, Extend:=WdMovementType.wdMove)
        ' A final bookmark at the document start records that marking has run to the end.
        wordDocument.Bookmarks.Add("ilgw_markPages_ok")


        Util.messageDebug("markPages() exit")
    End Sub
#End Region

#End Region

#Region "CAPTURING MAIN"


    ''' <summary>
    ''' Processes one range in a fixed order: tables, floating shapes, inline shapes, equations. The
    ''' counter passes through each step so indices stay unique across object kinds, and the new
    ''' counter is returned.
    ''' </summary>
    Public Function processAllObjectsInRange(myrange As Word.Range, _
                                             types As List(Of String), _
                                             counter As Integer, _
                                             format As String, _
                                             externalpath As String, _
                                             action As String, _
                                             skippedTableStyles As List(Of String), _
                                             recurseIntoTables As Boolean, _
                                             nameSource As String, _
                                             within As String _
                                             ) As Object
        Util.messageDebug("processAllObjectsInRange() enter")

        With Me

            ' The table step also runs when recursion is asked for without "table" in types, so
            ' objects inside table cells are still reached while the tables themselves are not
            ' captured.
            If (recurseIntoTables Or types.Contains("table")) Then
                counter = .processAllTablesInRange(myrange, types, counter, format, externalpath, action, skippedTableStyles, recurseIntoTables, nameSource, within)
            End If

            If (types.Contains("shape")) Then
                counter = .processAllShapesInRange(myrange, counter, format, externalpath, action, nameSource, within)
            End If
            If (types.Contains("inlineshape")) Then
                counter = .processAllInlineShapesInRange(myrange, counter, format, externalpath, action, nameSource)
            End If

            If (types.Contains("omath")) Then
                counter = .processAllOmathsInRange(myrange, counter, format, externalpath, action, nameSource)
            End If
            processAllObjectsInRange = counter
        End With

        Util.messageDebug("processAllObjectsInRange() exit")
    End Function

    ''' <summary>
    ''' Handles one table: decides from its style whether to skip or recurse, visits its cells and
    ''' nested tables, then tags or captures it whole or in page-sized chunks. Returns the next free
    ''' index.
    ''' </summary>
    Public Function processSingleTable(ByRef mytable As Word.Table, _
                                          types As List(Of String), _
                                          index As Integer, _
                                          format As String, _
                                          externalpath As String, _
                                          action As String, _
                                          skippedTableStyles As List(Of String), _
                                          recurseIntoTables As Boolean, _
                                          nameSource As String, _
                                          within As String _
                                          ) As Integer
        Util.messageDebug("processSingleTable() enter")
        With Me
            Dim s As Word.Style = mytable.Style
            Dim tableText As String = mytable.Range.Text
            ' A short excerpt of at most 20 characters for log lines only.
            tableText = tableText.Substring(0, Math.Min(20, tableText.Length))

            Util.messageDebug("  - process one table: style=" + s.NameLocal + "/type=" + s.Type.ToString + "/desc=" + s.Description + " - start")

            ' Determine whether table should be skipped, by table style
            Dim skipRecurse As Boolean = False
            ' When "table" is not among the types the table is reached only for recursion and is
            ' never captured.
            Dim skipTable As Boolean = Not types.Contains("table")

            If Not skipTable Then
                For Each tableStyle As String In skippedTableStyles
                    ' A leading "!" is stripped before the entry is compared with the style's
                    ' local name; a matching "!" entry also keeps the table's cells unvisited.
                    Dim noRecurse As Boolean = tableStyle.StartsWith("!")
                    If noRecurse Then
                        tableStyle = tableStyle.Substring(1)
                    End If

                    ' Example: with skippedTableStyles {"!Grid"} a table in style Grid is neither
                    ' captured nor entered; with {"Grid"} it is not captured but its cells are
                    ' still searched for other objects.
                    If (s.NameLocal = tableStyle) Then
                        skipTable = True
                        skipRecurse = noRecurse
                        Util.messageDebug("  - skipping table with style " + tableStyle + " (" + tableText + ")")
                        Exit For
                    End If
                Next
            End If

            ' Recurse through table
            If (Not skipRecurse) And (recurseIntoTables Or skipTable) Then
                ' Cells are entered when recursion is asked for or when the table itself is
                ' skipped, unless a "!" style entry forbids it.
                Util.messageDebug("    descending into cells recursively")

                ' copy types set to avoid processing within cells
                Dim cellTypes = New List(Of String)(types.ToArray)
                ' Cells are processed without "table" and with recursion off, so
                ' processAllObjectsInRange does not re-enter tables found inside a cell; the
                ' nested-table loop below takes care of those.
                cellTypes.Remove("table")

                For Each tCell As Word.Cell In mytable.Range.Cells
                    Util.messageVerbose("  # recursing into cell: types=" + Util.listToString(cellTypes) + " skippedTableStyles=" + Util.listToString(skippedTableStyles) + " recurseIntoTables=" + False.ToString)
                    index = .processAllObjectsInRange(tCell.Range, cellTypes, index, format, externalpath, action, skippedTableStyles, False, nameSource, within)
                    Util.messageVerbose("  # RETURN from recursing into cell")
                Next

                ' copy types set to avoid processing within nested tables
                Dim tableTypes = New List(Of String)
                ' Nested tables get at most "table" as their types, so their own cell pass finds
                ' no other kind of object to process.
                If types.Contains("table") Then tableTypes.Add("table")

                For Each nestedTable As Word.Table In mytable.Tables
                    Util.messageVerbose("  # recursing into nesting tables: types=" + Util.listToString(tableTypes) + " skippedTableStyles=" + Util.listToString(skippedTableStyles) + " recurseIntoTables=" + recurseIntoTables.ToString)
                    index = processSingleTable(nestedTable, tableTypes, index, format, externalpath, action, skippedTableStyles, recurseIntoTables, nameSource, within)
                    Util.messageVerbose("  # RETURN from recursing into nesting tables")
                Next
            End If

            ' End try capturing the table in case a skippedTableStyle=Table is encountered
            If skipTable Then
                ' A skipped table returns the index unchanged, so it uses up no number in the tag
                ' names.
                processSingleTable = index
                Exit Function
            End If

            ' tag the object for follow-up processing	


            ' determine tag name	
            Dim tagName As String = Nothing

            If (action = TAG_ACTION) Then
                ' The tag pass always uses generated names, whatever nameSource says; the capture
                ' pass with "tag" or "tag-only" then finds these bookmarks again.
                tagName = .calculateCaptureTag("generate", C_TABLE, index, mytable)
                mytable.Range.Bookmarks.Add(tagName)
            ElseIf (action = CAPTURE_ACTION) Then
                tagName = .calculateCaptureTag(nameSource, C_TABLE, index, mytable)
                ' Under "tag-only" a table without a matching bookmark is left out, and the index
                ' is not advanced for it.
                If IsNothing(tagName) Then
                    processSingleTable = index
                    Exit Function
                End If

                'If having tables start at the left page margin is a target, here is how to do it
                Dim al As WdRowAlignment = mytable.Rows.Alignment
                ' Rows alignment, left indent, preferred width type and text wrapping are saved
                ' here and written back after the capture.
                Dim lindent As Single = mytable.Rows.LeftIndent
                Dim ptw As WdPreferredWidthType = mytable.PreferredWidthType
                Dim rws As Integer = mytable.Rows.WrapAroundText

                ' The table is pulled to the left margin, unwrapped and given fixed point widths
                ' while it is captured.
                mytable.Rows.HorizontalPosition = 0
                mytable.Rows.VerticalPosition = 0
                mytable.Rows.Alignment = WdRowAlignment.wdAlignRowLeft
                mytable.Rows.WrapAroundText = 0
                mytable.Rows.LeftIndent = 0
                ' wdUndefined is what Word returns when the rows have differing indents;
                ' SetLeftIndent is used only when they share one value.
                If Not lindent = WdConstants.wdUndefined Then
                    mytable.Rows.SetLeftIndent(0, WdRulerStyle.wdAdjustNone)
                End If
                mytable.AllowAutoFit = False
                mytable.PreferredWidthType = WdPreferredWidthType.wdPreferredWidthPoints

                Dim tableWidth As Single = 0
                ' Sized Rows.Count + 1 because RowIndex starts at 1; slot 0 stays unused.
                Dim rowsWidth(mytable.Rows.Count) As Single
                Dim c As Word.Cell
                For Each c In mytable.Range.Cells
                    ' Every tenth row logs a keep-alive line at its first cell, since walking a
                    ' long table takes a while.
                    If (c.RowIndex Mod 10 = 0) And c.ColumnIndex = 1 Then
                        Util.messageInfo("...keep alive: table width calculation, now at row " & c.RowIndex.ToString)
                    End If
                    Dim rowIndex As Integer = c.RowIndex
                    Dim cellWidth As Single = c.Width
                    Dim cellPW As Single = c.PreferredWidth
                    Dim cellPWT As WdPreferredWidthType = c.PreferredWidthType
                    ' A row's width is the sum of its cell widths plus left and right padding; a
                    ' cell without a defined width counts its preferred width only when that is
                    ' given in points. Example: cells of 100 and 150 points with 5 points padding
                    ' per side give 270 points; tableWidth keeps the widest row.
                    If Not cellWidth = WdConstants.wdUndefined Then
                        rowsWidth(rowIndex) = rowsWidth(rowIndex) + cellWidth + c.LeftPadding + c.RightPadding
                    Else
                        If cellPWT = WdPreferredWidthType.wdPreferredWidthPoints And Not cellPW = WdConstants.wdUndefined Then
                            rowsWidth(rowIndex) = rowsWidth(rowIndex) + cellPW + c.LeftPadding + c.RightPadding
                        End If
                    End If
                    tableWidth = Math.Max(tableWidth, rowsWidth(rowIndex))
                Next
                Util.messageVerbose("final tableWidth =" & tableWidth.ToString)


                ' run the algorithm
                Dim pageBreakCount = 1
                Dim chunkingUsed = False
                ' chunkingEnforced is fixed at True here, so the bookmark check below always runs.
                Dim chunkingEnforced = True

                ' version 2 of algorithm (may contain lacunae (holes)
                If chunkingEnforced Then
                    ' detect whether chunking is needed or not
                    chunkingUsed = True
                    ' chunkingUsed stays True, meaning the table is captured whole, unless an
                    ' ilgw_RENDERPAGEBRK bookmark from markPages lies in the table's range; then
                    ' the Else branch splits it into page chunks.
                    For Each bookmark As Word.Bookmark In mytable.Range.Bookmarks
                        If bookmark.Name.StartsWith("ilgw_RENDERPAGEBRK") Then
                            chunkingUsed = False
                            Exit For
                        End If
                    Next
                End If
                If chunkingUsed Then
                    ' the table could be cropped, 
                    'but we do not do it because we simply want a faithful representation
                    Util.messageDebug("  determined: table starting with '" + tableText + "...' can be captured optimized (action=" + action + ")")

                    ' The table is selected and copied so that both the selection and the
                    ' clipboard hold it for captureSelection; with pageBreakCount 1 the file name
                    ' gets the suffix p1.
                    mytable.Select()
                    wordDocument.ActiveWindow.Selection.Copy()


                    Dim DUMMYWIDTH As Single = 0
                    ' tableWidth is passed positive, and in the copy-paste capture path the pasted
                    ' picture is cropped to it.
                    captureSelection(C_TABLE, "msoCTrueScaling", tagName, index, pageBreakCount, tableWidth, DUMMYWIDTH, format, externalpath)
                    wordDocument.ActiveWindow.Selection.Collapse(WdCollapseDirection.wdCollapseStart)


                    ' restore old view
                    If Not lindent = WdConstants.wdUndefined Then
                        mytable.Rows.LeftIndent = lindent
                    End If
                    If Not rws = WdConstants.wdUndefined Then
                        mytable.Rows.WrapAroundText = rws
                    End If
                    If Not al = WdConstants.wdUndefined Then
                        mytable.Rows.Alignment = al
                    End If
                    If Not ptw = WdConstants.wdUndefined Then
                        mytable.PreferredWidthType = ptw
                    End If

                    Util.messageDebug("captureAllTablesInRange() process one table (optimized) - end")
                Else
                    Util.messageDebug("  determined: table starting with '" + tableText + "...' must be captured in chunks")

                    Dim DUMMYWIDTH As Single = 0

                    ' Flag whether a pagebreak/bookmark occurs in this row. 
                    '
                    ' See here: http://www.vbaexpress.com/forum/showthread.php?10689-Test-if-two-bookmarks-are-the-same-or-have-same-end-range
                    ' http://www.vbaexpress.com/kb/getarticle.php?kb_id=402
                    ' http://msdn.microsoft.com/en-us/library/microsoft.office.interop.word.rangeclass_members%28v=office.11%29.aspx
                    Dim RowsBreakArr(mytable.Range.Rows.Count) As Boolean
                    For a = 1 To mytable.Range.Rows.Count
                        RowsBreakArr(a) = False
                    Next
                    For Each mycel As Word.Cell In mytable.Range.Cells
                        If (mycel.RowIndex Mod 10 = 0) And mycel.ColumnIndex = 1 Then
                            Util.messageInfo("...keep alive: pagebreak info collection, now at row " & mycel.RowIndex.ToString)
                        End If

                        For Each bookmark As Word.Bookmark In mycel.Range.Bookmarks
                            If bookmark.Name.StartsWith("ilgw_RENDERPAGEBRK") Then
                                ' if we are in a first-row
                                If mycel.RowIndex = 1 Then
                                    If mycel.ColumnIndex = 1 Then
                                        ' only consider bookmarks that exist well in the first row
                                        Dim rng As Word.Range = mycel.Range
                                        rng.SetRange(mycel.Range.Start, bookmark.End)
                                        If Not rng.Text = Nothing Then
                                            RowsBreakArr(mycel.RowIndex) = True
                                        Else
                                            ' ignore bookmarks that are placed at the beginning of the 
                                            '   right cell, or anywhere further  to the right
                                        End If
                                    End If
                                Else
                                    ' In any other row any cell holding such a bookmark marks its
                                    ' whole row.
                                    RowsBreakArr(mycel.RowIndex) = True
                                End If
                                Exit For 'no need to look for another pagebreak in the same cell
                            End If
                        Next
                    Next

                    ' startRowIndex scans the rows, endRowIndex is the first row of the chunk not
                    ' yet captured, and pagebreakOccuredBefore is True once rows have been passed
                    ' since the last capture.
                    Dim startRowIndex As Integer = 1
                    Dim endRowIndex As Integer = 1
                    Dim pagebreakOccuredBefore As Boolean = False

                    ' Version 2 of algorith (finalized 14.05.2014)
                    Do
                        ' Example: five rows with a break bookmark in row 4. Rows 1 to 3 are
                        ' passed; at row 4 rows 1..3 are captured as p1; row 5 is the last row, so
                        ' rows 4..5 are captured as p2. This first branch is reached only after a
                        ' break in the last row, and then captures the rows from endRowIndex to
                        ' the end.
                        If (startRowIndex > mytable.Range.Rows.Count) Then
                            ' Copy rest of table from start row to end
                            ' if there are some rows left
                            If pagebreakOccuredBefore Then
                                .selectAndCopyRows(mytable, endRowIndex, mytable.Range.Rows.Count)
                                .captureSelection(C_TABLE, "msoCTrueScaling", tagName, index, pageBreakCount, tableWidth, DUMMYWIDTH, format, externalpath)
                                pageBreakCount += 1
                            End If
                            Exit Do
                        ElseIf RowsBreakArr(startRowIndex) Then
                            ' CASE S1 start row contains a pagebreak
                            If pagebreakOccuredBefore = False Then
                                ' A S1.1 copy start row and increment
                                .selectAndCopyRows(mytable, startRowIndex, startRowIndex)
                                ' A break with no rows pending captures the start row on its own;
                                ' for example a break in row 1 yields row 1 alone as p1.
                                startRowIndex += 1
                                endRowIndex = startRowIndex
                                pagebreakOccuredBefore = False
                            Else
                                ' A S1.2 copy rows from last pagebreak until start row - 1 (so that pagebreaking row goes into next table page)
                                .selectAndCopyRows(mytable, endRowIndex, startRowIndex - 1)
                                endRowIndex = startRowIndex
                                startRowIndex += 1
                                pagebreakOccuredBefore = True
                            End If
                            .captureSelection(C_TABLE, "msoCTrueScaling", tagName, index, pageBreakCount, tableWidth, DUMMYWIDTH, format, externalpath)
                            pageBreakCount += 1
                        ElseIf (startRowIndex = mytable.Range.Rows.Count) Then
                            .selectAndCopyRows(mytable, endRowIndex, startRowIndex)
                            .captureSelection(C_TABLE, "msoCTrueScaling", tagName, index, pageBreakCount, tableWidth, DUMMYWIDTH, format, externalpath)
                            Exit Do

                        Else
                            ' CASE S2 start row does not start a pagebreak
                            startRowIndex += 1
                            pagebreakOccuredBefore = True
                        End If
                    Loop While True

                    ' restore old view
                    If Not lindent = WdConstants.wdUndefined Then
                        mytable.Rows.LeftIndent = lindent
                    End If
                    If Not rws = WdConstants.wdUndefined Then
                        mytable.Rows.WrapAroundText = rws
                    End If
                    If Not al = WdConstants.wdUndefined Then
                        mytable.Rows.Alignment = al
                    End If
                    If Not ptw = WdConstants.wdUndefined Then
                        mytable.PreferredWidthType = ptw
                    End If

                    'set selection to start of table, to not export this cell content within parent's inheriting cells
                    wordDocument.ActiveWindow.Selection.Collapse(WdCollapseDirection.wdCollapseStart)
                    Util.messageDebug("captureAllTablesInRange() process one table - end")

                End If


                ' Remove tag again?
                If deleteCaptureTagAfterCapturing Then
                    ' Only capture runs delete the tag; bookmarks set by a tag pass stay until
                    ' such a capture.
                    .removeCapturingBookmark(tagName)
                End If

            End If

            ' Runs in both passes; the tag name becomes the base of the .alttext file name.
            If exportAltText Then
                .exportAltTextForObject(externalpath, tagName, mytable)
            End If

            ' advance to next object
            index += 1

            ' The index is advanced only for tables that were not skipped.
            processSingleTable = index

            Util.messageDebug("processSingleTable() exit")
        End With
    End Function

    Public Function processAllTablesInRange(myrange As Word.Range, _
                                            types As List(Of String), _
                                            index As Integer, _
                                            format As String, _
                                            externalpath As String, _
                                            action As String, _
                                            skippedTableStyles As List(Of String), _
                                            recurseIntoTables As Boolean, _
                                            nameSource As String, _
                                            within As String _
                                            ) As Integer
        Util.messageDebug("processAllTablesInRange() enter")
        With Me
            ' Each table in the range's Tables collection goes through processSingleTable, which
            ' itself walks mytable.Tables for nested tables.
            For Each mytable As Word.Table In myrange.Tables
                index = processSingleTable(mytable, types, index, format, externalpath, action, skippedTableStyles, recurseIntoTables, nameSource, within)
            Next
        End With

        processAllTablesInRange = index

        Util.messageDebug("processAllTablesInRange() exit")
    End Function


    ''' <summary>
    ''' Tags or captures every equation of the range in turn and returns the advanced counter.
    ''' </summary>
    Public Function processAllOmathsInRange(myrange As Word.Range, _
                                            counter As Integer, _
                                            format As String, _
                                            externalpath As String, _
                                            action As String, _
                                            nameSource As String _
                                            ) As Object
        Util.messageDebug("processAllOmathsInRange() enter")

        Dim tagName As String = Nothing

        With Me
            For Each oOmath As Word.OMath In myrange.OMaths
                ' tag the object for follow-up processing
                If (action = TAG_ACTION) Then
                    tagName = .calculateCaptureTag("generate", C_OMATH, counter, oOmath)
                    oOmath.Range.Bookmarks.Add(tagName)
                ElseIf (action = CAPTURE_ACTION) Then
                    tagName = .calculateCaptureTag(nameSource, C_OMATH, counter, oOmath)
                    If IsNothing(tagName) Then
                        ' Under "tag-only" an equation without its bookmark is skipped, and
                        ' Continue For also skips the counter increment.
                        Continue For
                    End If

                    oOmath.Range.Select()
                    ' subIndex -1 leaves the "p" part out of the file name, and width 0 means a
                    ' pasted copy is cropped to zero width before any correction.
                    .captureSelection(C_OMATH, "", tagName, counter, -1, 0, 0, format, externalpath)

                    ' Remove tag again?
                    If deleteCaptureTagAfterCapturing Then
                        .removeCapturingBookmark(tagName)
                    End If
                End If

                If exportAltText Then
                    ' exportAltTextForObject has no case for equations, so for them no file is
                    ' written.
                    .exportAltTextForObject(externalpath, tagName, oOmath)
                End If

                ' advance to next object
                counter += 1
            Next oOmath

            processAllOmathsInRange = counter
        End With

        Util.messageDebug("processAllOmathsInRange() exit")
    End Function

    ''' <summary>
    ''' Tags or captures every inline shape of the range and returns the advanced counter.
    ''' </summary>
    Public Function processAllInlineShapesInRange(myrange As Word.Range, _
                                                  counter As Integer, _
                                                  format As String, _
                                                  externalpath As String, _
                                                  action As String, _
                                                  nameSource As String _
                                                  ) As Object
        Util.messageDebug("processAllInlineShapesInRange() enter")

        Dim tagName As String = Nothing

        With Me
            For Each pInlineShape As Word.InlineShape In myrange.InlineShapes
                ' tag the object for follow-up processing
                If (action = TAG_ACTION) Then
                    tagName = .calculateCaptureTag("generate", C_INLINESHAPE, counter, pInlineShape)
                    pInlineShape.Range.Bookmarks.Add(tagName)
                ElseIf (action = CAPTURE_ACTION) Then
                    tagName = .calculateCaptureTag(nameSource, C_INLINESHAPE, counter, pInlineShape)
                    If IsNothing(tagName) Then
                        Continue For
                    End If

                    ' The shape is selected because captureSelection works on the current
                    ' selection.
                    pInlineShape.Select()	'necessary to get control over the selected image, when interplaying with implicit clipboard order of objects

                    ' obtain crop of image
                    Dim cropRight As Single = 0
                    ' PictureFormat can throw for inline shapes that are not pictures; the crop
                    ' then counts as 0.
                    Try
                        cropRight = pInlineShape.PictureFormat.CropRight
                    Catch excp As Exception
                        cropRight = 0
                    End Try

                    ' The width is passed negative; captureSelection turns it positive before
                    ' cropping in its copy-paste path.
                    .captureSelection(C_INLINESHAPE, "", tagName, counter, -1, -pInlineShape.Width, cropRight, format, externalpath)

                    ' Remove tag again?
                    If deleteCaptureTagAfterCapturing Then
                        .removeCapturingBookmark(tagName)
                    End If
                End If

                If exportAltText Then
                    .exportAltTextForObject(externalpath, tagName, pInlineShape)
                End If

                ' advance to next object
                counter += 1
            Next pInlineShape

            processAllInlineShapesInRange = counter
        End With

        Util.messageDebug("processAllInlineShapesInRange() exit")
    End Function

    ''' <summary>
    ''' Walks the parts named in within (lowercase; none means all) for the objects named in types
    ''' (lowercase; none means all) in the order that
    ''' Capturing.captureAllObjects walks them, and hands each part's range to
    ''' processAllObjectsInRange. The counter starts at 0 and goes on from part to part, so the tag
    ''' pass and the capture pass give an object the same generated name.
    ''' </summary>
    Public Sub processAllParts(types As List(Of String), _
                               within As List(Of String), _
                               format As String, _
                               externalpath As String, _
                               action As String, _
                               skippedTableStyles As List(Of String), _
                               recurseIntoTables As Boolean, _
                               nameSource As String)
        Util.messageDebug("processAllParts(types " & Util.listToString(types) & ", within " & Util.listToString(within) & ", action " & action & ") enter")

        ' An empty types list means all four object kinds.
        If (types.Count = 0) Then
            types = New List(Of String) From {"table", "shape", "inlineshape", "omath"}
        End If
        ' An empty within list means all seven parts, in the order the blocks below visit them.
        If (within.Count = 0) Then
            within = New List(Of String) From {"body", "textbox", "footnote", "endnote", "header", "footer", "comment"}
        End If

        ' Numbering starts at 0 for each tag or capture command, so running the same command again
        ' yields the same generated names.
        capturedObjectId = 0

        If (within.Contains("body")) Then
            Dim myrange As Word.Range = wordDocument.Range()
            ' WholeStory widens the range to the full main text.
            myrange.WholeStory()
            capturedObjectId = processAllObjectsInRange(myrange, types, capturedObjectId, format, externalpath, action, skippedTableStyles, recurseIntoTables, nameSource, C_BODY)
        End If

        If (within.Contains("textbox")) Then
            For Each myshape As Word.Shape In wordDocument.Shapes
                ' Only text boxes among the floating shapes are entered, through their text frame
                ' ranges.
                If (myshape.Type = MsoShapeType.msoTextBox) Then
                    capturedObjectId = processAllObjectsInRange(myshape.TextFrame.TextRange, types, capturedObjectId, format, externalpath, action, skippedTableStyles, recurseIntoTables, nameSource, C_TEXTBOX)
                End If
            Next
        End If

        If (within.Contains("footnote")) Then
            For Each mynote As Word.Footnote In wordDocument.Footnotes
                capturedObjectId = processAllObjectsInRange(mynote.Range, types, capturedObjectId, format, externalpath, action, skippedTableStyles, recurseIntoTables, nameSource, C_FOOTNOTE)
            Next
        End If

        If (within.Contains("endnote")) Then
            For Each mynote As Word.Endnote In wordDocument.Endnotes
                capturedObjectId = processAllObjectsInRange(mynote.Range, types, capturedObjectId, format, externalpath, action, skippedTableStyles, recurseIntoTables, nameSource, C_ENDNOTE)
            Next
        End If

        If (within.Contains("header")) Then
            For Each mysection As Word.Section In wordDocument.Sections
                ' Every header of every section is visited, not just the primary one.
                For Each myheader As Word.HeaderFooter In mysection.Headers
                    capturedObjectId = processAllObjectsInRange(myheader.Range, types, capturedObjectId, format, externalpath, action, skippedTableStyles, recurseIntoTables, nameSource, C_HEADER)
                Next
            Next
        End If

        If (within.Contains("footer")) Then
            For Each mysection As Word.Section In wordDocument.Sections
                For Each myfooter As Word.HeaderFooter In mysection.Footers
                    capturedObjectId = processAllObjectsInRange(myfooter.Range, types, capturedObjectId, format, externalpath, action, skippedTableStyles, recurseIntoTables, nameSource, C_FOOTER)
                Next
            Next
        End If

        If (within.Contains("comment")) Then
            If (wordDocument.Comments.Count > 0) Then
                ' The comments pane is opened before the comments are walked, and only when the
                ' document has comments.
                oWord.ActiveWindow.View.SplitSpecial = WdSpecialPane.wdPaneComments
                For Each mycomment As Word.Comment In wordDocument.Comments
                    capturedObjectId = processAllObjectsInRange(mycomment.Range, types, capturedObjectId, format, externalpath, action, skippedTableStyles, recurseIntoTables, nameSource, C_COMMENT)
                Next
            End If
        End If

        Util.messageDebug("processAllParts() exit")
    End Sub

    ''' <summary>
    ''' Floating shapes have no text range of their own: the tag bookmark is put at the shape's
    ''' selection, where findCapturingBookmarkForObject looks for it, and capture selects the shape.
    ''' </summary>
    Public Function processAllShapesInRange(myrange As Word.Range, _
                                            counter As Integer, _
                                            format As String, _
                                            externalpath As String, _
                                            action As String, _
                                            nameSource As String, _
                                            within As String _
                                            ) As Object
        Util.messageDebug("processAllShapesInRange(within " & within & ") enter")

        Dim tagName As String = Nothing

        With Me
            ' ShapeRange holds the floating shapes whose anchors lie in the range.
            For Each pShape As Word.Shape In myrange.ShapeRange
                ' tag the object for follow-up processing
                If (action = TAG_ACTION) Then
                    tagName = .calculateCaptureTag("generate", C_SHAPE, counter, pShape)
                    ' The tag goes on the range the selection covers after selecting the shape,
                    ' which is where findCapturingBookmarkForObject searches first.
                    pShape.Select()
                    wordDocument.ActiveWindow.Selection.Range.Bookmarks.Add(tagName)
                ElseIf (action = CAPTURE_ACTION) Then
                    tagName = .calculateCaptureTag(nameSource, C_SHAPE, counter, pShape)
                    If IsNothing(tagName) Then
                        Continue For
                    End If

                    pShape.Select()
                    ' Width is passed negative as for inline shapes, with no crop value.
                    .captureSelection(C_SHAPE, "", tagName, counter, -1, -pShape.Width, 0, format, externalpath)

                    ' Remove tag again?
                    If deleteCaptureTagAfterCapturing Then
                        .removeCapturingBookmark(tagName)
                    End If
                End If

                If exportAltText Then
                    .exportAltTextForObject(externalpath, tagName, pShape)
                End If

                ' advance to next object
                counter += 1
            Next pShape

            processAllShapesInRange = counter
        End With

        Util.messageDebug("processAllShapesInRange() exit")
    End Function
#End Region

#Region "CAPTURING HELPER"

    ''' <summary>
    ''' Deletes the capture bookmark tagName where the document has it.
    ''' </summary>
    Public Sub removeCapturingBookmark(ByVal tagName As String)
        ' Checking with Exists first makes a missing bookmark a no-op instead of an error.
        If wordDocument.Bookmarks.Exists(tagName) Then
            wordDocument.Bookmarks(tagName).Delete()
        End If
    End Sub

    ''' <summary>
    ''' Selects rows startRow through endRow of oTable and copies them to the clipboard; it returns
    ''' True in every case.
    ''' </summary>
    Public Function selectAndCopyRows(ByVal oTable As Word.Table, _
                                      ByVal startRow As Integer, _
                                      ByVal endRow As Integer _
                                      ) As Boolean
        Util.messageDebug("copyRows(" & startRow.ToString & ".." & endRow.ToString & ") enter")

        Dim oCells As Word.Cells
        Dim oCell As Word.Cell

        ' reset the range to the existing selection point
        wordDocument.ActiveWindow.Selection.Collapse()

        ' Step 1
        ' -----------------------------------
        ' Initialize the cells collection with the table's row/cells
        ' -----------------------------------
        ' initialize the cells collection for the table using the new range

        oCells = oTable.Range.Cells

        ' Step 2
        ' -----------------------------------
        ' Initialize the table properties
        ' -----------------------------------
        ' reset the flags to check for various exit conditions
        Dim CheckStopFound = False

        ' Step 3
        ' -----------------------------------
        ' Loop through the cells collection and select the start row
        ' -----------------------------------

        ' loop through each of the cells
        For Each oCell In oCells

            ' *******************************************
            ' (3a) Check to see if the START condition has been met
            ' *******************************************

            If (Not CheckStopFound And (oCell.RowIndex = startRow)) Then

                ' The first cell of startRow is selected and then extended by one row unit, which
                ' widens the selection to the whole row.
                wordDocument.ActiveWindow.Selection.Start = oCell.Range.Start
                wordDocument.ActiveWindow.Selection.End = oCell.Range.End
                wordDocument.ActiveWindow.Selection.MoveEnd(Word.WdUnits.wdRow)

                ' set the flags as appropiate
                CheckStopFound = True
                Exit For

            End If

        Next

        ' For example rows 3..5: row 3 is selected above and the end moves down two more rows
        ' here; for a single row nothing more happens.
        If endRow - startRow > 0 Then
            wordDocument.ActiveWindow.Selection.MoveEnd(Unit:=WdUnits.wdRow, Count:=endRow - startRow)
        End If

        ' do the copy
        wordDocument.ActiveWindow.Selection.Copy()

        selectAndCopyRows = True

        Util.messageDebug("copyRows() exit")
    End Function

    ''' <summary>
    ''' Exports the current selection under capturefileBaseName and returns whether the export
    ''' worked. The file name gets "p" and subIndex when subIndex is 0 or more, then "_x1" or "_x2";
    ''' for example tag ilgw_CAPTURE_TABLE_3 with subIndex 2 and no copy-paste gives
    ''' ilgw_CAPTURE_TABLE_3p2_x1.
    ''' </summary>
    Public Function captureSelection(context As String, _
                                    controlString As String, _
                                    capturefileBaseName As String, _
                                    index As Integer, _
                                    subIndex As Integer, _
                                    width As Single, _
                                    cropRight As Single, _
                                    format As String, _
                                    externalPath As String) As Boolean
        Util.messageDebug("captureSelection() enter")
        Dim ok As Boolean = False
        Dim capturefile As String
        Dim selection As Word.Selection
        Dim pasteOption As WdPasteDataType

        Try
            capturefile = Nothing
            ' Upper case is used for the comparisons here; the save functions lowercase it again
            ' for the file extension.
            format = format.ToUpper
            ' The paste type is used only in the replace path below; formats other than WMF and
            ' PNG paste as an enhanced metafile.
            If format = "EMF" Then
                pasteOption = WdPasteDataType.wdPasteEnhancedMetafile
            ElseIf format = "WMF" Then
                pasteOption = WdPasteDataType.wdPasteMetafilePicture
            ElseIf format = "PNG" Then
                pasteOption = WdPasteDataType.wdPasteBitmap
            Else
                pasteOption = WdPasteDataType.wdPasteEnhancedMetafile
            End If

            If subIndex >= 0 Then
                capturefile = capturefileBaseName & "p" & subIndex.ToString()
            Else
                capturefile = capturefileBaseName
            End If

            If employCopyPasteForCapturing Then
                capturefile = capturefile & "_x2"
            Else
                capturefile = capturefile & "_x1"
            End If

            ' Replace path: the selection is copied, collapsed to its end and pasted there as a
            ' picture, so the picture follows the source object; no file is written and the method
            ' returns at once.
            If replaceSourceWithCapture Then

                ' The clipboard must already contain the object that we intend to replace
                selection = wordDocument.ActiveWindow.Selection
                selection.Copy()

                ' Collapse the selection so that any pasting will not overwritten the selected source object after pasting
                selection.Collapse(WdCollapseDirection.wdCollapseEnd)
                selection = Nothing

                Try
                    Util.messageDebug("before replacing PasteSpecial")
                    wordDocument.ActiveWindow.Selection.PasteSpecial(, False, WdOLEPlacement.wdInLine, False, pasteOption)
                    Util.messageDebug("after replacing PasteSpecial")
                    ok = True
                Catch e As Exception
                    ok = False
                    If (context = C_TABLE) Then
                        Util.messageError("... error in replacing PasteSpecial: " + e.Message)
                    Else
                        Util.messageDebug("... error in replacing PasteSpecial: " + e.Message)
                    End If
                End Try

                captureSelection = ok
                Exit Function
            End If

            Util.messageDebug("capture file name for selection is: " + capturefile)

            ' Export selection
            If format = "OOXML" Then
                ' OOXML bypasses clipboard and pasting and writes the selection's WordOpenXML.
                ok = saveSelectionToFormat(externalPath & capturefile, format)
            ElseIf employCopyPasteForCapturing Then
                ' Copy-paste path: the selection is pasted as an enhanced metafile at the end of
                ' the main text, cropped and halved in size, exported, and then deleted again.
                wordDocument.ActiveWindow.Selection.Copy()
                ' Paste it at the end of the document
                If width < 0 Then
                    ' this sign possibility ensures the computation is correct for tables that have been chunked
                    width = -width
                End If
                ' print view in the first place is necessary for pasting in tables and boxes
                wordDocument.ActiveWindow.View.Type = WdViewType.wdPrintView
                ' Seeking the main document ensures the paste lands at the end of the main text
                ' and not inside a header or footer.
                wordDocument.ActiveWindow.View.SeekView = WdSeekView.wdSeekMainDocument
                wordDocument.ActiveWindow.Selection.EndKey(Unit:=WdUnits.wdStory)

                Dim pasteIsOK As Boolean = False
                Try
                    Util.messageDebug("before PasteSpecial")
                    wordDocument.ActiveWindow.Selection.PasteSpecial(, False, WdOLEPlacement.wdInLine, False, WdPasteDataType.wdPasteEnhancedMetafile)
                    Util.messageDebug("after PasteSpecial")
                    pasteIsOK = True
                Catch e As Exception
                    ok = False
                    If (context = C_TABLE) Then
                        Util.messageError("... error in PasteSpecial: " + e.Message)
                    Else
                        Util.messageDebug("... error in PasteSpecial: " + e.Message)
                    End If
                End Try

                If pasteIsOK Then
                    ' The following is executed only in case the paste was successful
                    Dim myshape As InlineShape = wordDocument.ActiveWindow.Selection.Paragraphs(1).Range.InlineShapes(1)
                    myshape.Select()
                    If context = C_TABLE Then
                        ' Pasted table pictures are reset to their original size before cropping.
                        myshape.Reset()
                    End If

                    'compute crops
                    Dim cropRightChange As Single = wordDocument.ActiveWindow.Selection.Range.InlineShapes(1).Width - width
                    Util.messageDebug("  cropCorrectionRight: " + cropCorrectionRight.ToString)
                    Util.messageDebug("  shape width: " + wordDocument.ActiveWindow.Selection.Range.InlineShapes(1).Width.ToString + "  passed width: " + width.ToString)
                    If (cropRightChange < 0) Then
                        Util.messageDebug("  setting CropRight 1a to: " + cropRightChange.ToString)
                        wordDocument.ActiveWindow.Selection.Range.InlineShapes(1).PictureFormat.CropRight = cropRightChange
                    Else
                        Util.messageDebug("  setting CropRight 1b to: " + (-(width - wordDocument.ActiveWindow.Selection.Range.InlineShapes(1).Width)).ToString)
                        wordDocument.ActiveWindow.Selection.Range.InlineShapes(1).PictureFormat.CropRight = -(width - wordDocument.ActiveWindow.Selection.Range.InlineShapes(1).Width)
                    End If
                    Util.messageDebug("  setting CropRight 1c to: " + (wordDocument.ActiveWindow.Selection.Range.InlineShapes(1).PictureFormat.CropRight + cropCorrectionRight).ToString)
                    wordDocument.ActiveWindow.Selection.Range.InlineShapes(1).PictureFormat.CropRight = wordDocument.ActiveWindow.Selection.Range.InlineShapes(1).PictureFormat.CropRight + cropCorrectionRight
                    wordDocument.ActiveWindow.Selection.Range.InlineShapes(1).PictureFormat.CropBottom = wordDocument.ActiveWindow.Selection.Range.InlineShapes(1).PictureFormat.CropBottom + cropCorrectionBottom

                    ' scale the pasted shape to 50%
                    Dim origWidth As Single = myshape.Width
                    Dim origHeight As Single = myshape.Height
                    myshape.Width = origWidth / 2
                    myshape.Height = origHeight / 2
                    ' With useClipboardForCapturing the corrected picture goes through the
                    ' clipboard as EMF; otherwise it is written from the selection.
                    If useClipboardForCapturing Then
                        Util.messageVerbose("... copying crop-corrected selection to clipboard")
                        wordDocument.ActiveWindow.Selection.Copy()
                        Util.messageVerbose("... done copying crop-corrected selection to clipboard")
                        ok = saveClipboardToFormat(externalPath + capturefile, format)
                    Else
                        ok = saveSelectionToFormat(externalPath + capturefile, format)
                    End If

                    Try
                        Util.messageDebug("deleting temporary capture graphic...")
                        ' The temporary picture is deleted again; a failure here is only logged
                        ' and does not change the result.
                        wordDocument.ActiveWindow.Selection.Delete()
                    Catch excep As Exception
                        Util.messageDebug("... could not delete temporary capture graphic: " + excep.Message)
                    End Try
                End If

            Else
                If useClipboardForCapturing Then
                    wordDocument.ActiveWindow.Selection.Copy()
                    ok = saveClipboardToFormat(externalPath + capturefile, format)
                Else
                    ok = saveSelectionToFormat(externalPath + capturefile, format)
                End If
            End If

        Catch exc As Exception
            ok = False
            Util.messageDebug("... error occured: " + exc.Message +
                              "  ## Stacktrace:  " + New Diagnostics.StackTrace(exc).ToString)
        End Try

        ' The undo list is cleared after every capture, whether or not it succeeded.
        wordDocument.UndoClear()

        Util.messageDebug("captureSelection() exit")

        Return ok
    End Function

    ''' <summary>
    ''' Exports the contents of the clipboard into the specified file in the desired format
    ''' </summary>
    Public Function saveClipboardToFormat(ByVal filePathNoExt As String, ByVal format As String) As Boolean
        ' The extension is the lowercased format, for example ".emf".
        Dim fileName As String = filePathNoExt + "." + format.ToLower()
        Dim ok As Boolean = False    ' whether file has been exported successfully
        Dim success As Boolean = True ' whether file export has terminated successfully
        Dim ptr As IntPtr
        Dim dupl_ptr As IntPtr
        Dim tries As Integer = 0

        Util.messageDebug("saveClipboardToFormat(" & filePathNoExt & "," & format & ") enter")

        ' note: the numbers of tries (here 50 times 100 ms) has been determined empirically

        Util.messageDebug("  CountClipboardFormats() = " + CountClipboardFormats().ToString())
        Util.messageDebug("  IsClipboardFormatAvailable(CF_ENHMETAFILE) = " + IsClipboardFormatAvailable(CF_ENHMETAFILE).ToString())

        ' Opening is tried up to 50 times with 100 ms pauses, about five seconds at most, because
        ' another program may be holding the clipboard.
        For tries = 1 To 50
            ok = OpenClipboard(IntPtr.Zero)
            If ok Then Exit For
            Util.sleep(100)
        Next

        If ok Then
            Try
                ' Only the enhanced metafile format is read; when the clipboard lacks it the
                ' export fails.
                If (Not (IsClipboardFormatAvailable(CF_ENHMETAFILE).Equals(IntPtr.Zero))) Then
                    Util.messageVerbose("... before GetClipboardData")
                    ptr = GetClipboardData(CF_ENHMETAFILE)
                    Util.messageVerbose("... after GetClipboardData, Err.LastDllError=" & Err.LastDllError.ToString)
                    If (Not ptr.Equals(IntPtr.Zero)) Then
                        GlobalLock(ptr)

                        ' Only EMF is supported as target here; any other format fails and sets
                        ' the capturing error.
                        If format.ToUpper() = "EMF" Then
                            ' here dirty, old-fashioned code comes into play
                            dupl_ptr = CopyEnhMetaFile(ptr, fileName)
                            If (dupl_ptr = IntPtr.Zero) Then
                                Util.messageVerbose("... error (v2) for file " & fileName)
                                success = False
                            Else
                                DeleteEnhMetaFile(dupl_ptr)
                                Util.messageVerbose("... ok (v2) saving to EMF file " & fileName)
                            End If
                        Else
                            Util.messageError("... error (v2) for file " & fileName _
                                              & " : target format " & format _
                                              & " not supported by saveClipboardToFormat()")
                            success = False
                        End If
                        ' release lock after copying is done
                        GlobalUnlock(ptr)

                    Else
                        Util.messageDebug("... got no data for file " & fileName)
                        success = False
                    End If
                Else
                    Util.messageVerbose("... we know there is no EMF")
                    success = False
                End If
            Catch e As Exception
                Util.messageError("... exception: " + e.Message)
                success = False
            Finally
                Util.messageVerbose("... before clipboard is closed")
                ' In Finally so that the clipboard is released on every path after a successful
                ' open.
                CloseClipboard()
                Util.messageVerbose("... after clipboard is closed")
            End Try
        Else
            Util.messageError("... error for file " & fileName & " : could" _
                              & " not open clipboard for getting at file data (Error: " & Err.LastDllError & ")")
            success = False
        End If


        If Not success Then
            ' A failed export also marks the whole run through gErrorState, not just this call's
            ' result.
            gErrorState = IL_ERROR_CAPTURING
        End If

        Util.messageDebug("saveClipboardToFormat() exit with exitcode=" + success.ToString)

        Return success
    End Function


    ''' <summary>
    ''' Exports the contents of a Selection into the specified file in the desired format
    ''' </summary>
    Public Function saveSelectionToFormat(ByVal filePathNoExt As String, ByVal format As String) As Boolean
        Util.messageDebug("saveSelectionToFormat() enter")

        Dim fileName As String = filePathNoExt + "." + format.ToLower()

        ' The test is case-sensitive, so the uppercase "OOXML" from captureSelection matches and
        ' the text is written to a ".ooxml" file.
        If format = "OOXML" Then
            Dim output As String = wordDocument.ActiveWindow.Selection.WordOpenXML
            Using sw = New StreamWriter(fileName)
                sw.Write(output)
            End Using

            saveSelectionToFormat = True
        Else
            ' Every other format writes the selection's EnhMetaFileBits bytes under the format's
            ' extension.
            Dim BuffEMF = wordDocument.ActiveWindow.Selection.EnhMetaFileBits
            Dim oADODBStream
            Try
                oADODBStream = CreateObject("ADODB.Stream")
                With oADODBStream
                    ' 1 is the ADODB binary stream type. SaveToFile by default refuses to
                    ' overwrite, so an existing file makes the write fail, and False is returned.
                    .Type = 1
                    .Open()
                    .Write(BuffEMF)
                    .SaveToFile(fileName)
                    .Close()
                End With
                saveSelectionToFormat = True

            Catch ex As Exception
                Util.messageError("... error for file " & fileName)
            End Try
            oADODBStream = Nothing
        End If

        Util.messageDebug("saveSelectionToFormat() exit")
    End Function
#End Region

#Region "OBJECT BOOKMARK FINDING"
    ''' <summary>
    ''' Calculates the capture tag of an object, either generated or found as a capture bookmark in the object
    ''' </summary>
    ''' <param name="nameSource">
    ''' generate: the tag is generated; tag: the tag is found as bookmark in the object (or generated); tag-only: the tag is found as bookmark in the object</param>
    Public Function calculateCaptureTag(ByVal nameSource As String, ByVal type As String, ByVal index As Integer, ByRef contextObject As Object) As String
        Dim tagName As String = Nothing
        If nameSource = "generate" Then
            ' Example: type SHAPE and index 7 give ilgw_CAPTURE_SHAPE_7.
            tagName = CAPTURETAG_PREFIX + type + "_" + index.ToString
        ElseIf nameSource = TAG_ACTION Then
            ' The search prefix includes the type, so a table bookmark can never be taken for a
            ' shape's name.
            tagName = findCapturingBookmarkForObject(CAPTURETAG_PREFIX + type + "_", contextObject)
            If IsNothing(tagName) Then 'bugfix, because otherwise the name of the object remains the empty string ""
                Util.messageDebug("calculateCaptureTag(" + nameSource + "): falling back to 'generate'")
                tagName = calculateCaptureTag("generate", type, index, contextObject)
            End If
        ElseIf nameSource = "tag-only" Then
            tagName = findCapturingBookmarkForObject(CAPTURETAG_PREFIX + type + "_", contextObject)
        End If
        Util.messageDebug("calculateCaptureTag(" + nameSource + "): " + tagName)
        Return tagName
    End Function

#End Region


    Public Function saveEMFtoFile(ByVal metafile As Metafile, ByVal fileName As String) As Boolean
        Util.messageDebug("saveEMFtoFile(" & fileName & ") enter")

        Dim ok As Boolean = True

        Try
            ' The handle is copied to the file and the copy freed; the source handle is freed too,
            ' since GetHenhmetafile hands it over to the caller.
            Dim ptr As IntPtr = metafile.GetHenhmetafile()
            DeleteEnhMetaFile(CopyEnhMetaFile(ptr, fileName))
            DeleteEnhMetaFile(ptr)
        Catch e As Exception
            Util.messageError("... error for file " & fileName)
            ok = False
        End Try

        Util.messageDebug("saveEMFtoFile() exit")

        saveEMFtoFile = ok
    End Function
#Region "SHORTCUT FOR RUNNING MACROS"
    Public Function runNamedMacro(ByVal macroname As String, ByVal params As List(Of String)) As Object
        Dim paramsLen As Integer = params.Count
        Util.messageDebug("runNamedMacro(" & macroname & "," & Util.listToString(params) & ") enter")

        ' ensure document is active before firing macro?
        wordDocument.Activate()

        'Workaround for word VBA 8 parameters problem:
        'Even though the Run method is said to have up to 30 params, in fact
        'it can have up to 8 params...
        '        ' that is why we get an exception "Cannot typecast Type COmstreamWrapper to Type VariantType" with more than 7 params
        If (paramsLen = 0) Then
            ' One explicit call per count from 0 to 10; each parameter is passed as a string.
            runNamedMacro = oWord.Run(macroname)
        ElseIf (paramsLen = 1) Then
            runNamedMacro = oWord.Run(macroname, params(0))
        ElseIf (paramsLen = 2) Then
            runNamedMacro = oWord.Run(macroname, params(0), params(1))
        ElseIf (paramsLen = 3) Then
            runNamedMacro = oWord.Run(macroname, params(0), params(1), params(2))
        ElseIf (paramsLen = 4) Then
            runNamedMacro = oWord.Run(macroname, params(0), params(1), params(2), params(3))
        ElseIf (paramsLen = 5) Then
            runNamedMacro = oWord.Run(macroname, params(0), params(1), params(2), params(3), params(4))
        ElseIf (paramsLen = 6) Then
            runNamedMacro = oWord.Run(macroname, params(0), params(1), params(2), params(3), params(4), params(5))
        ElseIf (paramsLen = 7) Then
            runNamedMacro = oWord.Run(macroname, params(0), params(1), params(2), params(3), params(4), params(5), params(6))
        ElseIf (paramsLen = 8) Then
            runNamedMacro = oWord.Run(macroname, params(0), params(1), params(2), params(3), params(4), params(5), params(6), params(7))
        ElseIf (paramsLen = 9) Then
            runNamedMacro = oWord.Run(macroname, params(0), params(1), params(2), params(3), params(4), params(5), params(6), params(7), params(8))
        ElseIf (paramsLen = 10) Then
            runNamedMacro = oWord.Run(macroname, params(0), params(1), params(2), params(3), params(4), params(5), params(6), params(7), params(8), params(9))
        Else
            ' More than ten parameters run nothing and return -1.
            runNamedMacro = -1
        End If

        Util.messageDebug("runNamedMacro() exit")

    End Function
#End Region

    ''' <summary>
    ''' Returns the first bookmark whose name starts with capturingBookmarkPrefix that belongs to
    ''' obj, or Nothing. It changes the selection for floating shapes.
    ''' </summary>
    Public Function findCapturingBookmarkForObject(ByVal capturingBookmarkPrefix As String, ByVal obj As Object) As String
        If TypeOf obj Is Word.Table Then
            Dim table As Word.Table = CType(obj, Word.Table)
            For Each bookmark As Word.Bookmark In table.Range.Bookmarks
                If bookmark.Name.StartsWith(capturingBookmarkPrefix) Then
                    ' For tables the bookmark must cover exactly the table's range, so tag
                    ' bookmarks of objects inside its cells do not match.
                    If bookmark.Range.IsEqual(table.Range) Then
                        Return bookmark.Name
                    End If
                End If
            Next
        ElseIf TypeOf obj Is Word.InlineShape Then
            Dim shape As Word.InlineShape = CType(obj, Word.InlineShape)
            For Each bookmark As Word.Bookmark In shape.Range.Bookmarks
                If bookmark.Name.StartsWith(capturingBookmarkPrefix) Then
                    Return bookmark.Name
                End If
            Next
        ElseIf TypeOf obj Is Word.Shape Then
            Dim shape As Word.Shape = CType(obj, Word.Shape)
            Dim oCaptureBMN As String = Nothing

            ' Shapes are searched in three steps: the selection after selecting the shape, that
            ' selection collapsed to its start, and then the range from the story start to that
            ' point, where the last match found wins.
            shape.Select()
            For Each bookmark As Word.Bookmark In wordDocument.ActiveWindow.Selection.Range.Bookmarks
                If bookmark.Name.StartsWith(capturingBookmarkPrefix) Then
                    Return bookmark.Name
                End If
            Next
            ' we consider *start-collapsed* objects
            wordDocument.ActiveWindow.Selection.Collapse(WdCollapseDirection.wdCollapseStart)
            For Each bookmark As Word.Bookmark In wordDocument.ActiveWindow.Selection.Range.Bookmarks
                If bookmark.Name.StartsWith(capturingBookmarkPrefix) Then
                    Util.messageDebug("found bookmark " + bookmark.Name + " for shape object in start-collapsed range")
                    Return bookmark.Name
                End If
            Next
            ' we then check the ranges from story start to the end of the selection (start-collapsed), and choose the one last one
            wordDocument.ActiveWindow.Selection.MoveStart(Unit:=WdUnits.wdStory, Count:=-1)
            oCaptureBMN = Nothing

            For Each bookmark As Word.Bookmark In wordDocument.ActiveWindow.Selection.Range.Bookmarks
                If bookmark.Name.StartsWith(capturingBookmarkPrefix) Then
                    oCaptureBMN = bookmark.Name
                End If
            Next
            If Not IsNothing(oCaptureBMN) Then
                Util.messageDebug("found bookmark " + oCaptureBMN + " for shape object in range from story-start to" +
                                  " start-collapsed range")
                Return oCaptureBMN
            End If
        ElseIf TypeOf obj Is Word.OMath Then
            Dim oOmath As Word.OMath = CType(obj, Word.OMath)

            For Each bookmark As Word.Bookmark In oOmath.Range.Bookmarks
                If bookmark.Name.StartsWith(capturingBookmarkPrefix) Then
                    Return bookmark.Name
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Export the alternative text to a file, if any menaingful information is found.
    ''' </summary>
    ''' <param name="externalPath">directory for storing external files</param>
    ''' <param name="captureTagName">tag name of the object (used also as root of filename)</param>
    ''' <param name="obj">object from which the alternative text is to be read</param>
    Public Sub exportAltTextForObject(ByVal externalPath As String, _
                                      ByVal captureTagName As String, _
                                      ByRef obj As Object _
                                      )
        Dim title As String = ""
        Dim text As String = "" ' use text as 2nd param in favor of descr, which is deprecated as of Word2003

        ' Title and description are read in separate Try blocks, so an object lacking one property
        ' can still give the other.
        If TypeOf obj Is Word.Table Then
            Dim table As Word.Table = CType(obj, Word.Table)
            Try
                title = table.Title
            Catch e As Exception
            End Try
            Try
                text = table.Descr
            Catch e As Exception
            End Try
        ElseIf TypeOf obj Is Word.InlineShape Then
            Dim ishape As Word.InlineShape = CType(obj, Word.InlineShape)
            Try
                title = ishape.Title
            Catch e As Exception
            End Try
            Try
                text = ishape.AlternativeText
            Catch e As Exception
            End Try
        ElseIf TypeOf obj Is Word.Shape Then
            Dim ishape As Word.Shape = CType(obj, Word.Shape)
            Try
                title = ishape.Title
            Catch e As Exception
            End Try
            Try
                text = ishape.AlternativeText
            Catch e As Exception
            End Try
        End If



        ' A file is written only when title or text is non-empty; the content is "Title: T -
        ' Description: D", or just one of the two parts.
        If (Not (title = "") Or Not (text = "")) Then
            Dim str As String = ""
            If (Not title = "") Then
                str = str + "Title: " + title
            End If
            If (Not text = "") Then
                If (Not title = "") Then
                    str = str + " - Description: "
                End If
                str = str + text
            End If
            Dim append = False
            ' Append is False, so an existing .alttext file for the same tag is overwritten.
            Dim writer As New StreamWriter(externalPath + captureTagName + ".alttext", append, System.Text.Encoding.UTF8)
            writer.Write(str)
            writer.Close()
        End If
    End Sub

#End Region

#Region "DEBUG COMMANDS"

    ' internal commands for debug purposes

    ' find bookmarks for all objects on a page

    Public Function findCapturingBookmarkFromRange(ByVal capturingBookmarkPrefix As String, ByVal obj As Word.Range) As String
        ' Returns the first bookmark in the range whose name starts with the prefix, or Nothing
        ' when there is none.
        For Each bookmark As Word.Bookmark In obj.Bookmarks
            If bookmark.Name.StartsWith(capturingBookmarkPrefix) Then
                Return bookmark.Name
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Logs the bookmarks of every table, inline shape, floating shape and equation; shapes are
    ''' searched through their selection as the tag pass does. It always returns True.
    ''' </summary>
    Public Function findBookmarksForObjects() As Boolean
        Dim tables As Word.Tables = wordDocument.Tables
        Dim inlineShapes As Word.InlineShapes = wordDocument.InlineShapes
        Dim omaths As Word.OMaths = wordDocument.OMaths
        Dim shapes As Word.Shapes = wordDocument.Shapes

        Util.messageInfo("**TABLES** " + tables.ToString)

        For Each table As Word.Table In tables
            Util.messageInfo("Table has bookmarks:")
            For Each bm As Word.Bookmark In table.Range.Bookmarks
                Util.messageInfo("    " + bm.Name)
            Next
        Next

        For Each ishape As Word.InlineShape In inlineShapes
            Util.messageInfo("Inline Shape has bookmarks:")
            For Each bm As Word.Bookmark In ishape.Range.Bookmarks
                Util.messageInfo("    " + bm.Name)
            Next
        Next

        For Each pShape As Word.Shape In shapes
            Util.messageInfo("Shape has bookmarks:")
            pShape.Select()
            For Each bm As Word.Bookmark In wordDocument.ActiveWindow.Selection.Range.Bookmarks
                Util.messageInfo("    " + bm.Name)
            Next
        Next

        For Each oOmath As Word.OMath In omaths
            Util.messageInfo("OMath '" + oOmath.Type.ToString + "' has bookmarks:")
            For Each bm As Word.Bookmark In oOmath.Range.Bookmarks
                Util.messageInfo("    " + bm.Name)
            Next
        Next

        Return True
    End Function

    Public Function freezeReftypes(ByVal reftypes As List(Of String)) As Boolean
        Dim r As Word.Range = wordDocument.Range
        ' Each kind is frozen inside its own Try, so a failure with footnotes still lets endnotes
        ' run; the function returns True either way.
        If reftypes.Contains("footnote") Then
            Try
                r.WholeStory()
                freezeFootnoteRefsAsText(r)
            Catch e As Exception
                Util.messageInfo("freezeReftypes(footnote) threw exception: " + e.ToString())
            End Try
        End If
        If reftypes.Contains("endnote") Then
            Try
                r.WholeStory()
                freezeEndnoteRefsAsText(r)
            Catch e As Exception
                Util.messageInfo("freezeReftypes(endnote) threw exception: " + e.ToString())
            End Try
        End If

        Return True
    End Function

#Region "expand footnote and endnote references in single or all ranges"

    ''' <summary>
    ''' Replaces each footnote reference mark with its formatted number as plain text, then deletes
    ''' the footnotes themselves, and returns how many there were.
    ''' </summary>
    Public Function freezeFootnoteRefsAsText(ByVal myrange As Word.Range) As Integer
        Dim cnt As Integer
        Dim i As Long
        With myrange.Footnotes
            For i = 1 To .Count
                Dim myfn As Word.Footnote = .Item(i)

                ' save the field start and end with two ranges, as the existing field
                ' seems to grow after each substitution (in the word processor application,
                ' not in the "document" object)
                Dim radocument As Word.Range = myfn.Reference
                ' rafield starts as a copy of the reference range and is collapsed to its start,
                ' where the cross-reference field to footnote i is inserted.
                Dim rafield As Word.Range = myfn.Reference
                rafield.Collapse(WdCollapseDirection.wdCollapseStart)
                rafield.InsertCrossReference(WdReferenceType.wdRefTypeFootnote, WdReferenceKind.wdFootnoteNumberFormatted, i)
                ' Stretching rafield to the saved end of the reference puts the new field at its
                ' start, so Fields.Item(1) is that cross-reference, and unlinking it leaves its
                ' number as text.
                rafield.End = radocument.End
                rafield.Fields.Item(1).Unlink()
            Next i
            ' Remaining NOTEREF fields anywhere in the document are unlinked, so their numbers
            ' stay as text after the footnotes are deleted.
            Me.unlinkFields(New List(Of String) From {"noteref"})
            cnt = .Count
            ' IMPORTANT: Iterate downwards, as ranges are not dynamic
            ' Text is substituted by field references, thereby reducing the number of footnotes
            For i = .Count To 1 Step -1
                .Item(i).Delete()
            Next i
            freezeFootnoteRefsAsText = cnt
        End With
    End Function

    ''' <summary>
    ''' Does for endnotes what freezeFootnoteRefsAsText does for footnotes, including the downward
    ''' deletion, and returns the number of endnotes found.
    ''' </summary>
    Public Function freezeEndnoteRefsAsText(ByVal myrange As Word.Range) As Integer
        Dim cnt As Integer
        Dim i As Long
        With myrange.Endnotes
            For i = 1 To .Count
                Dim myen As Word.Endnote = .Item(i)

                Dim radocument As Word.Range = myen.Reference
                Dim rafield As Word.Range = myen.Reference
                rafield.Collapse(WdCollapseDirection.wdCollapseStart)
                ' The cross-reference to endnote i is inserted at the start of its reference mark
                ' and unlinked below, leaving the formatted number as text.
                rafield.InsertCrossReference(WdReferenceType.wdRefTypeEndnote, WdReferenceKind.wdEndnoteNumberFormatted, i)
                rafield.End = radocument.End
                rafield.Fields.Item(1).Unlink()
            Next i
            cnt = .Count
            ' IMPORTANT: Iterate downwards, as ranges are not dynamic
            ' Text is substituted by field references, thereby reducing the number of endnotes
            For i = .Count To 1 Step -1
                .Item(i).Delete()
            Next i
            freezeEndnoteRefsAsText = cnt
        End With
    End Function

#End Region

#End Region


End Class
