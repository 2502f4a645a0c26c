Imports System.Drawing
Imports System.Drawing.Imaging

Public Class RunnerTests

    <Fact>
    Public Sub VersionAnswersTheHandshake()
        ' Runner.Main runs in-process through Support.Run; the exit code equals the value printed
        ' in the DATA line.
        Dim r = Run("version")
        Assert.Equal(217, r.Code)
        Assert.Contains("DATA.application/version:(value=217)%%%", r.Output)
        ' An unrecognised first argument gives -2, unlike the -102 that an unknown command inside
        ' a known class gives.
        Assert.Equal(-2, Run("nosuchclass").Code)
    End Sub

    <Fact>
    Public Sub InformationGivesTheRuntimeVersion()
        Dim r = Run("information", "-c", "environment")
        Assert.Equal(101, r.Code)
        ' Compares against this process's own Environment.Version, which holds because Main runs
        ' in the same process.
        Assert.Contains("DATA.information/environment:(version=" & Environment.Version.ToString() & ")", r.Output)
        Assert.Equal(-102, Run("information", "-c", "nosuchcommand").Code)
    End Sub

    ''' <summary>A copy of sleep under a name of the test's own (Linux keeps 15 characters of a
    ''' process name), so that killing by name ends only the test's own children.</summary>
    Private Const Sleeper As String = "ilgw3testsleep"

    <Fact>
    Public Sub ProcessHandlerListsAndKills()
        Dim dir = NewFolder()
        ' NewFolder's trailing slash lets the copy's path be built by plain concatenation.
        File.Copy("/bin/sleep", dir & Sleeper)
        Dim children As New List(Of Process)
        ' Every started child is recorded so that the Finally block can end any that failing
        ' assertions leave running for their 60 seconds.
        Dim start = Function()
                        children.Add(Process.Start(New ProcessStartInfo(dir & Sleeper, "60") With {.UseShellExecute = False}))
                        Return children.Last()
                    End Function
        Try
            Dim first = start()
            ' One run both lists processes by name and kills the first one by pid; the list output
            ' must show that pid.
            Dim r = Run("processhandler", "-c", "list", "-p", "objectname", Sleeper, "-c", "kill", "-p", "pid", first.Id.ToString())
            Assert.Equal(101, r.Code)
            Assert.Contains("(pid=" & first.Id & ")%%%", r.Output)
            ' WaitForExit(5000) returns False if the process still runs after five seconds, which
            ' fails the test instead of hanging it.
            Assert.True(first.WaitForExit(5000))

            Dim others = {start(), start()}
            ' Kill by objectname with no pid ends both remaining copies.
            Assert.Equal(101, Run("processhandler", "-c", "kill", "-p", "objectname", Sleeper).Code)
            Assert.All(others, Sub(p) Assert.True(p.WaitForExit(5000)))

            Dim last = start()
            ' The unknown command comes before the kill. The run returns -102 and the kill is not
            ' carried out, so the child must still be alive.
            Assert.Equal(-102, Run("processhandler", "-c", "nosuchcommand", "-c", "kill", "-p", "pid", last.Id.ToString()).Code)
            Assert.False(last.HasExited)
        Finally
            ' HasExited is checked as the Where enumerates, so only children still running are
            ' killed.
            For Each child In children.Where(Function(c) Not c.HasExited)
                child.Kill()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub ImageProcessorOpensAndSaves()
        Dim dir = NewFolder()
        Using bmp As New Bitmap(30, 20)
            bmp.Save(dir & "in.png", ImageFormat.Png)
        End Using
        ' One run opens the PNG and saves four copies; the last copy asks for an unknown image
        ' format.
        Dim r = Run("imageprocessor", "-c", "open", "-p", "filename", dir & "in.png",
                    "-c", "save", "-p", "filename", dir & "o.jpg", "-p", "imageformat", "jpg",
                    "-c", "save", "-p", "filename", dir & "o.bmp", "-p", "imageformat", "bmp",
                    "-c", "save", "-p", "filename", dir & "o.gif", "-p", "imageformat", "gif",
                    "-c", "save", "-p", "filename", dir & "o.x", "-p", "imageformat", "nosuchformat")
        Assert.Equal(101, r.Code)
        ' The open command reports the image size in pixels, 30 by 20 here.
        Assert.Contains("(width_px=30)%%%(height_px=20)", r.Output)
        ' The unknown format still produces a file, read back as PNG, and the run still returns
        ' 101.
        For Each pair In {("o.jpg", ImageFormat.Jpeg), ("o.bmp", ImageFormat.Bmp), ("o.gif", ImageFormat.Gif), ("o.x", ImageFormat.Png)}
            Using img = Image.FromFile(dir & pair.Item1)
                ' Formats are compared by Guid, which identifies the encoding of the file as read
                ' back.
                Assert.Equal(pair.Item2.Guid, img.RawFormat.Guid)
                Assert.Equal(New Size(30, 20), img.Size)
            End Using
        Next
        ' A missing input file gives -101, and an unknown command gives -102.
        Assert.Equal(-101, Run("imageprocessor", "-c", "open", "-p", "filename", dir & "missing.png").Code)
        Assert.Equal(-102, Run("imageprocessor", "-c", "nosuchcommand").Code)
    End Sub

    <Fact>
    Public Sub ParsersSplitCommandsAndGroupParameters()
        Dim commands As New il_gw3.CommandParser
        ' Words before the first -c form the target-class command, and command names come back
        ' lowercased ("OPEN" gives "open").
        commands.parseCommands({"Word", "extra", "-c", "OPEN", "-p", "FileName", "a", "b", "-c", "close"})
        Assert.Equal("targetclass", commands.getNextCommandName())
        ' The target class's words are joined with a space into one value.
        Assert.Equal("Word extra", commands.getAsSingleCommandValue(commands.getCurrentCommandParameters()))
        Assert.Equal("open", commands.getNextCommandName())
        Dim parameters As New il_gw3.ParameterParser
        ' Words before the first -p are dropped. Parameter names match case-insensitively, so both
        ' filename groups merge into "a b".
        parameters.parseParameters(New List(Of String) From {"dropped", "-p", "FileName", "a", "-p", "Types", "Table", "OMath", "-p", "empty", "-p", "filename", "b"})
        Assert.Equal("a b", parameters.getAsSingleParameterValue(parameters.getParameterValues("filename")))
        Assert.Equal({"table", "omath"}, parameters.getParameterValuesLowercase("types"))
        ' A parameter given with no values yields the default passed in.
        Assert.Equal("none", parameters.getAsSingleParameterValue(parameters.getParameterValues("empty"), "none"))
        Assert.Empty(parameters.getParameterValues("dropped"))
        Assert.Equal("close", commands.getNextCommandName())
        ' Past the last command, getNextCommandName returns an empty string rather than throwing.
        Assert.Equal("", commands.getNextCommandName())
    End Sub

End Class
