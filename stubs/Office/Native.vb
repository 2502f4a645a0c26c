' Stand-in helpers shared by the Word and PowerPoint stand-ins (see the README): the placeholder
' metafile that they copy and paste, and the clipboard of the Windows-DLL stand-in (stubs/winapi).
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Core

    ''' <summary>A blank enhanced metafile: a header record whose bounds (pixels at 96 dpi) and
    ''' frame (0.01 mm) give the size, and an end-of-file record.</summary>
    Friend Module Metafile
        Public Function Placeholder(widthPt As Single, heightPt As Single) As Byte()
            widthPt = Math.Max(1, widthPt)
            heightPt = Math.Max(1, heightPt)
            Using ms As New MemoryStream, w As New BinaryWriter(ms)
                For Each v In New Integer() {1, 88, 0, 0, CInt(widthPt * 96 / 72), CInt(heightPt * 96 / 72),
                                             0, 0, CInt(widthPt * 2540 / 72), CInt(heightPt * 2540 / 72), &H464D4520, &H10000, 108, 2}
                    w.Write(v)
                Next
                w.Write(CShort(1))
                w.Write(CShort(0))
                For Each v In New Integer() {0, 0, 0, 1920, 1080, 508, 286, 14, 20, 0, 16, 20}
                    w.Write(v)
                Next
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>The frame of a metafile, in points.</summary>
        Public Function FrameSize(bytes As Byte()) As SizeF
            Dim l = BitConverter.ToInt32(bytes, 24), t = BitConverter.ToInt32(bytes, 28)
            Dim r = BitConverter.ToInt32(bytes, 32), b = BitConverter.ToInt32(bytes, 36)
            Return New SizeF(CSng((r - l) * 72 / 2540.0), CSng((b - t) * 72 / 2540.0))
        End Function
    End Module

    Friend Module Clipboard
        Private Const CF_ENHMETAFILE As Long = 14
        <DllImport("winapi")> Private Function OpenClipboard(hwnd As Long) As Long
        End Function
        <DllImport("winapi")> Private Function CloseClipboard() As Long
        End Function
        <DllImport("winapi")> Private Function EmptyClipboard() As Long
        End Function
        <DllImport("winapi")> Private Function SetClipboardData(format As Long, handle As Long) As Long
        End Function
        <DllImport("winapi")> Private Function GetClipboardData(format As Long) As Long
        End Function
        <DllImport("winapi")> Private Function SetEnhMetaFileBits(size As Long, bytes As Byte()) As Long
        End Function
        <DllImport("winapi")> Private Function GetEnhMetaFileBits(handle As Long, size As Long, buffer As Byte()) As Long
        End Function

        Public Sub PutMetafile(bytes As Byte())
            If OpenClipboard(0) = 0 Then Throw New COMException("The clipboard cannot be opened")
            EmptyClipboard()
            SetClipboardData(CF_ENHMETAFILE, SetEnhMetaFileBits(bytes.Length, bytes))
            CloseClipboard()
        End Sub

        ''' <summary>The clipboard's metafile, or Nothing.</summary>
        Public Function GetMetafile() As Byte()
            If OpenClipboard(0) = 0 Then Throw New COMException("The clipboard cannot be opened")
            Try
                Dim h As Long = GetClipboardData(CF_ENHMETAFILE)
                If h = 0 Then Return Nothing
                Dim buffer(CInt(GetEnhMetaFileBits(h, 0, Nothing)) - 1) As Byte
                GetEnhMetaFileBits(h, buffer.Length, buffer)
                Return buffer
            Finally
                CloseClipboard()
            End Try
        End Function
    End Module

End Namespace
