' Reads switches and file names from the command line, gets a converter for the requested type
' (pnml unless a type= switch is given), then converts each named file, or standard input if none,
' to standard output. Each file becomes console input in turn, so one stdin path serves both
' cases.
Imports System.IO

Public Module Main

	<STAThread()> Sub Main()
		Try
			Dim parts() As String = Command.Split(" ".ToCharArray())

			'evaluate the arguments first

			Dim files As New ArrayList
			Dim toext As String = "pnml"
			For Each part As String In parts
				' Repeated spaces leave empty parts, which are skipped.
				If part.Length = 0 Then
				ElseIf part.StartsWith("/") OrElse part.StartsWith("-") Then
					Dim opt As String = part.Substring(1)
					If opt.ToLower.StartsWith("type=") Then
						' For example, -type=png and /TYPE=PNG both give png.
						toext = opt.ToLower.Substring(5)
					End If
				Else
					files.Add(part)
				End If
			Next

			'what file to output to?
			Dim converter As PnmlConverter = PnmlConverter.Outputting(toext)
			If converter Is Nothing Then
				Console.Error.WriteLine("Fatal error: no converter defined for the file type defined by extension " & toext)
				Return
			End If

			If files.Count = 0 Then
				converter.ConvertedStdinToStdout()
				Return
			End If

			For Each file As String In files
				Console.SetIn(New StreamReader(file))
				converter.ConvertedStdinToStdout()
				Console.In.Close()
			Next

		Catch e As Exception
			Console.Error.WriteLine("Fatal error: " & e.Message)
		End Try
	End Sub

End Module
