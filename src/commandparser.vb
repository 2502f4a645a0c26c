''' <summary>
''' Turns a flat argument array into an ordered list of named commands, each with its own argument
''' list, and then hands them out one at a time. parseCommands must run first. getNextCommandName
''' advances a cursor that getCurrentCommandParameters reads, so parameters always belong to the
''' name most recently returned.
''' </summary>
Public Class CommandParser
    Private commandSequence As List(Of Tuple(Of String, List(Of String)))
    Private commandPosition As Integer = 0

    Public Sub New()
        commandSequence = New List(Of Tuple(Of String, List(Of String)))()
    End Sub


    Public Function getNextCommandName() As String
        If commandPosition < commandSequence.Count Then
            commandPosition += 1
            Return commandSequence.ElementAt(commandPosition - 1).Item1
        Else
            Return ""
        End If
    End Function

    Public Sub parseCommands(CmdArgs As String())
        Dim firstCommand As Boolean = False
        Dim CommandName = ""
        Dim CollectingArgument = False
        Dim CurrentArguments = New List(Of String)()


        ' An entry named targetclass always comes first and collects every argument before the
        ' first -c, so ["x","-c","Open","a"] gives (targetclass,[x]) then (open,[a]).
        CommandName = "targetclass"
        commandSequence.Add(New Tuple(Of String, List(Of String))(CommandName, New List(Of String)()))

        For Each arg In CmdArgs
            If CollectingArgument Then
                CollectingArgument = False
                CommandName = arg.ToLower()
                commandSequence.Add(New Tuple(Of String, List(Of String))(CommandName, New List(Of String)()))
            ElseIf arg = "-c" Then
                CollectingArgument = True
            Else
                If Not CommandName = "" Then
                    commandSequence.ElementAt(commandSequence.Count - 1).Item2.Add(arg)
                End If
            End If
        Next
    End Sub

    Public Function getCurrentCommandParameters() As List(Of String)
        ' Reads index commandPosition - 1, so calling this before any getNextCommandName reads
        ' index -1 and throws ArgumentOutOfRangeException.
        Return commandSequence.ElementAt(commandPosition - 1).Item2
    End Function

    Public Function isSingleCommandValue(value As List(Of String)) As Boolean
        If (value.Count() = 1) Then Return True
        Return False
    End Function

    Public Function getAsSingleCommandValue(value As List(Of String)) As String
        Dim singlevalue As String = ""
        For Each item In value
            ' Joins the values with single spaces, so ["a","b"] gives "a b" and an empty list
            ' gives "".
            If Not singlevalue = "" Then singlevalue += " "
            singlevalue += item
        Next
        Return singlevalue
    End Function

End Class
