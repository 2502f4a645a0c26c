Imports Word = Microsoft.Office.Interop.Word

Public Class WinApiTests

    <Fact>
    Public Sub ClipboardAndSelectionReachTheirFiles()
        Dim dir = NewFolder()
        Dim file = WriteSample(dir)
        Dim control As il_gw3.WordControl = Nothing
        Dim closing = Captured(Sub()
                                   control = New il_gw3.WordControl
                                   control.openDocument(file, "", False)
                                   control.closeDocument()
                               End Sub)
        Assert.DoesNotContain("ERROR", closing)
        Assert.Contains("formats available on clipboard: {}%%%", Captured(Sub() il_gw3.Util.listAvailableClipboardFormats(0)))

        Dim doc = New Word.Application().Documents.Open(file)
        doc.InlineShapes(1).Select()
        doc.ActiveWindow.Selection.Copy()
        Assert.Contains("{Enhanced Meta-File Picture}%%%", Captured(Sub() il_gw3.Util.listAvailableClipboardFormats(0)))

        Dim ok As Boolean
        Captured(Sub() control.openDocument(file, "", False))
        Captured(Sub() ok = control.saveClipboardToFormat(dir & "clip", "emf"))
        Assert.True(ok)
        Assert.Equal(doc.ActiveWindow.Selection.EnhMetaFileBits, IO.File.ReadAllBytes(dir & "clip.emf"))
        Assert.Contains("not supported by saveClipboardToFormat()", Captured(Sub() ok = control.saveClipboardToFormat(dir & "clip", "png")))
        Assert.False(ok)

        Captured(Sub() control.closeDocument())
        Captured(Sub() control.openDocument(file, "", False))
        Assert.Contains("we know there is no EMF", Captured(Sub() control.saveClipboardToFormat(dir & "none", "emf")))
        Assert.False(IO.File.Exists(dir & "none.emf"))

        Assert.DoesNotContain("ERROR", Captured(Sub() control.saveSelectionToFormat(dir & "sel", "EMF")))
        Assert.True(IO.File.Exists(dir & "sel.emf"))
        Assert.Contains("ERROR:... error for file " & dir & "sel.emf", Captured(Sub() ok = control.saveSelectionToFormat(dir & "sel", "EMF")))
        Assert.True(ok)

        Dim quitting = Captured(Sub() control.quitWord())
        Assert.Contains("word has quit", quitting)
        Assert.DoesNotContain("clipboard", quitting)
    End Sub

End Class
