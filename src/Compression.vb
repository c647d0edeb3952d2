Imports System
Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Wraps GZipStream; the output is in gzip format.
''' </summary>
Public Class Compression

    ' According to MSDN (http://msdn.microsoft.com/en-us/library/system.io.compression.gzipstream.aspx)
    ' Compression/Decompression of streams can be done much more easier by using GZipStream common class.
    ' This class use .NET own compressor, so it is much safer to use than SharpZipLib

    ' Compress
    Public Shared Function compress(ByVal data As Byte()) As Byte()
        Dim ms As System.IO.MemoryStream = New MemoryStream(0)
        Dim def As GZipStream = New GZipStream(ms, System.IO.Compression.CompressionMode.Compress)

        def.Write(data, 0, data.Length)
        ' Close must come before ToArray so the remaining data and the gzip footer are written.
        ' ToArray still works on the closed MemoryStream.
        def.Close()

        Return ms.ToArray()
    End Function

    ' Decompress
    Public Shared Function decompress(ByVal data As Byte()) As Byte()

        ' Create new MemoryStream with data
        Dim ms As New IO.MemoryStream(data)

        ' Create new MemoryStream for extracted data, which will be returned
        Dim extracted As New IO.MemoryStream()

        ' GZipStream needs buffer (some kind of temporary storage for data besing processed)
        Dim buffer(4026) As Byte
        Dim n As Integer = 0

        ' Create new GZipStream with already compressed MemoryStream
        ' We need to add Using System.IO.Compression at the top of module
        Dim comped As New GZipStream(ms, System.IO.Compression.CompressionMode.Decompress)
        ' Loop until there is no readed data from comped stream
        ' This is classic way of unpacking from stream
        n = comped.Read(buffer, 0, buffer.Length)
        ' The buffer holds 4027 bytes because VB array bounds are inclusive. Read returns 0 only
        ' at the end of the data, and only the n bytes read are copied. Data that is not valid
        ' gzip throws from Read.
        While n <> 0
            extracted.Write(buffer, 0, n)
            n = comped.Read(buffer, 0, buffer.Length)
        End While
        comped.Close()

        ' Return extracted bytes
        Return extracted.ToArray()

    End Function
End Class
