' Stand-in for ADODB.Stream (see the README), found by CreateObject("ADODB.Stream"): a binary
' stream that is written and saved to a file. Not ADODB.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace ADODB
    <ProgId("ADODB.Stream")>
    Public Class Stream
        Private buffer As MemoryStream
        Public Property Type As Integer = 2

        Public Sub Open()
            buffer = New MemoryStream
        End Sub

        Public Sub Write(Buffer As Object)
            Dim bytes As Byte() = CType(Buffer, Byte())
            Me.buffer.Write(bytes, 0, bytes.Length)
        End Sub

        ''' <summary>Refuses an existing file, as ADODB does by default (adSaveCreateNotExist).</summary>
        Public Sub SaveToFile(FileName As String)
            If File.Exists(FileName) Then Throw New COMException("Write to file failed.")
            File.WriteAllBytes(FileName, buffer.ToArray())
        End Sub

        Public Sub Close()
            buffer = Nothing
        End Sub
    End Class
End Namespace
