Imports System.Configuration.Install
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.AccessControl
Imports System.ServiceProcess
Imports System.Text
Imports System.Timers
Imports TreeksLicensingLibrary2

Public Class MultipartPart

	Public Property ContentType As String
	Public Property Filename As String
	Public Property FileData As Byte()

	Public Sub New(contentType As String, filename As String, fileData As Byte())
		Me.ContentType = contentType
		Me.Filename = filename
		Me.FileData = fileData
	End Sub

End Class
Public Class MultipartFormDataParser
	Implements IDisposable

	Private disposed As Boolean = False

	Public Property Parts As New List(Of MultipartPart)

	Public Property Success() As Boolean

	Public Property FormFields As New Dictionary(Of String, String)

	Public Sub Parse(stream As Stream, encoding As Encoding)
		Success = False
		stream.Seek(0, SeekOrigin.Begin) ' Ensure stream is at the beginning

		Dim data As Byte() = ToByteArray(stream)
		Dim contentBlock As String = encoding.GetString(data)
		' The "--" prefix makes the split match delimiter lines. With no "boundary=" found, the
		' boundary comes from the body's first line, and a body without one splits on every "--".
		Dim boundary As String = "--" & GetBoundary(contentBlock)
		' RemoveEmptyEntries drops the empty text before the first delimiter. The closing "--"
		' remains as a part with no headers, and ProcessFormField's Try logs its failed lookup.
		Dim parts As String() = contentBlock.Split({boundary}, StringSplitOptions.RemoveEmptyEntries)

		For Each part As String In parts
			Dim headers As Dictionary(Of String, String) = ExtractHeaders(part)

			If IsFilePart(headers) Then
				ProcessFilePart(part, headers, data, encoding)
			Else
				ProcessFormField(part, headers)
			End If
		Next

		' An empty body or unparsed parts leave Success False.
		If (Me.Parts.Count > 0 Or Me.FormFields.Count > 0) Then Success = True

	End Sub

	' Get boundary from the content type header
	Private Function GetBoundary(content As String) As String
		Dim boundaryRegex As New Text.RegularExpressions.Regex("boundary=(?<boundary>.*)")
		Dim match As Text.RegularExpressions.Match = boundaryRegex.Match(content)
		If match.Success Then
			Return match.Groups("boundary").Value.Trim()
		End If
		If content.StartsWith("--") AndAlso content.Contains(vbCrLf) Then Return content.Substring(2, content.IndexOf(vbCrLf) - 2)
		Return String.Empty
	End Function

	' Extract headers from part
	Private Function ExtractHeaders(section As String) As Dictionary(Of String, String)
		Dim headers As New Dictionary(Of String, String)
		Dim idx As Integer = section.IndexOf(vbCrLf & vbCrLf)
		If idx = -1 Then Return headers

		Dim headersPart As String = section.Substring(0, idx)
		Dim headerLines As String() = headersPart.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

		For Each line As String In headerLines
			Dim splitIdx As Integer = line.IndexOf(":"c)
			If splitIdx <> -1 Then
				Dim key As String = line.Substring(0, splitIdx).Trim()
				Dim value As String = line.Substring(splitIdx + 1).Trim()

				' The first occurrence of a header wins, and names are case-sensitive, so
				' "content-disposition" is not matched later.
				If Not headers.ContainsKey(key) Then headers.Add(key, value)
			End If
		Next
		Return headers
	End Function

	' Determine if the part is a file
	Private Function IsFilePart(headers As Dictionary(Of String, String)) As Boolean
		' Any filename=" marks a file part, even an empty name.
		Return headers.ContainsKey("Content-Disposition") AndAlso headers("Content-Disposition").Contains("filename=""")
	End Function

	' Process file part
	Private Sub ProcessFilePart(section As String, headers As Dictionary(Of String, String), data As Byte(), encoding As Encoding)
		' Extract the file name from the Content-Disposition header
		Dim filenameMatchRegex As New System.Text.RegularExpressions.Regex("filename=""(?<filename>.*?)""")
		Dim filenameMatch As System.Text.RegularExpressions.Match = filenameMatchRegex.Match(headers("Content-Disposition"))
		If filenameMatch.Success Then
			Dim filename As String = filenameMatch.Groups("filename").Value.Trim()

			' Get the Content-Type
			Dim contentType As String = If(headers.ContainsKey("Content-Type"), headers("Content-Type"), Nothing)

			' Determine the start and length of the file data within the original byte array, from
			' the place of this part's own header lines
			Dim partStart As Integer = IndexOfBytes(data, encoding.GetBytes(section.Substring(0, section.IndexOf(vbCrLf & vbCrLf))))
			If partStart < 0 Then Return
			Dim headerEnd As Integer = IndexOfBytes(data, New Byte() {13, 10, 13, 10}, partStart)
			If headerEnd < 0 Then Return
			Dim startOfFileData As Integer = headerEnd + 4
			' The end marker is CR LF followed by the two '-' bytes of the next delimiter. For example,
			' a blank line at 100 and a marker at 154 give data from 104 and 50 copied bytes.
			Dim endOfFileData As Integer = IndexOfBytes(data, New Byte() {13, 10, 45, 45}, startOfFileData)
			If endOfFileData < startOfFileData OrElse endOfFileData > data.Length Then Return

			' Extract file data as byte array
			Dim fileData(endOfFileData - startOfFileData - 1) As Byte
			Buffer.BlockCopy(data, startOfFileData, fileData, 0, fileData.Length)

			' Add the part to the list
			Me.Parts.Add(New MultipartPart(contentType, filename, fileData))
		End If
	End Sub


	Public Function IndexOfBytes(data As Byte(), pattern As Byte(), Optional start As Integer = 0) As Integer
		' The upper limit keeps i + j inside data; data shorter than the pattern returns -1.
		For i As Integer = start To data.Length - pattern.Length
			Dim match As Boolean = True
			For j As Integer = 0 To pattern.Length - 1
				If data(i + j) <> pattern(j) Then
					match = False
					Exit For
				End If
			Next
			If match Then
				Return i
			End If
		Next
		Return -1 ' Not found
	End Function

	' Process form field part
	Private Sub ProcessFormField(section As String, headers As Dictionary(Of String, String))
		Try
			Dim nameRegex As New Text.RegularExpressions.Regex("name=""(?<name>.*?)""")
			Dim nameMatch As Text.RegularExpressions.Match = nameRegex.Match(headers("Content-Disposition"))

			If nameMatch.Success Then
				Dim name As String = nameMatch.Groups("name").Value.Trim()
				Dim valueIdx As Integer = section.IndexOf(vbCrLf & vbCrLf) + 4

				If valueIdx >= 0 AndAlso valueIdx < section.Length Then
					' Strips the line break and dashes left before the next delimiter.
					Dim value As String = section.Substring(valueIdx).TrimEnd((vbCrLf & "-").ToCharArray())
					' Add the value if the key does not exist
					If FormFields.ContainsKey(name) Then
						Console.WriteLine("Duplicate form field name encountered: " & name)
					Else
						FormFields.Add(name, value)
					End If
				Else
					Console.WriteLine("Start index for form field value is out of bounds.")
				End If
			Else
				Console.WriteLine("Form field name pattern not matched.")
			End If
		Catch ex As Exception
			Console.WriteLine("An error occurred while processing form field: " & ex.Message)
		End Try
	End Sub

	' Convert Stream to Byte array
	Private Function ToByteArray(stream As Stream) As Byte()
		Using memoryStream As New MemoryStream()
			stream.CopyTo(memoryStream)
			Return memoryStream.ToArray()
		End Using
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code. Put cleanup code in Dispose(disposing As Boolean).
		Dispose(True)

		' Suppress garbage collector from calling the destructor for this object.
		GC.SuppressFinalize(Me)
	End Sub

	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposed Then
			If disposing Then
				' Dispose of managed resources here.
				' This is where you free up the memory used by your managed resources.
				' For example, close any file streams or database connections here.
				Parts.Clear()
				' After Dispose both collections are Nothing; the disposed flag makes a second
				' call do nothing.
				Me.Parts = Nothing
				FormFields.Clear()
				Me.FormFields = Nothing

			End If
			Me.disposed = True
		End If
	End Sub


End Class
