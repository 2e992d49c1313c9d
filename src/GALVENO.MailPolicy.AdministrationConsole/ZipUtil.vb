Imports System.IO.Compression
Imports System.IO

''' <summary>
''' Compresses one file to gzip format and restores it again. Both methods hold the whole file
''' content in memory at once.
''' </summary>
Public Class ZipUtil

    ''' <summary>
    ''' Throws FileNotFoundException before opening anything if the source is missing.
    ''' FileMode.Create overwrites an existing destination file.
    ''' </summary>
    Public Sub CompressFile(ByVal sourceFile As String, ByVal destinationFile As String)
        ' make sure the source file is there
        If File.Exists(sourceFile) = False Then
            Throw New System.IO.FileNotFoundException()
        End If
        ' holds the bytes that are the source file
        Dim InputBytes() As Byte = Nothing
        ' declare the compression stream
        Dim DefStream As GZipStream = Nothing
        ' the file streams to handle the input and output files
        Dim output As FileStream = Nothing
        Dim input As FileStream = Nothing
        ' Only ApplicationException is caught and shown in a message box. IO and other exceptions
        ' reach the caller after the Finally block has closed the streams.
        Try
            ' open the source file
            input = New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' initialize the byte array to be the size of the source file
            ReDim InputBytes(input.Length - 1)
            ' read the entire source file
            input.Read(InputBytes, 0, InputBytes.Length)
            ' create the output file
            output = New FileStream(destinationFile, FileMode.Create, FileAccess.Write)
            ' set the output stream as the stream for the compressed file to be written to
            DefStream = New GZipStream(output, CompressionMode.Compress, True)
            ' write the compressed file to the output stream
            DefStream.Write(InputBytes, 0, InputBytes.Length)
        Catch ex As ApplicationException
            MessageBox.Show(ex.Message, "An Error occured during compression", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        Finally
            ' close all the streams to decrement the reference count and avoid potential resource leakage
            If input IsNot Nothing Then
                input.Close()
            End If
            ' The GZipStream must close before output. It was created with leaveOpen True, so
            ' closing it writes the remaining compressed data and the gzip trailer into output
            ' without closing output. Closing output first would cut that data off.
            If DefStream IsNot Nothing Then
                DefStream.Close()
            End If
            If output IsNot Nothing Then
                output.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Throws FileNotFoundException if the source is missing. FileMode.Create overwrites an
    ''' existing destination file.
    ''' </summary>
    Public Sub DecompressFile(ByVal sourceFile As String, ByVal destinationFile As String)
        ' check if the source file exists
        If File.Exists(sourceFile) = False Then
            Throw New System.IO.FileNotFoundException()
        End If
        ' declare a gzip stream
        Dim DefStream As GZipStream = Nothing
        ' declare the input and output streams
        Dim output As FileStream = Nothing
        Dim input As FileStream = Nothing

        ' holds the uncompressed bytes read from the gzip stream
        Dim dataRead() As Byte = Nothing
        Try
            ' open the input stream
            input = New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' instantiate the gzip stream
            DefStream = New GZipStream(input, CompressionMode.Decompress, True)
            ' collect all uncompressed bytes from the gzip stream, growing as needed
            Dim uncompressed As New MemoryStream()
            ' Reads the data 100 bytes at a time. The loop ends when Read returns 0 at the end of
            ' the stream, so an empty payload produces an empty destination file.
            Dim chunk(99) As Byte
            Dim TotalBytesRead As Integer = 0
            Do
                'read up to 100 bytes from the gzip stream
                Dim BytesRead As Integer = DefStream.Read(chunk, 0, chunk.Length)
                If BytesRead = 0 Then
                    Exit Do
                End If
                uncompressed.Write(chunk, 0, BytesRead)
                ' TotalBytesRead always equals the MemoryStream's length, so the write below
                ' covers the whole array.
                TotalBytesRead += BytesRead
            Loop
            dataRead = uncompressed.ToArray()
            ' create the output file stream(uncompressed)
            output = New FileStream(destinationFile, FileMode.Create)
            ' now just write the rest
            output.Write(dataRead, 0, TotalBytesRead)
            ' flush
            output.Flush()
        Catch ex As ApplicationException
            MessageBox.Show(ex.Message, "An Error occured during compression", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        Finally
            ' close all the streams to avoid leakage
            If input IsNot Nothing Then
                input.Close()
            End If
            If DefStream IsNot Nothing Then
                DefStream.Close()
            End If
            If output IsNot Nothing Then
                output.Close()
            End If
        End Try
    End Sub

End Class
