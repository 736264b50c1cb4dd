''' <summary>Runs the built Pnml2Any as a user does, and finds the test files.</summary>
Module Run

    Public Function DataFile(ByVal name As String) As String
        Return Path.Combine(AppContext.BaseDirectory, "data", name)
    End Function

    ''' <summary>Standard output and standard error of Pnml2Any run with <c>args</c>, fed
    ''' <c>input</c> on standard input.</summary>
    Public Function Pnml2Any(ByVal args As String, Optional ByVal input As String = "") As (Output As Byte(), Errors As String)
        Dim start As New ProcessStartInfo("dotnet", """" & Path.Combine(AppContext.BaseDirectory, "Pnml2Any.dll") & """ " & args)
        start.WorkingDirectory = Path.Combine(AppContext.BaseDirectory, "data")
        start.RedirectStandardInput = True
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        Using p As Process = Process.Start(start)
            Dim errors = p.StandardError.ReadToEndAsync()
            p.StandardInput.Write(input)
            p.StandardInput.Close()
            Dim output As New MemoryStream
            p.StandardOutput.BaseStream.CopyTo(output)
            p.WaitForExit()
            Return (output.ToArray(), errors.Result)
        End Using
    End Function

    Public Function Pnml2AnyText(ByVal args As String, Optional ByVal input As String = "") As String
        Return Encoding.UTF8.GetString(Pnml2Any(args, input).Output)
    End Function

End Module
