''' <summary>Where the program is installed.</summary>
Public Module Installation

    ''' <summary>Full path of <c>relPath</c> (written with either separator) in the folder of the
    ''' running program's assemblies.</summary>
    Public Function FullPathToFile(ByVal relPath As String) As String
        Dim local As String = relPath.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
        Return Path.Combine(AppContext.BaseDirectory, local)
    End Function

End Module
