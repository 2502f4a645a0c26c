' Entry point of a console tool that is driven by command-line commands and reports everything as
' tagged console lines. Main hands the arguments to a CommandParser. The first command must be
' targetclass: its value either answers a version handshake or picks a handler class, and that
' handler then reads the remaining commands from the same parser object. Util supplies the output
' format shared by all classes: one line per message, tagged with a level or a DATA context and
' ended by %%%. Util also holds helpers that name and list Windows clipboard formats through
' user32 calls.
Option Explicit On

Public Class Runner

    ' #################################################################################
    ' # CONFIG SECTION START
    ' #################################################################################

    Private Const error01 As Integer = -1
    ''' <summary>
    ''' Exit codes produced by Runner itself: -1 when an exception escapes doIt, -2 for an unknown
    ''' targetclass value, and -3 when the first command is not targetclass.
    ''' </summary>
    Private Const error02 As Integer = -2
    Private Const error03 As Integer = -3
    Private Const error04 As Integer = -4
    Private Const error05 As Integer = -5

    ''' <summary>
    ''' Module context for the handshake's DATA line, which comes out as
    ''' DATA.application/version:(value=217)%%% followed by the closing %%%.
    ''' </summary>
    Private Const MODULE_NAME As String = "application"

    ' please update for each new release
    Public Const version As Integer = 217

    ' #################################################################################
    ' # CONFIG SECTION END
    ' #################################################################################

    <STAThread()> _
    Public Shared Function Main(ByVal CmdArgs() As String) As Integer

        ' Main's Integer return becomes the process exit code, so handler status codes and the
        ' version number reach the calling program; STAThread runs the main thread in a
        ' single-threaded apartment.
        Try

            Return doIt(CmdArgs)

        Catch ex As Exception
            Util.messageError("unexpected error '" & ex.ToString & "' in Main")
            Return error01
        End Try

    End Function

    Public Shared Function doIt(ByVal CmdArgs() As String) As Integer

        Util.messageDebug("Runner.doIt() enter")

        ' Logs the Windows account name and its authentication flags at DEBUG level; each property
        ' reads the current identity anew.
        Util.messageDebug("-> running under account: " & System.Security.Principal.WindowsIdentity.GetCurrent().Name)
        Util.messageDebug("   with properties: " & _
                          "AuthenticationType=" & System.Security.Principal.WindowsIdentity.GetCurrent().AuthenticationType.ToString() & _
                          " IsAnonymous=" & System.Security.Principal.WindowsIdentity.GetCurrent().IsAnonymous.ToString() & _
                          " IsAuthenticated=" & System.Security.Principal.WindowsIdentity.GetCurrent().IsAuthenticated.ToString() & _
                          " IsGuest=" & System.Security.Principal.WindowsIdentity.GetCurrent().IsGuest.ToString() & _
                          " IsSystem=" & System.Security.Principal.WindowsIdentity.GetCurrent().IsSystem.ToString() _
                         )

        Dim result As Integer

        Dim cmdParser As CommandParser = New CommandParser
        ' After parsing, this first getNextCommandName consumes the targetclass command; handlers
        ' continue from the next command because they receive this same parser.
        cmdParser.parseCommands(CmdArgs)
        Dim commandName As String = cmdParser.getNextCommandName()

        If (commandName = "targetclass") Then

            Dim targetClassName As String = cmdParser.getAsSingleCommandValue(cmdParser.getCurrentCommandParameters())

            If (targetClassName = "version") Then

                ' 1st: answer version handshake
                Util.messageData(MODULE_NAME, "version", Util.nameValuePair("value", version))
                ' The version number itself (217) becomes the exit code as well as being printed,
                ' so the exit code alone carries it.
                result = version

            ElseIf (targetClassName = "processhandler") Then
                ' in order to work with processes

                Dim targetObject As ProcessHandler = New ProcessHandler
                Util.messageDebug(Util.nameValuePair("targetclass", targetClassName))
                ' Each handler's own status code becomes Runner's result unchanged.
                result = targetObject.doIt(cmdParser)

            ElseIf (targetClassName = "information") Then
                ' in order to work with information

                Dim targetObject As Information = New Information
                Util.messageDebug(Util.nameValuePair("targetclass", targetClassName))
                result = targetObject.doIt(cmdParser)

            ElseIf (targetClassName = "word") Then
                ' in order to work with word

                Dim targetObject As WordControl = New WordControl
                Util.messageDebug(Util.nameValuePair("targetclass", targetClassName))
                result = targetObject.doIt(cmdParser)

            ElseIf (targetClassName = "imageprocessor") Then

                Dim targetObject As ImageProcessor = New ImageProcessor
                Util.messageDebug(Util.nameValuePair("targetclass", targetClassName))
                result = targetObject.doIt(cmdParser)

            Else

                ' Any other value, including an empty one, ends here with -2 and no handler runs.
                Util.messageError("unexpected value '" + targetClassName + "' for targetclass")
                result = error02

            End If

        Else

            ' Reached whenever the first command name is anything other than targetclass.
            Util.messageError("internal error for targetclass")
            result = error03

        End If

        Util.messageDebug("Runner.doIt() exit")
        Return result

    End Function

End Class

Public Class Util


    ''' <summary>
    ''' Standard Windows clipboard format ids 1 to 17; _First and _Last bound the range that
    ''' getFormatName treats as predefined.
    ''' </summary>
    Private Enum EPredefinedClipboardFormatConstants As Integer
        _First = 1
        CF_TEXT = 1
        CF_BITMAP = 2
        CF_METAFILEPICT = 3
        CF_SYLK = 4
        CF_DIF = 5
        CF_TIFF = 6
        CF_OEMTEXT = 7
        CF_DIB = 8
        CF_PALETTE = 9
        CF_PENDATA = 10
        CF_RIFF = 11
        CF_WAVE = 12
        CF_UNICODETEXT = 13
        CF_ENHMETAFILE = 14
        CF_HDROP = 15
        CF_LOCALE = 16
        CF_MAX = 17
        _Last = 17
    End Enum

    ''' <summary>
    ''' Returns a readable name for a clipboard format id; any id outside 1 to 17, such as the
    ''' registered formats Windows numbers from 0xC000 upward, yields (custom_format).
    ''' </summary>
    Public Shared Function getFormatName(ByVal lFormatId As Long) As String

        Dim sFormatName As String
        Dim lFormatNameLength As Long
        Dim lMaxLength As Long

        If (lFormatId >= EPredefinedClipboardFormatConstants._First) _
        And (lFormatId <= EPredefinedClipboardFormatConstants._Last) Then
            '** We have a predefined format **'

            Select Case lFormatId
                Case EPredefinedClipboardFormatConstants.CF_TEXT
                    Return "Text"

                Case EPredefinedClipboardFormatConstants.CF_BITMAP
                    Return "Bitmap Picture"

                Case EPredefinedClipboardFormatConstants.CF_METAFILEPICT
                    Return "Meta-File Picture"

                Case EPredefinedClipboardFormatConstants.CF_SYLK
                    Return "Microsoft Symbolic Link (SYLK) data."

                Case EPredefinedClipboardFormatConstants.CF_DIF
                    Return "Software Arts' Data Interchange information."

                Case EPredefinedClipboardFormatConstants.CF_TIFF
                    Return "Tagged Image File Format (TIFF) Picture"

                Case EPredefinedClipboardFormatConstants.CF_OEMTEXT
                    Return "Text (OEM)"

                Case EPredefinedClipboardFormatConstants.CF_DIB
                    Return "DIB Bitmap Picture"

                Case EPredefinedClipboardFormatConstants.CF_PALETTE
                    Return "Colour Palette"

                Case EPredefinedClipboardFormatConstants.CF_PENDATA
                    Return "Pen Data"

                Case EPredefinedClipboardFormatConstants.CF_RIFF
                    Return "RIFF Audio data"

                Case EPredefinedClipboardFormatConstants.CF_WAVE
                    Return "Wave File"

                Case EPredefinedClipboardFormatConstants.CF_UNICODETEXT
                    Return "Text (Unicode)"

                Case EPredefinedClipboardFormatConstants.CF_ENHMETAFILE
                    Return "Enhanced Meta-File Picture"

                Case EPredefinedClipboardFormatConstants.CF_HDROP
                    Return "File List"

                Case EPredefinedClipboardFormatConstants.CF_LOCALE
                    Return "Text Locale Identifier"

                Case Else
                    ' Only 17 (CF_MAX) reaches this case, because every other id in range has its
                    ' own case, so 17 yields (ERROR:undefined_format_id: 17).
                    Return "(ERROR:undefined_format_id: " + lFormatId.ToString + ")"

            End Select

        ElseIf (0 < 0) Then
            '** We have a user-defined format, therefore a name exists **'
            lMaxLength = 255
            sFormatName = New String(Chr(32), 255)

            lFormatNameLength = GetClipboardFormatName(lFormatId, sFormatName, lMaxLength)

            If lFormatNameLength <> 0 Then
                Return sFormatName.Substring(0, lFormatNameLength)
            Else
                Return "(unknown_format)"
            End If
        Else
            '** unsupported custom clipboard format **'
            Return "(custom_format)"
        End If

    End Function

    Public Shared Sub listAvailableClipboardFormats(ByVal hWnd As Long)

        Dim formatList As System.Collections.Generic.List(Of String) = New List(Of String)
        Dim clipboardFormat As Long

        ' OpenClipboard returns nonzero on success; if it fails the list stays empty and the log
        ' shows {}.
        If (OpenClipboard(hWnd) <> 0) Then

            ' Enumeration starts by passing 0 and then passes back each returned format to get the
            ' next one; a return of 0 marks the end of the list or an error.
            clipboardFormat = EnumClipboardFormats(0)

            If clipboardFormat <> 0 Then

                Do
                    formatList.Add(getFormatName(clipboardFormat))
                    clipboardFormat = EnumClipboardFormats(clipboardFormat)
                Loop Until clipboardFormat = 0

            End If

        End If

        ' The clipboard is released here so other programs can open it again; this call runs
        ' whether or not the open succeeded.
        CloseClipboard()

        messageDebug("formats available on clipboard: " & listToString(formatList))

    End Sub

    Public Shared Sub messageInfo(ByVal text As String)
        ' All the message helpers share this layout of prefix, text and %%% terminator on one
        ' line, and they differ only in the prefix.
        Console.Out.WriteLine("INFO:" & text & "%%%")
    End Sub

    Public Shared Sub messageDebug(ByVal text As String)
        Console.Out.WriteLine("DEBUG:" & text & "%%%")
    End Sub

    Public Shared Sub messageVerbose(ByVal text As String)
        Console.Out.WriteLine("VERBOSE:" & text & "%%%")
    End Sub

    Public Shared Sub messageError(ByVal text As String)
        Console.Out.WriteLine("ERROR:" & text & "%%%")
    End Sub

    Public Shared Sub messageFatal(ByVal text As String)
        Console.Out.WriteLine("FATAL:" & text & "%%%")
    End Sub


    ''' <summary>
    ''' DATA lines carry results rather than log text, and the context after DATA. tells them apart,
    ''' for example DATA.process from DATA.application/version.
    ''' </summary>
    Public Shared Sub messageData(ByVal context As String, ByVal text As String)
        Console.Out.WriteLine("DATA." & context & ":" & text & "%%%")
    End Sub

    Public Shared Sub messageData(ByVal modulecontext As String, ByVal functioncontext As String, ByVal text As String)
        Console.Out.WriteLine("DATA." & modulecontext & "/" & functioncontext & ":" & text & "%%%")
    End Sub

    ''' <summary>
    ''' A numeric value such as a pid is converted implicitly to String, so nameValuePair("pid", 42)
    ''' gives (pid=42)%%%.
    ''' </summary>
    Public Shared Function nameValuePair(ByVal name As String, ByVal value As String) As String
        Return "(" + name + "=" + value + ")%%%"
    End Function


    Public Shared Sub sleep(ByVal milliseconds As Long)
        ' Blocks the calling thread for the given number of milliseconds.
        Threading.Thread.Sleep(milliseconds)
    End Sub

    ''' <summary>
    ''' Joins the items inside braces with comma-space separators: Text and File List give {Text,
    ''' File List}, and an empty list gives {}. The list is only read, despite ByRef.
    ''' </summary>
    Public Shared Function listToString(ByRef list As List(Of String)) As String
        Dim buffer As String = "{"
        Dim count As Integer

        For count = 0 To list.Count - 1
            If (count > 0) Then
                buffer = buffer & ", "
            End If
            buffer = buffer & list(count)
        Next
        buffer = buffer & "}"
        Return buffer
    End Function

    ''' <summary>
    ''' user32 clipboard functions; the % and $ suffixes declare Integer and String types, and the A
    ''' alias selects the ANSI version of GetClipboardFormatName.
    ''' </summary>
    Private Declare Function CountClipboardFormats Lib "user32" () As Integer
    Private Declare Function EnumClipboardFormats% Lib "user32" (ByVal wFormat%)
    Private Declare Function OpenClipboard% Lib "user32" (ByVal hWnd As IntPtr)
    Private Declare Function CloseClipboard% Lib "user32" ()
    Private Declare Function GetClipboardFormatName% Lib "user32" Alias "GetClipboardFormatNameA" (ByVal wFormat%, ByVal lpString$, ByVal nMaxCount%)

End Class
