' Drives an LCD signature pad through the SigPlus control for a host object that calls ProcessCmd
' with a command name and parameter rows, while the pad's PenUp event reports button presses. A
' usual sequence is LCDREFRESH to set the pad size and model, SETUPTOPAZTABLET to reset state and
' start the clock, LOADTEXT to wrap text into the Txt table, SIGNDOCUMENT to draw text pages and
' buttons, and WAITFOR to poll until PenUp raises EndWaitFor or time runs out. BINDDOCSIG and
' VERIFYSIG tie a saved signature to the bytes of a document in the temp folder. Option Compare
' Text makes every string "=" and "<>" here case-insensitive, so model names and mode words match
' in any case.
Option Compare Text

Public Class SigNetPlus
	''' <summary>
	''' Left margin in pixels for text lines, also the x position of the black-and-white cancel
	''' graphic.
	''' </summary>
	Const tMargin As Integer = 15
	''' <summary>
	''' One row per display line with LineNo running 1..N without gaps; LOADTEXT fills it and
	''' DisplayText reads it a page at a time.
	''' </summary>
	Dim Txt As DataTable
	Dim TxtKey As UniqueConstraint
	Friend MainClassObj As Object
	''' <summary>
	''' LastTxtLine is the LineNo of the last row shown, 0 meaning no page shown yet; xSize and
	''' ySize come from LCDREFRESH and every derived graphic and hot spot position uses them.
	''' </summary>
	Dim LastTxtLine As Short = 0, xSize As Short = 0, ySize As Short = 0
	''' <summary>
	''' Set only by LCDREFRESH when the size is 640x480 or 240x64; any other size keeps the earlier
	''' value.
	''' </summary>
	Dim TopazModel As String
	''' <summary>
	''' Row count of the first page, used by DisplayText to step back two pages.
	''' </summary>
	Dim PageLines As Short
	Dim DisplayedTxtHotSpots As Boolean
	Dim DisplayedTxt As Boolean
	Dim LoadedText As Boolean
	Dim TheFont As Font
	''' <summary>
	''' Base name for the .sig and .jpg files written to temp when OK is pressed; set by
	''' SIGNDOCUMENT.
	''' </summary>
	Dim GUIDFileName As String = ""
	Dim SignHereDisplayName As String = ""
	Dim SubSessionRAS As String = ""
	''' <summary>
	''' EndWaitForResult and EndWaitFor are the handshake between PenUp (or LCDREFRESH) and the
	''' WAITFOR polling loop.
	''' </summary>
	Dim EndWaitForResult As String = ""
	Dim EndWaitFor As Boolean = False
	''' <summary>
	''' Set by SETUPTOPAZTABLET; WAITFOR subtracts the seconds since then from its budget.
	''' </summary>
	Dim StartTime As DateTime

	''' <summary>
	''' Used with BeginInvoke so ShowMe and HideMe run on the form's thread when ProcessCmd is
	''' called from another thread.
	''' </summary>
	Private Delegate Sub ShowMeDel()
	Private Delegate Sub HideMeDel()
	Public Sub ShowMe()
		Try
			TopMost = True
			WindowState = System.Windows.Forms.FormWindowState.Normal
		Catch ex As Exception
		End Try
	End Sub
	Public Sub HideMe()
		Try
			TopMost = False
			WindowState = System.Windows.Forms.FormWindowState.Minimized
		Catch ex As Exception
		End Try
	End Sub
	''' <summary>
	''' iParent.DLLObject is set before ShowDialog because ShowDialog does not return while the form
	''' is open, so the caller reaches this instance only through that property; FormClosing cancels
	''' every close, so the dialog stays up for later calls.
	''' </summary>
	Public Sub New(ByVal iParentObj As Object, ByVal iParent As Object)
		Try
			MainClassObj = iParentObj
			iParent.DLLObject = Me
			InitializeComponent()

			' The table must exist before any LOADTEXT or DisplayText call.
			BuildTxtTable()

			MainClassObj.LogitMsg(3, "New SigPlusNet Class Created")
			ShowDialog()
		Catch ex As Exception
			MainClassObj.LogItMsg(1, "(6-0037) Error creating Object for Topaz.  The VIC exe must be run for the Topaz Signature Capture.")
		End Try
	End Sub
	Public Sub BuildTxtTable()
		Try
			Txt = New DataTable("vbDedicatedThread")
			Txt.Columns.Add("LineNo", Type.GetType("System.Int32"))
			Txt.Columns.Add("Txt", Type.GetType("System.String"))
			Txt.Columns.Add("BlankLn", Type.GetType("System.Int32"))
			' The unique constraint makes adding a second row with the same LineNo throw.
			TxtKey = New UniqueConstraint("A", New DataColumn() {Txt.Columns("LineNo")})
			Txt.Constraints.Add(TxtKey)
		Catch ex As Exception
			MainClassObj.LogItMsg(1, "6-0042", ex)
		End Try
	End Sub
	''' <summary>
	''' Cancelling the close keeps the instance alive; the pad is reset and the window only
	''' minimized.
	''' </summary>
	Private Sub SigNetPlus_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
		Try
			ResetHardware()
			e.Cancel = True
			TopMost = False
			WindowState = System.Windows.Forms.FormWindowState.Minimized
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Each hot spot id is tested in turn: 1 cancel and 2 OK come from DisplaySignHotSpots, 3 page
	''' up, 4 page down and 5 sign come from DisplayTxtHotSpots.
	''' </summary>
	Public Sub SigPlusPenUp(ByVal Sender As Object, ByVal e As EventArgs) Handles SigPlus.PenUp
		Try
			' Cancel resets the pad and wakes WAITFOR with "CANCEL".
			If SigPlus.KeyPadQueryHotSpot(1) > 0 Then 'Cancel Button
				Try
					ResetHardware()
					EndWaitForResult = "CANCEL"
					EndWaitFor = True
				Catch ex As Exception
					MainClassObj.LogItMsg(1, "6-0038", ex)
				End Try
			End If
			If SigPlus.KeyPadQueryHotSpot(2) > 0 Then
				Try
					Dim SigFileName As String = ""
					' OK with no ink captured does nothing, so the wait goes on.
					If SigPlus.NumberOfTabletPoints > 0 Then
						SigPlus.SetSigCompressionMode(0)
						' The uncompressed .sig is written first; the same capture is then
						' rendered as a 750x150 image.
						SigFileName = TempFilePath(GUIDFileName & ".sig")
						SigPlus.ExportSigFile(SigFileName)
						SigPlus.SetTabletState(0)

						SigPlus.SetImageXSize(750)
						' Set the image size
						SigPlus.SetImageYSize(150)
						' Set the justification mode: 5 = Center
						SigPlus.SetJustifyMode(5)
						' Set the X justification: 20 = 20%
						SigPlus.SetJustifyX(20)
						' Set the Y justification: 20 = 20%
						SigPlus.SetJustifyY(20)
						' Set the picture format: 4 = jpg
						SigPlus.SetImageFileFormat(4)
						' The image uses the same GUID base name in temp, giving a matching .sig
						' and .jpg pair.
						SigPlus.GetSigImage.Save(TempFilePath(GUIDFileName & ".jpg"), System.Drawing.Imaging.ImageFormat.Jpeg)

						' After saving, the pad is reset and a thank-you graphic shown; the color
						' model switches to 8-bit depth for the bitmap and back to 0 after.
						ResetHardware()
						SigPlus.SetLCDCaptureMode(2)
						SigPlus.SetTabletState(1)

						If TopazModel = "SigGemColor57" Then 'color
							SigPlus.LCDSetPixelDepth(8)
							SigPlus.SetTranslateBitmapEnable(True)
							SigPlus.LCDSendGraphic(0, 2, 0, 0, "misc\thanks.bmp")
							SigPlus.LCDSetPixelDepth(0)
						Else
							SigPlus.LCDSendGraphic(0, 2, 0, 0, "misc\thankyou-bw.bmp")
						End If
						' WAITFOR returns this text to the host.
						EndWaitForResult = "DocWasSigned"
						EndWaitFor = True

					End If
				Catch ex As Exception
					MainClassObj.LogItMsg(1, "6-0038", ex)
				End Try
			End If

			If SigPlus.KeyPadQueryHotSpot(3) > 0 Then
				Try
					' Page up: DisplayText with "false" steps back; clearing the ink window
					' removes strokes drawn over the text.
					DisplayText("false")
					SigPlus.ClearSigWindow(1)
				Catch ex As Exception
					MainClassObj.LogItMsg(1, "6-0039", ex)
				End Try
			End If
			If SigPlus.KeyPadQueryHotSpot(4) > 0 Then
				Try
					DisplayText("True")
					SigPlus.ClearSigWindow(1)
				Catch ex As Exception
					MainClassObj.LogItMsg(1, "6-0040", ex)
				End Try
			End If

			' Sign: removes the paging hot spots and draws the signing layout.
			If SigPlus.KeyPadQueryHotSpot(5) > 0 Then
				Try
					SigPlus.KeyPadClearHotSpotList()
					SigPlus.ClearSigWindow(1)
					DisplaySignHotSpots()
				Catch ex As Exception
					MainClassObj.LogItMsg(1, "6-0041", ex)
				End Try
			End If
		Catch ex As Exception
			MainClassObj.LogItMsg(1, "6-0044", ex)
		End Try
	End Sub
	''' <summary>
	''' Each Params row carries its value in a "VarChar" column; the result is "OK", a status
	''' message, or an error text that starts with a code in parentheses followed by message, source
	''' and stack trace.
	''' </summary>
	Public Function ProcessCmd(ByVal Cmd As String, ByVal Params() As DataRow) As String
		Dim iRes As String = ""
		Dim Refreshed As Boolean
		Dim LineCount As Short, TotalChrCnt As Short
		' This repeats until the pad accepts the refresh, while the pad control exists and the pad
		' is connected; else the checks below answer.
		While Not Refreshed
			Try
				' Used as a probe: a failing refresh is retried only while the control exists and
				' the pad reports itself connected.
				SigPlus.LCDRefresh(0, 1, 1, 1, 1)
				Refreshed = True
			Catch ex As Exception
				If IsNothing(SigPlus) OrElse Not SigPlus.TabletConnectQuery() Then Exit While
			End Try
		End While
		If Not IsNothing(SigPlus) Then
			If SigPlus.TabletConnectQuery() Then
				' & "" turns a Nothing into "", and Replace is case-sensitive, so "SaveFinalize"
				' becomes "Save" but "Savefinalize" stays whole.
				SubSessionRAS = (MainClassObj.LastRoutineRun & "").replace("Finalize", "")
				' Commands match in any case; an unknown command returns "".
				Select Case Cmd.ToUpper
					' Params(0) is the document file name and Params(1) the signature base name
					' (".sig" is added), both resolved under temp; returns "SIG File Not Found"
					' when the .sig is absent.
					Case "BINDDOCSIG"
						Try
							Dim DocumentName As String = Params(0)("VarChar")
							Dim SigName As String = Params(1)("VarChar")

							SigPlus.ClearTablet()
							SigPlus.SetSigCompressionMode(0)
							SigPlus.SetEncryptionMode(0)
							SigPlus.SetKeyString("0000000000000000")
							iRes = "SIG File Not Found"
							Dim SignatureFileName As String = TempFilePath(SigName & ".sig")
							Dim DocumentFileName As String = TempFilePath(DocumentName)
							If System.IO.File.Exists(SignatureFileName) Then
								SigPlus.ImportSigFile(SignatureFileName)
								SigPlus.SetEncryptionMode(0)
								' The whole document is read and Base64-encoded as key data, so
								' the bound signature depends on its exact bytes; 3,000 bytes
								' become a 4,000-character string.
								SigPlus.SetAutoKeyData(Convert.ToBase64String(System.IO.File.ReadAllBytes(DocumentFileName)))
								SigPlus.AutoKeyFinish()
								SigPlus.SetEncryptionMode(2)
								SigPlus.SetSigCompressionMode(0)
								' The export below writes this same path. An exception before this
								' delete (e.g. no document) keeps the .sig file and returns the
								' 6-0002 text.
								System.IO.File.Delete(SignatureFileName)
								SigPlus.ExportSigFile(SignatureFileName)
								SigPlus.SetTabletState(0)

								iRes = "OK"
							End If
							' Runs whether or not the .sig was found, before returning.
							ResetHardware()
							Return iRes
						Catch ex As Exception
							iRes = "(6-0002)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
						End Try
					' Derives the key from the document before importing, then treats a signature
					' with zero points as not matching; unlike BINDDOCSIG, Params(1) is the full
					' file name with no ".sig" added.
					Case "VERIFYSIG"
						Try
							Dim DocumentName As String = Params(0)("VarChar")
							Dim SigName As String = Params(1)("VarChar")

							Try
								SigPlus.ClearTablet()
								SigPlus.SetSigCompressionMode(0)
								SigPlus.SetEncryptionMode(0)
								SigPlus.SetKeyString("0000000000000000")
								SigPlus.SetAutoKeyData(Convert.ToBase64String(System.IO.File.ReadAllBytes(TempFilePath(DocumentName))))
								SigPlus.AutoKeyFinish()

								SigPlus.SetEncryptionMode(2)
								SigPlus.SetSigCompressionMode(0)
								SigPlus.ImportSigFile(TempFilePath(SigName))
								If SigPlus.NumberOfTabletPoints > 0 Then
									' And evaluates both sides; only "ViewSignature" off the form
									' thread is marshaled, every other case calls ShowMe directly.
									If Params(2)("VarChar") = "ViewSignature" And InvokeRequired Then
										BeginInvoke(New ShowMeDel(AddressOf ShowMe))
									Else
										ShowMe()
									End If

									' "ExportSignature" also writes SigName & ".jpg" to temp at
									' 750x150.
									If Params(2)("VarChar") = "ExportSignature" Then
										SigPlus.SetTabletState(0)
										SigPlus.SetImageXSize(750)
										' Set the image size
										SigPlus.SetImageYSize(150)
										' Set the justification mode: 5 = Center
										SigPlus.SetJustifyMode(5)
										' Set the X justification: 20 = 20%
										SigPlus.SetJustifyX(20)
										' Set the Y justification: 20 = 20%
										SigPlus.SetJustifyY(20)
										' Set the picture format: 4 = jpg
										SigPlus.SetImageFileFormat(4)
										SigPlus.GetSigImage.Save(TempFilePath(SigName & ".jpg"), System.Drawing.Imaging.ImageFormat.Jpeg)
									End If


									iRes = "OK"
									' The host's JSON reply mirrors the check: "true" only when
									' points were found.
									MainClassObj.DefaultJSONResponse = "true"
								Else
									iRes = "Signature File is Invalid For Document."
									MainClassObj.DefaultJSONResponse = "false"
								End If

							Catch ex As Exception
								' Any failure reading the document or importing the signature is
								' reported as a mismatch; the second dot tells it apart from the
								' zero-point case.
								iRes = "Signature File is Invalid For Document.."
								MainClassObj.DefaultJSONResponse = "false"
							End Try

						Catch ex As Exception
							' Reached for failures outside the inner block, such as a missing
							' Params row.
							iRes = "(6-0003)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
							MainClassObj.DefaultJSONResponse = "false"
						End Try

					Case "SETUPTOPAZTABLET"
						Try
							' Restarts the WAITFOR clock and clears the page flags so SIGNDOCUMENT
							' starts fresh.
							StartTime = Now
							DisplayedTxt = False
							LoadedText = False
							DisplayedTxtHotSpots = False

							SigPlus.SetKeyString("0000000000000000")
							SigPlus.SetSigCompressionMode(0)
							SigPlus.SetEncryptionMode(0)
							SigPlus.SetTranslateBitmapEnable(True)
							SigPlus.SetLCDCaptureMode(2)
							' Set up window positions. 
							SigPlus.LCDSetWindow(0, 0, 1, 1)
							SigPlus.SetSigWindow(1, 0, 0, 1, 1)

							iRes = "OK"
						Catch ex As Exception
							iRes = "(6-0004)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
						End Try
					Case "LOADTEXT"
						Try
							' Params(0) "WrapTxt" turns wrapping on, Params(1) is the font spec
							' for SetupFont, Params(2) is the text.
							Dim Txt2Display As String = Params(2)("VarChar")
							Dim WrapTxt As Boolean = Params(0)("VarChar") = "WrapTxt"
							Dim StartPos As Short, StrLen As Short
							Dim Param As String = ""
							Dim row As Short
							Dim LineTxt As String = ""
							Dim RowDR As DataRow
							Dim WordWidth As Integer = 0, TotLen As Short = 0

							ResetHardware()
							LoadedText = True
							' The next DisplayText starts at the first page.
							LastTxtLine = 0

							' This strips every "<signaturecapture...>" tag. IndexOf is 0-based
							' and Mid is 1-based, so +2 lands just after "<". For
							' "ab<signaturecapture x>", StartPos is 4 and StrLen is 21-4=17, so
							' Mid takes 18 chars: "signaturecapture x". A tag with no ">" after it
							' ends the stripping and stays in the text.
							Do While LCase(Txt2Display).Contains("<signaturecapture")
								StartPos = LCase(Txt2Display).IndexOf("<signaturecapture") + 2
								StrLen = LCase(Txt2Display).IndexOf(">", StartPos) - StartPos
								If StrLen > 0 Then Param = Mid(Txt2Display, StartPos, StrLen + 1) Else Exit Do
								Txt2Display = Txt2Display.Replace("<" & Param & ">", "")
							Loop

							' All earlier rows are dropped, so numbering restarts at 1.
							Txt.Clear()
							row = 1
							' Must precede measuring, since GetWordLength uses TheFont.
							SetupFont(Params(1)("VarChar"))
							If WrapTxt Then
								Dim AddPreceedingSpace = False
								Dim Tries As Short

								For Each tmpLine As String In Txt2Display.Split(vbNewLine)
									LineTxt = ""
									' An empty source line becomes a row holding vbNewLine;
									' DisplayText skips only "" rows, so it still takes a line of
									' height.
									If tmpLine = "" Then
										RowDR = Txt.NewRow()
										RowDR("LineNo") = row
										RowDR("Txt") = vbNewLine
										RowDR("BlankLn") = 0
										row += 1
										Txt.Rows.Add(RowDR)
									Else
										AddPreceedingSpace = False
										' Words after the first get a leading space so their
										' measured width includes it.
										For Each word In tmpLine.Split(" ")
											Try
												If AddPreceedingSpace Then word = " " & word
												Tries = 0
												WordWidth = 0
												' Up to four tries, since GetWordLength resets the
												' pad and returns 0 on failure; a blank word from
												' two spaces stays at 0 width.
												While WordWidth = 0 And Not word.Trim = "" And Tries <= 3 'loop in case Topaz library bombs out
													WordWidth = GetWordLength(word)
													Tries += 1
												End While
												TotLen += WordWidth
											Catch ex As Exception
												' Fallback when measuring throws: break once the
												' line reaches the average length of rows so far;
												' 120 characters over LineCount 3 gives
												' 120/(3-1)=60; with LineCount 1 the divisor is 0,
												' the "/" gives Infinity and no break is forced.
												If (TotalChrCnt > 0) And (LineTxt.Length + word.Length >= TotalChrCnt / (LineCount - 1)) Then
													TotLen = xSize - 30 + 1
												End If
											End Try

											' Usable width is xSize minus 30; a 640-wide pad
											' allows 610 pixels per line.
											If TotLen <= xSize - 30 Then
												LineTxt &= word
												AddPreceedingSpace = True
											Else
												If Not LineTxt = "" Then
													' On overflow the current line is stored and the
													' word that overflowed starts the next one, its
													' width becoming the new running total.
													RowDR = Txt.NewRow
													RowDR("LineNo") = row
													RowDR("Txt") = LineTxt
													RowDR("BlankLn") = 0
													LineCount += 1
													TotalChrCnt += LineTxt.Length
													row += 1
													Txt.Rows.Add(RowDR)
													LineTxt = word.Trim
													TotLen = WordWidth
													AddPreceedingSpace = True
												Else
													' A first word wider than the line takes a row of its own.
													LineTxt = word.Trim
												End If
											End If
										Next
										' Flushes the last partial line of each source line and
										' resets the running width for the next one.
										RowDR = Txt.NewRow
										RowDR("LineNo") = row
										RowDR("Txt") = LineTxt
										RowDR("BlankLn") = 0
										row += 1
										Txt.Rows.Add(RowDR)
										TotLen = 0
										LineTxt = ""
										AddPreceedingSpace = False
									End If
								Next
								' Marks the rows unchanged; the CurrentRows view in DisplayText
								' still sees them.
								Txt.AcceptChanges()
							Else
								' Without wrapping the whole text is one row.
								RowDR = Txt.NewRow()
								RowDR("LineNo") = row
								RowDR("Txt") = Txt2Display
								RowDR("BlankLn") = 0
								row += 1
								Txt.Rows.Add(RowDR)
								Txt.AcceptChanges()
							End If

							iRes = "OK"
						Catch ex As Exception
							iRes = "(6-0005)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
						End Try
					' Params(0) is the GUID base name and the optional Params(1) the name drawn
					' under the sign line; with one row the earlier name is kept.
					Case "SIGNDOCUMENT"
						Try
							If TopazModel = "SigGemColor57" Then iRes = DisplayTxtHotSpots()
							GUIDFileName = Params(0)("VarChar")
							If Params.Count >= 2 Then SignHereDisplayName = Params(1)("VarChar")
							' The color model draws its paging buttons and first page when text
							' was loaded; the signing layout comes straight away for the 240x64
							' model or when no page was drawn, since DisplayText sets DisplayedTxt
							' only when rows exist.
							If TopazModel = "SigGemColor57" And LoadedText Then iRes = DisplayText("True")
							If TopazModel = "SignatureGemLCD1X5" Or Not DisplayedTxt Then iRes = DisplaySignHotSpots()
						Catch ex As Exception
							iRes = "(6-0006)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
						End Try
					' Params(0) to (4) feed LCDRefresh, with (3) and (4) the width and height,
					' which also pick the model and set xSize and ySize.
					Case "LCDREFRESH"
						Try
							ResetHardware()
							If InvokeRequired Then
								BeginInvoke(New HideMeDel(AddressOf HideMe))
							Else
								HideMe()
							End If
							SigPlus.SetTabletState(1)
							SigPlus.ImportSigFile("")
							SigPlus.ClearTablet()
							If CInt(Params(3)("VarChar")) = 640 And CInt(Params(4)("VarChar")) = 480 Then TopazModel = "SigGemColor57"
							If CInt(Params(3)("VarChar")) = 240 And CInt(Params(4)("VarChar")) = 64 Then TopazModel = "SignatureGemLCD1X5"
							SigPlus.LCDRefresh(CByte(Params(0)("VarChar")), CInt(Params(1)("VarChar")), CInt(Params(2)("VarChar")), CInt(Params(3)("VarChar")), CInt(Params(4)("VarChar")))
							xSize = CInt(Params(3)("VarChar"))
							ySize = CInt(Params(4)("VarChar"))
							Dim WriteIniFile As Boolean = False

							If Not System.IO.Directory.Exists(ReplaceEnviromentVars("%LocalAppData%" & "\" & "VirtualStore")) Then System.IO.Directory.CreateDirectory(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore"))
							If Not System.IO.Directory.Exists(ReplaceEnviromentVars("%LocalAppData%" & "\" & "VirtualStore\Windows")) Then System.IO.Directory.CreateDirectory(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows"))

							' A sync is needed when either INI copy is missing or their last write
							' times differ; File.Copy keeps the source's write time, so equal
							' times mean the copies match.
							If System.IO.File.Exists(ReplaceEnviromentVars("%windir%\SigPlus.Ini")) And System.IO.File.Exists(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini")) Then
								If Not DateTime.Compare(System.IO.File.GetLastWriteTime(ReplaceEnviromentVars("%windir%\SigPlus.Ini")), System.IO.File.GetLastWriteTime(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini"))) = 0 Then
									WriteIniFile = True
								End If
							Else
								WriteIniFile = True
							End If
							iRes = "OK"
							' When a sync was needed the call returns "Error" even if every copy
							' below succeeds.
							If WriteIniFile Then 'File Needs to be updated, but requires higher user rights
								' The VirtualStore copy is filled from the Windows folder first,
								' then from the application folder if still missing.
								If Not System.IO.File.Exists(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini")) Then
									If System.IO.File.Exists(ReplaceEnviromentVars("%windir%\SigPlus.Ini")) Then System.IO.File.Copy(ReplaceEnviromentVars("%windir%\SigPlus.Ini"), ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini"))
									If System.IO.File.Exists(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini")) Then
										MainClassObj.LogitMsg(2, "*************** Copied SigPlus.Ini file from %WINDIR% Folder to VirtualStore Folder ***************")
									Else
										MainClassObj.LogitMsg(2, "*************** UNABLE TO Copy SigPlus.Ini file from %WINDIR% Folder to VirtualStore Folder ***************")
									End If
								End If

								If Not System.IO.File.Exists(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini")) Then
									' Throws when the application folder has no INI, which is
									' reported as 6-0024.
									System.IO.File.Copy(My.Application.Info.DirectoryPath & "\SigPlus.Ini", ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini"))
									If System.IO.File.Exists(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini")) Then
										MainClassObj.LogitMsg(2, "*************** Copied SigPlus.Ini file from VIC Installation Folder to VirtualStore Folder ***************")
									Else
										MainClassObj.LogitMsg(2, "*************** UNABLE TO Copy SigPlus.Ini file from VIC Installation Folder to VirtualStore Folder ***************")
									End If
								End If


								' Copies back to the Windows folder when that copy is missing or
								' has a different write time than the VirtualStore copy.
								If (Not System.IO.File.Exists(ReplaceEnviromentVars("%windir%\SigPlus.Ini")) And System.IO.File.Exists(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini"))) Or
								   (System.IO.File.Exists(ReplaceEnviromentVars("%windir%\SigPlus.Ini")) And System.IO.File.Exists(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini")) _
																						   And Not DateTime.Compare(System.IO.File.GetLastWriteTime(ReplaceEnviromentVars("%windir%\SigPlus.Ini")), System.IO.File.GetLastWriteTime(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini"))) = 0) Then
									MainClassObj.LogitMsg(2, "*************** The file '%windir%\SigPlus.Ini' does not exist or is outdated.  VIC will attempt to copy the file to the windows folder, but due to permissions may not be able to. ***************")
									System.IO.File.Copy(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini"), ReplaceEnviromentVars("%windir%\SigPlus.Ini"), True)
									If System.IO.File.Exists(ReplaceEnviromentVars("%windir%\SigPlus.Ini")) And System.IO.File.Exists(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini")) And
									   DateTime.Compare(System.IO.File.GetLastWriteTime(ReplaceEnviromentVars("%windir%\SigPlus.Ini")), System.IO.File.GetLastWriteTime(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini"))) = 0 Then
										MainClassObj.LogitMsg(2, "*************** The file was successfully copied to '%windir%\SigPlus.Ini'  ***************")
									Else
										MainClassObj.LogitMsg(2, " *************** UNABLE to Copy the file '%LocalAppData%\VirtualStore\Windows\SigPlus.Ini' to '%windir%\SigPlus.Ini'.  You must copy the file manually. *************** ")
									End If
								End If
								Dim PadIni = New IniFile(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini"))
								' A missing TabletModel entry reads as "" and counts as a mismatch
								' unless TopazModel is empty too.
								If PadIni.GetString("Tablet", "TabletModel", "") <> TopazModel Then
									MainClassObj.LogitMsg(2, "*************** Topaz selected in INI file does Not match Topaz Model parameter passed from RecTrac.  Run The SigPlusAdjust.exe utility.  You must restart VIC after doing so. ***************")
									MainClassObj.LogitMsg(2, " *************** Recopy the file '%LocalAppData%\VirtualStore\Windows\SigPlus.Ini' to '%windir%\SigPlus.Ini' manually.. *************** ")
									' Starts the adjust executable from the application folder and
									' raises EndWaitFor, so the next WAITFOR ends at once with
									' "CANCEL".
									Dim AdjustProcess As New Process
									AdjustProcess.StartInfo.FileName = "SigPlusAdjust.exe"
									AdjustProcess.StartInfo.WorkingDirectory = My.Application.Info.DirectoryPath
									AdjustProcess.Start()
									EndWaitForResult = "CANCEL"
									EndWaitFor = True
									System.IO.File.Copy(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini"), ReplaceEnviromentVars("%windir%\SigPlus.Ini"), True)
									If System.IO.File.Exists(ReplaceEnviromentVars("%windir%\SigPlus.Ini")) And System.IO.File.Exists(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini")) And
									   DateTime.Compare(System.IO.File.GetLastWriteTime(ReplaceEnviromentVars("%windir%\SigPlus.Ini")), System.IO.File.GetLastWriteTime(ReplaceEnviromentVars("%LocalAppData%" & "\VirtualStore\Windows\SigPlus.Ini"))) = 0 Then
										MainClassObj.LogitMsg(2, "*************** After SigAdjust.exe - The file was successfully copied to '%windir%\SigPlus.Ini'  ***************")
									Else
										MainClassObj.LogitMsg(2, " *************** After SigAdjust.exe - UNABLE to Copy the file '%LocalAppData%\VirtualStore\Windows\SigPlus.Ini' to '%windir%\SigPlus.Ini'.  You must copy the file manually. *************** ")
									End If
								End If

								iRes = "Error"
							End If
							Return iRes
						Catch ex As Exception
							iRes = "(6-0024)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
						End Try
					Case "WAITFOR"
						' Params(0) is the total budget in milliseconds; the time since
						' SETUPTOPAZTABLET and 20,000 ms are taken off: 120,000 ms with 30 s gone
						' gives 70,000 ms, or 700 sleeps of 100 ms.
						Dim WaitMs As Integer = Params(0)("VarChar")
						Dim CntElapsed As Integer = 0, PassWaitFor As Boolean = True
						WaitMs = WaitMs - DateDiff(DateInterval.Second, StartTime, Now) * 1000 - 20000

						' With a budget of zero or less the loop never runs and the wait counts as
						' a timeout, even if EndWaitFor is set.
						While CntElapsed < WaitMs / 100
							System.Threading.Thread.Sleep(100)
							CntElapsed += 1
							If EndWaitFor Then
								PassWaitFor = False
								' The flag is consumed so the next wait starts clean.
								EndWaitFor = False
								Exit While
							End If
						End While
						' Timeout resets the pad, shows the timeout graphic and answers "Cancel",
						' in a different case from the button's "CANCEL".
						If PassWaitFor Then
							ResetHardware()
							If TopazModel = "SigGemColor57" Then
								SigPlus.SetTranslateBitmapEnable(True)
								SigPlus.LCDSetPixelDepth(8)
								SigPlus.LCDSendGraphic(0, 2, 0, 0, "misc\timeout.bmp")
							Else
								SigPlus.LCDSendGraphic(0, 2, 0, 0, "misc\timeout-bw.bmp")
							End If
							EndWaitForResult = "Cancel"
						End If
						iRes = EndWaitForResult
						' Cleared so a later wait does not return a stale result.
						EndWaitForResult = ""
				End Select
			Else
				iRes = "Cannot Locate Signature Pad"
			End If
		Else
			iRes = "Cannot Locate Signature Pad, Obj Not Created."
		End If
		Return iRes
	End Function
	''' <summary>
	''' Resolves a name under %temp% and throws UnauthorizedAccessException when it lands elsewhere;
	''' GetFullPath folds "..", so "..\x.sig" resolves to the temp folder's parent and is rejected.
	''' </summary>
	Private Shared Function TempFilePath(ByVal FileName As String) As String
		Dim TempBase As String = System.IO.Path.GetFullPath(Environment.GetEnvironmentVariable("temp") & "\")
		Dim FullPath As String = System.IO.Path.GetFullPath(Environment.GetEnvironmentVariable("temp") & "\" & FileName)
		' The prefix test needs the trailing separator. Without it, a temp folder "C:\T" would
		' also accept "C:\T2\x.sig".
		If Not TempBase.EndsWith(System.IO.Path.DirectorySeparatorChar) Then TempBase &= System.IO.Path.DirectorySeparatorChar
		If Not FullPath.StartsWith(TempBase, StringComparison.OrdinalIgnoreCase) Then
			Throw New System.UnauthorizedAccessException("File name must refer to a file in the temp folder.")
		End If
		Return FullPath
	End Function
	''' <summary>
	''' Width in pixels of word drawn in TheFont; 0 on failure, after resetting the pad, which the
	''' LOADTEXT retry loop watches for.
	''' </summary>
	Public Function GetWordLength(word As String) As Integer
		Try
			Return SigPlus.LCDStringWidth(TheFont, word)
		Catch ex As Exception
			ResetHardware()
			Return 0

		End Try
	End Function
	''' <summary>
	''' Clears the pad and any loaded signature before minimizing.
	''' </summary>
	Private Sub HideButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HideButton.Click
		Try
			ResetHardware()
			SigPlus.ImportSigFile("")
			SigPlus.ClearTablet()
			WindowState = System.Windows.Forms.FormWindowState.Minimized
		Catch ex As Exception

		End Try
	End Sub
	''' <summary>
	''' Blanks the full LCD, clears ink in both windows, restores the full-size LCD window, removes
	''' all hot spots and turns the tablet off, so each new layout starts with none of the previous
	''' screen's buttons; it needs xSize and ySize from LCDREFRESH.
	''' </summary>
	Private Sub ResetHardware()
		SigPlus.LCDRefresh(0, 0, 0, xSize, ySize)
		SigPlus.ClearTablet()
		SigPlus.ClearSigWindow(0)
		SigPlus.ClearSigWindow(1)
		SigPlus.LCDSetWindow(0, 0, xSize, ySize)
		SigPlus.KeyPadClearHotSpotList()
		SigPlus.SetLCDCaptureMode(1)
		SigPlus.SetTabletState(0)
	End Sub
	''' <summary>
	''' Expects "name,size,style", as "Arial,14,Bold"; the style must match one of five keys
	''' exactly, since the Dictionary compares case-sensitively, so "Arial, 14, Bold" fails on "
	''' Bold" and falls back to Arial 12 Regular.
	''' </summary>
	Public Sub SetupFont(FontTxt As String)
		Try
			Dim FontStyles = New Dictionary(Of String, FontStyle)
			FontStyles("Regular") = FontStyle.Regular
			FontStyles("Bold") = FontStyle.Bold
			FontStyles("Italic") = FontStyle.Italic
			FontStyles("Underline") = FontStyle.Underline
			FontStyles("Strikeout") = FontStyle.Strikeout

			Dim FontDetails As String() = FontTxt.Split(",")
			TheFont = New Font(FontDetails(0), CSng(FontDetails(1)), FontStyles(FontDetails(2)))
			If IsNothing(TheFont) Then TheFont = New Font("Arial", 12, FontStyle.Regular)
		Catch ex As Exception
			MainClassObj.LogItMsg(1, "6-0043", ex)
			TheFont = New Font("Arial", 12, FontStyle.Regular)
		End Try
	End Sub
	''' <summary>
	''' Draws a 33-pixel strip along the bottom: page up at the left, page down at the right, sign
	''' at x 213; on 640x480 page down sits at (427, 447).
	''' </summary>
	Public Function DisplayTxtHotSpots() As String
		Try

			SigPlus.KeyPadClearHotSpotList()
			SigPlus.LCDSetWindow(0, 0, 1, 1)
			' Tells DisplayText to keep text clear of this strip.
			DisplayedTxtHotSpots = True
			SigPlus.SetTranslateBitmapEnable(True) ' Must be set to true to display bitmaps
			SigPlus.SetLCDCaptureMode(2)
			SigPlus.SetTabletState(1)
			SigPlus.LCDSetPixelDepth(8)
			SigPlus.SetTranslateBitmapEnable(True)
			SigPlus.LCDSendGraphic(0, 2, 0, ySize - 33, "misc\pageup.bmp")
			SigPlus.LCDSendGraphic(0, 2, xSize - 213, ySize - 33, "misc\pagedn.bmp")
			SigPlus.LCDSendGraphic(0, 2, 213, ySize - 33, "misc\sign.bmp")
			SigPlus.LCDSetPixelDepth(0)
			' Set the messages options
			SigPlus.KeyPadAddHotSpot(3, 1, 0, ySize - 33, 213, 30)
			SigPlus.KeyPadAddHotSpot(4, 1, xSize - 213, ySize - 33, 213, 30)
			SigPlus.KeyPadAddHotSpot(5, 1, 213, ySize - 33, 108, 30)
			SigPlus.KeyPadAddHotSpot(6, 1, 321, ySize - 33, 108, 30)
			SigPlus.SetLCDCaptureMode(2)
			Return "OK"
		Catch ex As Exception
			Return "(6-0034)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
		End Try
	End Function

  ''' <summary>
  ''' Hot spot 1 is cancel and 2 is OK, matching PenUp; the 240x64 model uses fixed positions, other
  ''' sizes derive them, so 640x480 puts the sign line at y 130, cancel at (515, 355), OK at (0,
  ''' 355) and a 200-high ink window from y 130.
  ''' </summary>
  Public Function DisplaySignHotSpots() As String
    Try
      If TopazModel = "SignatureGemLCD1X5" Then
        ' Display the yes and no buttons and clear the lcd and signature regions
        SigPlus.KeyPadClearHotSpotList()
        SigPlus.SetTabletState(1)
        SigPlus.LCDSendGraphic(0, 2, 0, 20, "misc\sign-bw.bmp")
        SigPlus.LCDSendGraphic(0, 2, 207, 4, "misc\ok-bw.bmp")
        SigPlus.LCDSendGraphic(0, 2, tMargin, 4, "misc\cancel-bw.bmp")
        SigPlus.LCDSetPixelDepth(0)
        SigPlus.KeyPadAddHotSpot(1, 1, 10, 5, 19, 17)
        SigPlus.KeyPadAddHotSpot(2, 1, 197, 5, 19, 17)
        ' Set up window positions.  See programming manual
        SigPlus.ClearSigWindow(0)
        SigPlus.LCDSetWindow(0, 22, 238, 40)
        SigPlus.SetSigWindow(1, 0, 22, 240, 40)
        SigPlus.SetLCDCaptureMode(2)
      Else
        SigPlus.KeyPadClearHotSpotList()
        SigPlus.SetTabletState(1)
        ' Set LCD to image mode instead of text mode
        ' This is necessary in order to display bit-mapped graphics
        SigPlus.LCDSetPixelDepth(8)
        SigPlus.SetTranslateBitmapEnable(True)
        ' Clear LCD and Signature display regions
        SigPlus.LCDRefresh(0, 0, 0, xSize, ySize)
        ' Display sign and date lines
        SigPlus.LCDSendGraphic(0, 2, 0, ySize - 350, "misc\signhere.bmp")
        If SignHereDisplayName <> "" Then
          ' On a 480-high pad the name is drawn at (170, 270).
          SigPlus.LCDWriteString(0, 3, 170, ySize - 210, New Font("Arial", 20, FontStyle.Bold), SignHereDisplayName)
        End If
        SigPlus.LCDSendGraphic(0, 2, xSize - 125, ySize - 125, "misc\cancel.bmp")
        SigPlus.LCDSendGraphic(0, 2, 0, ySize - 125, "misc\ok.bmp")

        SigPlus.LCDSetPixelDepth(0)

        SigPlus.KeyPadAddHotSpot(1, 1, xSize - 125, ySize - 125, 125, 125)
        SigPlus.KeyPadAddHotSpot(2, 1, 0, ySize - 125, 125, 125)

        ' Set LCD window location and size and enable it
        SigPlus.LCDSetWindow(0, ySize - 350, xSize, 200)
        ' Set up signature window in upper half, lower half, left half, right 
        ' half, or completely 
        SigPlus.SetSigWindow(1, 0, ySize - 350, xSize, 200)
        ' Clear the signature display region
        SigPlus.ClearSigWindow(0)
        SigPlus.SetLCDCaptureMode(2)
        End If

      Dim BUF = New Byte(128) {}
      SigPlus.LCDSendCmdData(New Byte() {10}, 12, BUF, 1000)
      SigPlus.LCDSendCmdData(New Byte() {2}, 12, BUF, 1000)

			Debug.Print("Set pw width")
			' Image pen width 1 for later exports.
			SigPlus.SetImagePenWidth(1)
			Return "OK"
    Catch ex As Exception
      Return "(6-0035)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
    End Try
  End Function

  ''' <summary>
  ''' "True" or "Yes" in any case pages down, anything else pages up; LastTxtLine marks the last row
  ''' shown and the view takes rows after it.
  ''' </summary>
  Public Function DisplayText(PageDownTxt As String) As String

    Try
      Dim PageDown As Boolean = PageDownTxt.ToUpper = "TRUE" Or PageDownTxt.ToUpper = "YES"
      Dim FirstPage As Boolean = False
      Dim DisplayDv As DataView = Nothing
      Dim TextY As Short = 0, TopDimArea As Short = 0

      ' Reserves the button strip plus half a line when paging buttons are shown: a 20-pixel font
      ' gives 33+10=43.
      If DisplayedTxtHotSpots Then TopDimArea = 33 + TheFont.Height / 2

			If LastTxtLine = 0 Then
				FirstPage = True
			Else
				FirstPage = False
      End If

      ' Stepping back subtracts two pages because LastTxtLine points at the end of the current
      ' page: with PageLines 21 and rows 22..42 shown, 42-42=0 shows the first page again.
      If Not PageDown Then LastTxtLine -= 2 * PageLines
      If LastTxtLine < 0 Then LastTxtLine = 0
      DisplayDv = New DataView(Txt, "LineNo > " & LastTxtLine, "LineNo ASC", DataViewRowState.CurrentRows)

      If Not IsNothing(DisplayDv) AndAlso DisplayDv.Count > 0 Then
        ' Clears all but the bottom 33-pixel strip, leaving the buttons.
        SigPlus.LCDRefresh(0, 0, 0, xSize, ySize - 33)
        SigPlus.LCDSetPixelDepth(0)
        For Each TxtRow As Object In DisplayDv
          If Not (IsNothing(TxtRow) Or TxtRow("Txt") = "") Then
            If TextY + TheFont.Height >= ySize - TopDimArea Then Exit For
            Try
              ' Each row is drawn half a line below its slot.
              SigPlus.LCDWriteString(0, 2, tMargin, TextY + CInt(TheFont.Height / 2), TheFont, CStr(TxtRow("Txt")))
            Catch ex As Exception
              MainClassObj.LogitMsg(2, "*** Difficulty Displaying Text:" & TxtRow("Txt"))

              ' On failure the row is split at its last space; InStrRev is 1-based, so for "ab cd"
              ' it is 3, giving "ab" here and "cd" on the next line if room remains; a row with no
              ' space throws and returns 6-0036.
              SigPlus.LCDWriteString(0, 2, tMargin, TextY + CInt(TheFont.Height / 2), TheFont, CStr(TxtRow("Txt").Substring(0, InStrRev(TxtRow("Txt"), " ") - 1)))
              If TextY + TheFont.Height < ySize - TopDimArea Then
							TextY += TheFont.Height
                SigPlus.LCDWriteString(0, 2, tMargin, TextY + CInt(TheFont.Height / 2), TheFont, CStr(TxtRow("Txt").Substring(InStrRev(TxtRow("Txt"), " "))))
              End If
            End Try
          End If

          ' A page ends when fewer than two lines of room remain or at the last row; at 480 high,
          ' a 43-pixel reserve and a 20-pixel font, row 21 at TextY 400 ends it (400+40>437), so
          ' PageLines is 21.
          If TextY + TheFont.Height * 2 > ySize - TopDimArea Or CInt(TxtRow("LineNo")) = Txt.Rows.Count Then '2 line padding
            LastTxtLine = TxtRow("LineNo")
            If FirstPage Then
              PageLines = LastTxtLine
            End If
            Exit For
          End If
          TextY += TheFont.Height
        Next
        SigPlus.SetLCDCaptureMode(2)
        ' Set only when rows were shown; paging past the last row leaves the screen and this flag
        ' unchanged.
        DisplayedTxt = True
      End If
      Return "OK"
    Catch ex As Exception
      Return "(6-0036)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
    End Try
  End Function
End Class
