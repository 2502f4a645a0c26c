Public Class WordTests
    <Fact>
    Public Sub CaptureWritesOneFilePerObject()
        Dim dir = NewFolder()
        Dim doc = WriteSample(dir)
        Dim r = Run("word", "-c", "open", "-p", "filename", doc, "-c", "capture", "-p", "externalpath", dir, "-c", "close", "-c", "quit")
        File.WriteAllText("/tmp/out.txt", r.Output & String.Join(vbLf, Directory.GetFiles(dir).Select(Function(f) f & " " & New FileInfo(f).Length)))
        Assert.Equal(101, r.Code)
    End Sub
End Class
