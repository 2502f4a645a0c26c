' Answers the environment command by reporting the running .NET runtime version and returning 101.
' Both branches return, so the first command decides the result: any other name gives -102 and an
' exception gives -101.
Imports System.Drawing.Imaging

Public Class Information

    Private Const MODULE_NAME = "information"
    Private Const success01 = 101
    Private Const error01 = -101
    Private Const error02 = -102

    Public Function doIt(commandParser As CommandParser) As Integer

        Try
            Dim nextCommand = commandParser.getNextCommandName()

            While Not nextCommand = ""

                If nextCommand = "environment" Then
                    messageData(MODULE_NAME, nextCommand, nameValuePair("version", System.Environment.Version.ToString()))
                    Return success01

                Else
                    messageError("unexpected command '" & nextCommand & "' in Information")
                    Return error02
                End If

            End While

        Catch ex As Exception
            messageError("error '" & ex.ToString() & "' in Information")
            Return error01
        End Try

        ' Reached only when there are no commands left to read.
        Return success01
    End Function

End Class
