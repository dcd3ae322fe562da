Imports System.IO
Imports System.Text

''' <summary>
''' Writes the page's string resource: the plain markup file cut into chunks at each line that holds
''' only &lt;!--#chunk--&gt;, each chunk padded with spaces to its size (where it holds
''' &lt;!--#pad--&gt;, else at its end), as the one resource (type 101, name 101) of a Win32 .res
''' file.
''' Usage: PageResource markup-file size;size;... output.res
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        Dim text As String = File.ReadAllText(args(0)).Replace(vbCrLf, vbLf)
        Dim chunks() As String = text.Split(New String() {vbLf & "<!--#chunk-->" & vbLf}, StringSplitOptions.None)
        Dim sizes() As String = args(1).Split(";"c)
        If chunks.Length <> sizes.Length Then
            Console.Error.WriteLine(args(0) & ": error: " & chunks.Length & " chunks, " & sizes.Length & " expected")
            Return 1
        End If
        Dim data As New MemoryStream()
        For i As Integer = 0 To chunks.Length - 1
            Dim chunk As String = If(chunks(i).Contains("<!--#pad-->"), chunks(i), chunks(i) & "<!--#pad-->")
            Dim size As Integer = Integer.Parse(sizes(i))
            Dim length As Integer = Encoding.UTF8.GetByteCount(chunk) - "<!--#pad-->".Length
            If length > size Then
                Console.Error.WriteLine(args(0) & ": error: chunk " & (i + 1) & " is " & length & " bytes, more than " & size)
                Return 1
            End If
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(chunk.Replace("<!--#pad-->", New String(" "c, size - length)))
            data.Write(bytes, 0, bytes.Length)
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(args(2))))
        Using w As New BinaryWriter(File.Create(args(2)))
            ' A .res file starts with an empty entry; each entry is a 32-byte header (data size,
            ' header size, type and name as ordinals, data version, flags, language, version,
            ' characteristics), then its data padded to 4 bytes.
            WriteHeader(w, 0, 0, 0)
            WriteHeader(w, CInt(data.Length), 101, &H30)
            w.Write(data.ToArray())
            For p As Long = data.Length To ((data.Length + 3) \ 4) * 4 - 1
                w.Write(CByte(0))
            Next
        End Using
        Return 0
    End Function

    Private Sub WriteHeader(ByVal w As BinaryWriter, ByVal dataSize As Integer, ByVal ordinal As Integer, ByVal flags As Integer)
        w.Write(dataSize)
        w.Write(32)
        For k As Integer = 1 To 2
            w.Write(CUShort(&HFFFF))
            w.Write(CUShort(ordinal))
        Next
        w.Write(0)
        w.Write(CUShort(flags))
        w.Write(CUShort(0))
        w.Write(0)
        w.Write(0)
    End Sub

End Module
