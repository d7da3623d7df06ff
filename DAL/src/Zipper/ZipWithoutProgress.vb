' The program's Zipper library, which the repository does not hold, written here from its caller
' (FileUtils.GenerateFullMemoryDump, whose old dumps are kept as .gz).
Imports System.IO
Imports System.IO.Compression

Namespace Global.Zipper
    Public Class ZipWithoutProgress
        ''' <summary>
        ''' Compresses the file to filename.gz beside it, keeping the original, and returns the
        ''' archive's path.
        ''' </summary>
        Public Shared Function Zip(filename As String) As String
            Dim zipFn = filename & ".gz"
            Using src = File.OpenRead(filename), dest = File.Create(zipFn), gz As New GZipStream(dest, CompressionLevel.Optimal)
                src.CopyTo(gz)
            End Using
            Return zipFn
        End Function
    End Class
End Namespace
