Imports Word = Microsoft.Office.Interop.Word

Public Class WinApiTests

    <Fact>
    Public Sub ClipboardAndSelectionReachTheirFiles()
        Dim dir = NewFolder()
        Dim file = WriteSample(dir)
        ' Construction, opening and closing run inside Captured so that their console output is
        ' discarded.
        Dim control As il_gw3.WordControl = Nothing
        Captured(Sub()
                     control = New il_gw3.WordControl
                     control.openDocument(file, "", False)
                     control.closeDocument()
                 End Sub)
        ' closing the document emptied the clipboard
        Assert.Contains("formats available on clipboard: {}%%%", Captured(Sub() il_gw3.Util.listAvailableClipboardFormats(0)))
        ' ok starts True, so a False afterwards can only come from the call.
        Dim ok As Boolean = True
        Assert.Contains("we know there is no EMF", Captured(Sub() ok = control.saveClipboardToFormat(dir & "none", "emf")))
        Assert.False(ok)
        Assert.False(IO.File.Exists(dir & "none.emf"))

        ' A separate Word instance selects and copies the picture, which puts an EMF on the
        ' clipboard.
        Dim doc = New Word.Application().Documents.Open(file)
        doc.InlineShapes(1).Select()
        doc.ActiveWindow.Selection.Copy()
        Assert.Contains("{Enhanced Meta-File Picture}%%%", Captured(Sub() il_gw3.Util.listAvailableClipboardFormats(0)))
        ok = True
        ' Even with EMF data present, a PNG target is refused by format.
        Assert.Contains("not supported by saveClipboardToFormat()", Captured(Sub() ok = control.saveClipboardToFormat(dir & "clip", "png")))
        Assert.False(ok)

        Captured(Sub() control.openDocument(file, "", False))
        Assert.DoesNotContain("ERROR", Captured(Sub() control.saveSelectionToFormat(dir & "sel", "EMF")))
        Assert.True(IO.File.Exists(dir & "sel.emf"))
        ' Saving again to the same name, with sel.emf already present, reports an error for that
        ' file and returns False.
        Assert.Contains("ERROR:... error for file " & dir & "sel.emf", Captured(Sub() ok = control.saveSelectionToFormat(dir & "sel", "EMF")))
        Assert.False(ok)
    End Sub

End Class
