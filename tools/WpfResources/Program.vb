' Writes a ResourceSet whose keys are the files' lower-case paths relative to the base folder
' (resources/bg_toggle_32.png) and whose values are the files' bytes as streams.
' Usage: WpfResources <output.resources> <base folder> <file>...
Imports System.IO
Imports System.Resources

Module Program
    Function Main(args As String()) As Integer
        Using writer As New ResourceWriter(args(0))
            For Each file In args.Skip(2)
                Dim key = Path.GetRelativePath(args(1), file).Replace("\", "/").ToLowerInvariant()
                writer.AddResource(key, New MemoryStream(IO.File.ReadAllBytes(file)))
            Next
        End Using
        Return 0
    End Function
End Module
