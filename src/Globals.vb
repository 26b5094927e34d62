Public Module Globals
    ''' <summary>
    ''' The form's ResourceManager loads its strings from this assembly.
    ''' </summary>
    Public ReadOnly Assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
    Public ReadOnly AssemblyPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
    Public ReadOnly DirectoryPath As String = System.IO.Path.GetDirectoryName(AssemblyPath)
    ''' <summary>
    ''' WPF pack URI for files under Resources/ in the GarveDex assembly.
    ''' </summary>
    Public ReadOnly ImageBasePath As String = "pack://application:,,,/GarveDex;component/Resources/"
End Module
