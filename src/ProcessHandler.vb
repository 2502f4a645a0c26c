' Runs a sequence of process commands taken from a shared CommandParser. A "list" command reports
' the window title and id of each running process with a given name. A "kill" command ends
' processes either by that name or by a single pid. Each command's parameters go through a fresh
' ParameterParser. The loop keeps pulling command names from the same parser until it gets an
' empty name, so it picks up right after the command the caller already consumed, and it returns a
' status code rather than data.
Option Explicit On

Public Class ProcessHandler

    ''' <summary>
    ''' Status codes that Runner passes on as the process exit code: 101 when the commands ran, -101
    ''' when an exception escaped a command, and -102 when an unknown command name was met.
    ''' </summary>
    Private Const success01 As Integer = 101
    Private Const error01 As Integer = -101
    Private Const error02 As Integer = -102

    ' process multiple commands
    Public Function doIt(ByVal commandParser As CommandParser) As Integer

        Util.messageDebug("doIt() enter")

        Dim result As Integer = success01

        Try

            ' An empty name ends the loop; each pass handles the parser's current command and its
            ' parameters before advancing to the next one.
            Dim commandName As String = commandParser.getNextCommandName()
            While (Not commandName = "")

                If (commandName = "list") Then

                    ' list processes their pids, which have a specific name
                    Dim commandParameters As List(Of String) = commandParser.getCurrentCommandParameters

                    Dim paramParser As ParameterParser = New ParameterParser
                    paramParser.parseParameters(commandParameters)

                    Dim objectName As String = paramParser.getAsSingleParameterValue(paramParser.getParameterValues("objectname"))

                    ' GetProcessesByName matches the process name without its extension and
                    ' returns an empty array when nothing matches, in which case only the heading
                    ' line is written.
                    Dim processes() As Process = Process.GetProcessesByName(objectName)

                    Util.messageInfo("listing all processes with name '" & objectName & "'")
                    For Each singleProcess As Process In processes
                        Util.messageInfo("process: '" & singleProcess.MainWindowTitle & "'")
                        ' Each match emits one DATA line with two name/value pairs, for example
                        ' DATA.process:(name=Untitled)%%%(pid=42)%%% and then the closing %%%; a
                        ' process without a main window reports an empty name.
                        Util.messageData("process", Util.nameValuePair("name", singleProcess.MainWindowTitle) & _
                                                    Util.nameValuePair("pid", singleProcess.Id))
                    Next

                    result = success01

                ElseIf (commandName = "kill") Then

                    ' kill processes with specific name or certain pid
                    Dim commandParameters As List(Of String) = commandParser.getCurrentCommandParameters

                    Dim paramParser As ParameterParser = New ParameterParser
                    paramParser.parseParameters(commandParameters)

                    ' Both parameters default to an empty string, so a kill with neither of them
                    ' does nothing and still counts as success.
                    Dim objectName As String = paramParser.getAsSingleParameterValue(paramParser.getParameterValues("objectname"), "")
                    Dim processPid As String = paramParser.getAsSingleParameterValue(paramParser.getParameterValues("pid"), "")

                    ' The name takes precedence: when both objectname and pid are supplied, the
                    ' pid is ignored.
                    If (Not objectName = "") Then
                        ' if objectname is given, kill all processes with name = objectname

                        Dim processes() As Process = Process.GetProcessesByName(objectName)

                        Util.messageInfo("killing all processes with name '" & objectName & "'")
                        For Each singleProcess As Process In processes
                            ' Each kill has its own handler, so one process that cannot be ended
                            ' does not stop the rest; such failures are reported only at INFO
                            ' level.
                            Try
                                Util.messageDebug("killing process '" & singleProcess.MainWindowTitle & "'")
                                singleProcess.Kill()
                            Catch ex As Exception
                                Util.messageInfo("could not kill process '" & singleProcess.MainWindowTitle & "' [" & singleProcess.Id & "]")
                            End Try
                        Next

                    ElseIf (Not processPid = "" And Not processPid = "-1") Then
                        ' if processpid is given, kill process with pid = processpid

                        Dim singleProcess As Process

                        Try
                            ' The pid string is converted implicitly to an Integer; a non-numeric
                            ' value, a pid that is not running or a failed kill all land in the
                            ' catch below and are logged without changing the result.
                            singleProcess = Process.GetProcessById(processPid)
                            Util.messageDebug("killing process with pid '" & processPid & "' = " & singleProcess.MainWindowTitle)
                            singleProcess.Kill()
                        Catch ex As Exception
                            Util.messageError("could not kill process with pid '" & processPid & "': " & ex.ToString)
                        End Try

                    End If

                    result = success01

                Else

                    ' An unknown name returns at once, so any later commands are not run.
                    Util.messageError("unexpected command '" + commandName + "' in ProcessHandler")
                    Return error02

                End If

                commandName = commandParser.getNextCommandName()

            End While

        Catch ex As Exception
            ' Any exception outside the per-process handlers, such as one from parameter parsing,
            ' aborts the remaining commands.
            Util.messageError("error '" & ex.ToString & "' in ProcessHandler")
            Return error01
        End Try


        Util.messageDebug("doIt() enter")

        Return success01

    End Function

End Class
