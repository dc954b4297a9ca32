' Builds a PDF file from an XML template and optionally sends it to a network printer.
' fromTemplate reads the page size, output folder and file name, then loads the template's named
' fonts and colours into the instance dictionaries through initFonts and initColors. It then walks
' the template's child elements in order, drawing background images, positioned text and images
' with iTextSharp. The output path and each text pass through documents.parseVars with the
' caller's data. Any exception is logged and gives a False result.
Option Compare Text
Imports iTextSharp
Imports System.IO
Imports System.Xml.Linq
Imports System.Text.RegularExpressions
Public Class PdfGenerator
	Private Shared m_strclassname As Object = "PDF"
	Private fs As FileStream
	''' <summary>
	''' Entries persist for the life of the instance, so a second fromTemplate call re-adds the same
	''' names and Add throws for any duplicate.
	''' </summary>
	Private fonts As New Dictionary(Of String, String)
	Private colors As New Dictionary(Of String, Integer())

	''' <summary>
	''' Converts millimetres to PDF points (72 per 25.4 mm), e.g. 210 mm gives 595.27, returned as
	''' the Integer 595.
	''' </summary>
	Private Function get_measure(ByVal millimetres As Integer) As Integer
		Return millimetres * 2.83464567
	End Function
	''' <summary>
	''' Open a document from an XML template
	''' </summary>
	''' <param name="tpl">XDocument of the template</param>
	''' <param name="data">Dictionnary of the datas to insert in the document</param>
	Public Function fromTemplate(ByRef tpl As XDocument, ByRef data As Dictionary(Of String, String)) As Boolean
		Try
			Dim filename As String = tpl.Element("document").Element("file").Attribute("name").Value
			Dim path As String = tpl.Element("document").Attribute("path").Value
			If Not Directory.Exists(path) Then Directory.CreateDirectory(path)
			Dim f As String = String.Format("{0}/{1}.pdf", path, filename)
			documents.parseVars(data, f)
			' FileMode.Create overwrites an existing PDF of the same name.
			fs = New FileStream(f, FileMode.Create)
			' Width and height are read as millimetre strings, converted implicitly to Integer and
			' scaled to points; margins are zero.
			Dim doc As New iTextSharp.text.Document(New iTextSharp.text.Rectangle(get_measure(tpl.Element("document").Element("template").Attribute("width").Value), get_measure(tpl.Element("document").Element("template").Attribute("height").Value)), 0, 0, 0, 0)
			Dim writer As iTextSharp.text.pdf.PdfWriter = iTextSharp.text.pdf.PdfWriter.GetInstance(doc, fs)
			doc.AddAuthor("GalbeRiaUtils")
			doc.AddCreator("GalbeRiaUtils")
			doc.AddKeywords("")
			doc.AddSubject("GalbeRiaUtils PDF")
			doc.AddTitle("GalbeRiaUtils PDF")
			doc.Open()
			initFonts(tpl.Element("document").Element("fonts"))
			initColors(tpl.Element("document").Element("colors"))
			For Each tag As XElement In tpl.Element("document").Element("template").Elements()
				' Tag names other than background, text and image are ignored.
				Select Case tag.Name.LocalName.ToLower
					Case "background"
						'add background image'
						Dim picpath As String = String.Format("{0}/{1}", tpl.Element("document").Attribute("path").Value, tag.Attribute("src").Value)
						If File.Exists(picpath) Then
							Dim pic As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(picpath)
							' Scale is a percentage, so "50" halves the image.
							If Not IsNothing(tag.Attribute("scale")) Then pic.ScalePercent(tag.Attribute("scale").Value)
							' Anchors the image at the page's bottom-left origin.
							pic.SetAbsolutePosition(0, 0)
							doc.Add(pic)
						Else
							mySYS.log.addlog(String.Format("Background image {0} does not exist!", picpath), clsLog.Level.ERROR, m_strclassname)
						End If
					Case "text"
						'Add text'
						Dim cb As iTextSharp.text.pdf.PdfContentByte = writer.DirectContent
						Dim stop_processing As Boolean = False
						If Not IsNothing(tag.Attribute("font")) Then
							Dim fontname As String = tag.Attribute("font").Value
							'set the font'
							If fonts.ContainsKey(fontname) Then
								' If the font file listed for this name is missing, the name
								' itself is retried as a CreateFont argument, and only if that
								' fails is the element skipped.
								If File.Exists(fonts(fontname)) Then
									cb.SetFontAndSize(iTextSharp.text.pdf.BaseFont.CreateFont(fonts.Item(fontname), iTextSharp.text.pdf.BaseFont.CP1252, iTextSharp.text.pdf.BaseFont.EMBEDDED), tag.Attribute("size").Value)
								Else
									mySYS.log.addlog(String.Format("Font {0} does not exist!", fonts(fontname)), clsLog.Level.ERROR, m_strclassname)
									Try
										cb.SetFontAndSize(iTextSharp.text.pdf.BaseFont.CreateFont(fontname, iTextSharp.text.pdf.BaseFont.CP1252, iTextSharp.text.pdf.BaseFont.EMBEDDED), tag.Attribute("size").Value)
									Catch ex As Exception
										mySYS.log.addlog(String.Format("Font {0} does not exist!", fontname), clsLog.Level.ERROR, m_strclassname)
										stop_processing = True
									End Try
								End If

							Else
								mySYS.log.addlog(String.Format("Font {0} Not defined", fontname), clsLog.Level.ERROR, m_strclassname)
								stop_processing = True
							End If
						End If
						If Not stop_processing Then
							cb.BeginText()

							'set the fill color'
							If Not IsNothing(tag.Attribute("color")) Then
								Dim color As String = tag.Attribute("color").Value
								If colors.ContainsKey(color) Then
									' Colour values are 0 to 255 integers checked by initColors.
									cb.SetRGBColorFill(colors.Item(color)(0), colors.Item(color)(1), colors.Item(color)(2))
								Else
									mySYS.log.addlog(String.Format("Color {0} not defined", color), clsLog.Level.ERROR, m_strclassname)
									' An undefined colour falls back to black, the same as when no
									' colour is given.
									cb.SetRGBColorFill(0, 0, 0)
								End If
							Else
								cb.SetRGBColorFill(0, 0, 0)
							End If
							' Unlike the page size, x and y are used as points with no millimetre
							' conversion.
							cb.SetTextMatrix(tag.Attribute("x").Value, tag.Attribute("y").Value)
							Dim strtext As String = tag.Value
							documents.parseVars(data, strtext)
							cb.ShowText(strtext) 'output text at current postition with current font'
							cb.EndText()
						Else
							cb = Nothing
						End If

					Case "image"
						'print image
						Dim picpath As String = String.Format("{0}/{1}", tpl.Element("document").Attribute("path").Value, tag.Attribute("src").Value)
						If File.Exists(picpath) Then
							Dim pic As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(picpath)
							If Not IsNothing(tag.Attribute("scale")) Then pic.ScalePercent(tag.Attribute("scale").Value)
							' As with text, x and y are points from the bottom-left corner.
							pic.SetAbsolutePosition(tag.Attribute("x").Value, tag.Attribute("y").Value)
							doc.Add(pic)
						Else
							mySYS.log.addlog(String.Format("Image {0} does not exist!", picpath), clsLog.Level.ERROR, m_strclassname)
						End If
				End Select

			Next
			' The document is closed before the writer and stream so the PDF is complete before it
			' is printed.
			doc.Close()
			writer.Close()
			fs.Close()
			Dim targetPrinter As XElement = tpl.Element("document").Element("printer")
			' A missing printer element or mode attribute throws and makes the call return False
			' even though the PDF has been written; "driver" mode does nothing.
			Select Case targetPrinter.Attribute("mode").Value.ToLower
				Case "lpr"
					' An lpr launch failure returns False, leaving the PDF on disk.
					If Not printer.SendToPrinter(f, targetPrinter.Attribute("ip").Value, targetPrinter.Attribute("queue").Value) Then Return False
				Case "driver"
			End Select
			targetPrinter = Nothing
			Return True
		Catch ex As Exception
			mySYS.log.addlog(ex.ToString, clsLog.Level.FATAL, m_strclassname)
			' Only the stream is released here; fs can be Nothing if the failure came before it
			' was opened.
			If Not IsNothing(fs) Then fs.Close()
			Return False
		End Try
	End Function
	Private Sub initColors(ByVal colors As XElement)
		Try
			' Accepts exactly three comma-separated values from 0 to 255 with no spaces, e.g.
			' "255,128,0"; "256,0,0" and "1, 2, 3" are rejected and logged.
			Dim pattern As String = "^(?:(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\,){2}(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)$"
			For Each color As XElement In colors.Elements
				Dim strcol As String = color.Attribute("rgb").Value
				Dim res = Regex.Match(strcol, pattern)
				If res.Success Then
					Dim strcols() As String = strcol.Split(","c)
					' Values are parsed as Single and converted to Integer when stored in the
					' Integer array.
					Dim cols() As Single = Array.ConvertAll(Of String, Single)(strcols, Function(str) Single.Parse(str))
					' A duplicate colour name throws here, and the catch ends processing of the
					' remaining colours.
					Me.colors.Add(color.Attribute("name").Value, {cols(0), cols(1), cols(2)})
				Else
					mySYS.log.addlog(String.Concat("Invalid color definition: ", strcol), clsLog.Level.ERROR, "SYSTEM")
				End If
			Next
		Catch ex As Exception
			mySYS.log.addlog(String.Concat("Error initializing colors: ", ex.ToString), clsLog.Level.FATAL, "SYSTEM")
		End Try
	End Sub
	Private Sub initFonts(ByVal fonts As XElement)
		Try
			For Each fontd As XElement In fonts.Elements
				' Font locations are not checked here; the text case checks that the file exists
				' when the font is used.
				Me.fonts.Add(fontd.Attribute("name").Value, fontd.Attribute("location").Value)
			Next
		Catch ex As Exception
			mySYS.log.addlog(String.Concat("Error initializing fonts: ", ex.ToString), clsLog.Level.FATAL, "SYSTEM")
		End Try

	End Sub
End Class
