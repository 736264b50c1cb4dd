Imports System.Drawing
Imports System.Xml
Imports pn=PNML
Imports pnio=PNMLIO.PNMLIO
Imports pndr=PNMLImaging.Imager
Imports pnut=PNMLImaging.Utilities
Imports pni=PNMLUtilities.PNMLInfo

Public MustInherit Class PnmlConverter

	'converts the input stream of PNML to a certain form and writes it to
	'stdout
	Sub ConvertedStdinToStdout()
		Dim doc As pn.PNMLDocument
		Try
			Dim reader As New XmlTextReader(Console.In)
			' External DTDs and entities referenced by the input are not fetched, so only the
			' markup given is read.
			reader.XmlResolver = Nothing
			doc = pnio.Import(reader)
		Catch e As Exception
			Console.Error.WriteLine("Problems reading the input: " & e.Message)
			Return
		End Try
		' A missing document produces no output and no error message.
		If doc Is Nothing Then
			Return
		End If
		ToStdout(doc)
	End Sub

	Protected MustOverride Sub ToStdout(ByVal doc As pn.PNMLDocument)
	Public MustOverride ReadOnly Property MimeType() As String

	Public Shared ReadOnly Property Outputting(ByVal ext As String) As PnmlConverter
		Get
			' The pnml and pim converters are built once, on first request, and the same
			' instance is returned on later calls; a bitmap converter is built for each request,
			' for the extension asked for.
			Select Case ext
				Case "pnml"
					Static pnmlInstance As New Pnml2PnmlConverter
					Return pnmlInstance
				Case "pim"
					Static pimInstance As New Pnml2PimConverter
					Return pimInstance
				Case Else
					Return New Pnml2BitmapConverter(ext)
			End Select
		End Get
	End Property

End Class

Public Class Pnml2PnmlConverter
	Inherits PnmlConverter

	Public Overrides ReadOnly Property MimeType() As String
		Get
			Return "text/pnml+xml"
		End Get
	End Property

	Protected Overrides Sub ToStdout(ByVal doc As pn.PNMLDocument)
		' No byte order mark, so that the output can be piped back in.
		Dim writer As New XmlTextWriter(Console.OpenStandardOutput, New System.Text.UTF8Encoding(False))
		writer.Formatting = Formatting.Indented
		pnio.Export(doc, writer)
		writer.Close()
	End Sub

End Class

Public Class Pnml2PimConverter
	Inherits PnmlConverter

	Public Overrides ReadOnly Property MimeType() As String
		Get
			Return "text/pim"
		End Get
	End Property

	Protected Overrides Sub ToStdout(ByVal doc As pn.PNMLDocument)
		Dim trans As New pn.Collections.PNMLTransitions()
		trans.AddRange(doc.trans)
		Dim places As New pn.Collections.PNMLPlaces()
		places.AddRange(doc.place)
		Dim stream As System.IO.TextWriter = Console.Out
		stream.WriteLine("PIM 1.0")
		stream.WriteLine("# created with Pnml2Pim, VB.NET version")
		stream.WriteLine()

		'write number of places
		stream.WriteLine("# number of places:")
		stream.WriteLine(places.Count)
		stream.WriteLine()

		' write number of transitions
		stream.WriteLine("# number of transitions:")
		stream.WriteLine(trans.Count)
		stream.WriteLine()

		'initial marking
		stream.WriteLine("# initial marking:")
		' Places are always walked in the same collection order, so each column of the input
		' and output rows matches the marking column at the same position.
		For Each place As pn.PNMLPlace In places
			stream.Write(place.Marking.Count & " ")
		Next
		stream.WriteLine()
		stream.WriteLine()

		stream.WriteLine("# inputs, one line per transition:")
		' One row per transition, holding how many times each place occurs in its pre-bag;
		' absent places give 0.
		For Each t As pn.PNMLTransition In trans
			Dim bag As pn.Collections.IPNMLPlaceBagRO = t.PreDerefBag
			For Each place As pn.PNMLPlace In places
				stream.Write(bag.Count(place) & " ")
			Next
			stream.WriteLine()
		Next
		stream.WriteLine()
		stream.WriteLine("# outputs, one line per transition:")
		For Each t As pn.PNMLTransition In trans
			Dim bag As pn.Collections.IPNMLPlaceBagRO = t.PostDerefBag
			For Each place As pn.PNMLPlace In places
				stream.Write(bag.Count(place) & " ")
			Next
			stream.WriteLine()
		Next
		' Flushed, not closed: the same standard output takes the result of the next file.
		stream.Flush()
	End Sub

End Class


Class Pnml2BitmapConverter
	Inherits PnmlConverter

	Sub New(ByVal fileExt As String)
		' Lowercased so that the MIME type and format lookup agree, e.g. "PNG" gives
		' "image/png".
		_extension = fileExt.ToLower
	End Sub

	Protected Overrides Sub ToStdout(ByVal doc As pn.PNMLDocument)
		Dim bm As Bitmap = pndr.BitmapWithNet(doc, False)
		Dim stream As System.IO.Stream = Console.OpenStandardOutput
		' Saved through memory, since some encoders (TIFF) seek, which standard output cannot.
		Dim buffer As New System.IO.MemoryStream
		' The format lookup takes a dotted extension, e.g. "png" becomes ".png".
		bm.Save(buffer, pnut.ImageFormat("." & _extension))
		buffer.WriteTo(stream)
		stream.Close()
	End Sub

	Public Overrides ReadOnly Property MimeType() As String
		Get
			Select Case _extension
				Case "ps", "eps"
					Return "application/postscript"
				Case Else
					Return "image/" & _extension
			End Select
		End Get
	End Property


	Private _extension As String

End Class
