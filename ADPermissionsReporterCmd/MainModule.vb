Imports System.IO
Imports Prinovan.ActiveDirectory.Permissions
Imports Prinovan.ActiveDirectory.Permissions.Standard

Module MainModule

	''' <summary>
	''' The report settings
	''' </summary>
	Private _Settings As CommandLineConfig

	''' <summary>
	''' Permissions found
	''' </summary>
	Private _Results As New List(Of ADObjectResult)

	''' <summary>
	''' Errors/warnings encountered
	''' </summary>
	Private _ErrorList As New List(Of ErrorDetails)

	''' <summary>
	''' The main console app entry point
	''' </summary>
	Sub Main()

		' Get the command line arguments
		If Not ParseArguments() Then Exit Sub

		Dim reporter As New PermissionsReporter

		' Add a handler for for new results so we can see what's happening while it processes
		AddHandler reporter.RootResultFound, AddressOf ResultFound

		' Add a handler for any errors encountered during the run
		AddHandler reporter.ErrorEncountered, AddressOf ErrorEncountered

		LogMessage("Running report...")

		' Run this in a try-catch block so that even if we have a fatal error, we can still save out any results that were found
		Try

			' Run the report
			reporter.RunReport(_Settings.ReportSettings)

		Catch ex As Exception
			' The fatal error joins the error list so it shows in the email count and Errors.csv,
			' and results found before the failure are still exported. LdapPath is String.Empty,
			' not Nothing, because the CSV writer calls Replace on it.
			_ErrorList.Add(New ErrorDetails(ErrorDetails.ErrorType.FatalError, "Fatal error during report execution: " & ex.Message, String.Empty, Now))
			LogMessage("Fatal error during report execution: " & ex.Message)
		End Try

		' RunAt is taken after the run finishes, not when it starts.
		Dim reportResults As ResultSet = New ResultSet() With {.Results = _Results, .ErrorsEncounterd = _ErrorList, .RunAt = Now, .RunBy = Environment.UserName(), .Settings = _Settings.ReportSettings}

		' THe settings for exporting the results
		Dim exportSettings = _Settings.ExportSettings

		' Stays False when file export is off or fails, which makes the email step export its own
		' temp copy.
		Dim resultsOutputFileSuccess As Boolean = False

		Dim exporter As New ResultsExporter() With {
			.Settings = exportSettings,
			.ResultsData = reportResults
		}

		' Export the results
		If _Settings.ExportToFile Then
			LogMessage("Exporting to file...")

			' Attempt to save the output file first
			Try

				' ADPR XML is saved by the result set itself rather than by the exporter.
				If _Settings.ExportFormat = ResultsExporter.ExportFileFormat.Adpr Then
					reportResults.SaveToFile(_Settings.ExportFilePath)
					Exit Try
				Else
					Select Case _Settings.ExportFormat
						Case ResultsExporter.ExportFileFormat.Csv
							exporter.ExportToCsv(_Settings.ExportFilePath)
						Case ResultsExporter.ExportFileFormat.Excel
							exporter.ExportToXlsx(_Settings.ExportFilePath)
						Case ResultsExporter.ExportFileFormat.Html
							exporter.ExportToHtmlTable(_Settings.ExportFilePath)
					End Select
				End If

				resultsOutputFileSuccess = True
			Catch ex As Exception
				resultsOutputFileSuccess = False
				LogMessage("Error exporting results to file: " & ex.Message)
			End Try
		End If

		' Email needs both the flag and SMTP settings; either missing skips it silently.
		If _Settings.SendEmail AndAlso _Settings.SmtpSettings IsNot Nothing Then
			LogMessage("Sending email...")

			' Determine whether we can just use the file that was created by saving to file (it usually exists already)
			' Otherwise we will need to create a temp file to export to
			Dim reportFilePath As String = String.Empty
			Dim deleteAfterSending = False
			' Cleared when the temp export fails: the email then goes with Errors.csv alone.
			Dim attachResults = True

			' Reuse the saved file when possible. A temp file is made and deleted only when file
			' export was skipped or failed.
			If resultsOutputFileSuccess Then

				deleteAfterSending = False

				' So it does exist, we can just use this
				reportFilePath = _Settings.ExportFilePath
			Else
				' Create a temp file to export and send
				Try
					reportFilePath = GetTempFilePath(ResultsExporter.GetFileExtensionFromExportFormat(_Settings.ExportFormat))
					deleteAfterSending = True

					If _Settings.ExportFormat = ResultsExporter.ExportFileFormat.Adpr Then
						reportResults.SaveToFile(reportFilePath)
					Else
						Select Case _Settings.ExportFormat
							Case ResultsExporter.ExportFileFormat.Csv
								exporter.ExportToCsv(reportFilePath)
							Case ResultsExporter.ExportFileFormat.Excel
								exporter.ExportToXlsx(reportFilePath)
							Case ResultsExporter.ExportFileFormat.Html
								exporter.ExportToHtmlTable(reportFilePath)
						End Select
					End If
				Catch ex As Exception
					attachResults = False
					LogMessage("Error exporting results for email: " & ex.Message)
				End Try

			End If

			' Now we can send the email
			Using resultsStream As FileStream = If(attachResults, New FileStream(reportFilePath, FileMode.Open, FileAccess.Read), Nothing)
				' The stream is opened read-only; SendEmail rewinds it before attaching.
				SendEmail("AD Permissions Reporter Results", "Active Directory permissions report attached. " & _ErrorList.Count & " errors/warnings encountered", resultsStream)
			End Using

			' SendEmail catches its own exceptions, so a failed send still reaches this delete.
			If deleteAfterSending AndAlso File.Exists(reportFilePath) Then
				File.Delete(reportFilePath)
			End If

		End If

		LogMessage("Command line process finished")

	End Sub

	''' <summary>
	''' Gets a random temporary file path
	''' </summary>
	''' <param name="Extension"></param>
	''' <returns></returns>
	Private Function GetTempFilePath(Extension As String) As String

		' Falls back from TEMP to TMP, then to the application data folder.
		Dim tempFolder As String = Environment.GetEnvironmentVariable("TEMP")

		' Use TMP if TEMP was not found
		If String.IsNullOrEmpty(tempFolder) Then
			tempFolder = Environment.GetEnvironmentVariable("TMP")

			' Use the application data folder if neither TEMP or TMP was found
			If String.IsNullOrEmpty(tempFolder) Then
				tempFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
			End If

		End If

		If String.IsNullOrEmpty(tempFolder) Then
			' Reached only when all three sources are empty.
			Throw New ApplicationException("Unable to get temp folder path from environmental variables")
		End If

		' Tries ADPRTemp0 through ADPRTemp999 with the given extension (e.g. ADPRTemp0.csv) and
		' returns the first name not on disk. The file is not created here, so the name is not
		' reserved.
		For i = 0 To 999

			If Not File.Exists(Path.Combine(tempFolder, "ADPRTemp" & i.ToString() & "." & Extension)) Then
				Return Path.Combine(tempFolder, "ADPRTemp" & i.ToString() & "." & Extension)
			End If

		Next

		' If we get to here, no temp files that can be used were found, throw an error
		Throw New ApplicationException("Temp file could not be created for email attachment. Check temp folder " & tempFolder)

	End Function

	''' <summary>
	''' Sends the email, including report attachment and errors CSV attachment
	''' </summary>
	''' <param name="Subject"></param>
	''' <param name="Body"></param>
	''' <param name="Attachment">Report stream</param>
	Private Sub SendEmail(Subject As String, Body As String, Attachment As Stream)

		' Send the email whether or not the file saved successfully
		Try

			' With no recipient, nothing is sent and nothing is logged.
			If Not String.IsNullOrEmpty(_Settings.SmtpSettings.Recipient) Then


				Dim smtp As New Net.Mail.SmtpClient(_Settings.SmtpSettings.Server, _Settings.SmtpSettings.Port)
				smtp.EnableSsl = _Settings.SmtpSettings.UseSsl

				' If we have a username specified, use that
				If Not String.IsNullOrEmpty(_Settings.SmtpSettings.Username) Then
					' Without a username, the client keeps its default credential setting.
					smtp.UseDefaultCredentials = False
					smtp.Credentials = New Net.NetworkCredential(_Settings.SmtpSettings.Username, _Settings.SmtpSettings.Password)
				End If

				' Create the body's message
				Dim message As New Net.Mail.MailMessage(_Settings.SmtpSettings.Sender, _Settings.SmtpSettings.Recipient, Subject, Body)

				' Add the results attachment
				If Attachment IsNot Nothing Then
					' The file attachment will have been written to the stream and the stream left in "write" mode (at the end of the stream). Reset to the start
					Attachment.Seek(0, SeekOrigin.Begin)
					message.Attachments.Add(New Net.Mail.Attachment(Attachment, "AD_Permissions_Reporter_Results." & ResultsExporter.GetFileExtensionFromExportFormat(_Settings.ExportFormat)))
				End If

				' Write a CSV to attach which includes any errors encountered
				Using csvStream As New MemoryStream()

					' Disposing the writer also closes csvStream, so the message must be sent
					' inside this block while the attachment can still read it.
					Using writer As New System.IO.StreamWriter(csvStream, System.Text.Encoding.UTF8)

						' Column header
						writer.WriteLine("""Type"",""Time"",""Details"",""Encountered On""")

						' Data rows
						For i = 0 To _ErrorList.Count - 1
							' The purpose of replacing quotes with double quotes is to escape them
							' When opened in excel these will be converted back to single "
							writer.WriteLine("""" & _ErrorList(i).Type.ToString() & """,""" & _ErrorList(i).Time.ToShortDateString() & " " & _ErrorList(i).Time.ToLongTimeString() & """,""" & _ErrorList(i).Details.Replace("""", """""") & """,""" & _ErrorList(i).LdapPath.Replace("""", """""") & """")
						Next

						' Make sure all rows are in the stream before it is attached
						writer.Flush()

						' Rewind after writing, otherwise the attachment would read from the end
						' and be empty.
						csvStream.Seek(0, SeekOrigin.Begin)

						message.Attachments.Add(New Net.Mail.Attachment(csvStream, "Errors.csv"))

						' Send the message
						smtp.Send(message)

					End Using

				End Using

			End If
		Catch ex As Exception
			' Prefer the inner exception's message when there is one, since the outer message may
			' be less specific.
			If ex.InnerException Is Nothing Then
				LogMessage("Error sending email: " & ex.Message)
			Else
				LogMessage("Error sending email: " & ex.InnerException.Message)
			End If

		End Try

	End Sub

	''' <summary>
	''' Parses the command line arguments and loads the config file if specified
	''' </summary>
	''' <returns>False if there was a critical error and the app should exit, otherwise true</returns>
	Private Function ParseArguments() As Boolean
		Try

			' Enable queries debug
			If My.Application.CommandLineArgs.Contains("/debug", StringComparer.OrdinalIgnoreCase) Then
				Log.DebugEnabled = True
				Log.LogPath = IO.Path.Combine(My.Application.Info.DirectoryPath, "ADPR CMD DEBUG LOG.txt")
			End If

			Dim settingsPathFound As Boolean = False ' If this is false, settings path was not provided

			' Only the first "/settings" that has a following argument is used. A trailing
			' "/settings" with no value is ignored.
			For i = 0 To My.Application.CommandLineArgs.Count - 1

				' Is the setting file path provided?
				If String.Equals(My.Application.CommandLineArgs(i), "/settings", StringComparison.OrdinalIgnoreCase) AndAlso My.Application.CommandLineArgs.Count > i + 1 Then

					Try
						' Load the settings from file
						_Settings = CommandLineConfig.LoadFromFile(My.Application.CommandLineArgs(i + 1))
						settingsPathFound = True
						Exit For
					Catch ex As Exception
						LogMessage("Error loading settings from command line config file: " & ex.Message)
						' A load failure exits at once without trying any later "/settings".
						Return False
					End Try

				End If

			Next

			' Covers both a missing "/settings" argument and a loader that returned Nothing.
			If Not settingsPathFound OrElse _Settings Is Nothing Then
				LogMessage("No settings file path specified")
				Return False
			End If


			' Decrypt the password if specified
			If Not String.IsNullOrEmpty(_Settings.EncryptedPassword) Then
				' The decrypted value overrides ReportSettings.Password. With no encrypted
				' password, the loaded value is kept.
				_Settings.ReportSettings.Password = Standard.Keys.DecryptString(_Settings.EncryptedPassword)
			End If

		Catch ex As Exception
			LogMessage("Unexpected error parsing command line arguments: " & ex.Message)
			Return False
		End Try

		Return True

	End Function

	''' <summary>
	''' Logs a debug message and writes to console
	''' </summary>
	''' <param name="Message"></param>
	Private Sub LogMessage(Message As String)
		Console.WriteLine(Message)
		Log.WriteDebugEntry(Message)
	End Sub

	''' <summary>
	''' Event handler for when a root result permission is found
	''' </summary>
	''' <param name="Result"></param>
	Private Sub ResultFound(Result As ADObjectResult)
		_Results.Add(Result)

		' We could log this message and each time a result is found. However this can be a bit overwhelming for large domains
		' There is sufficient information provided in the final summary to be useful without cluttering up the screen with unhelpful text

	End Sub

	''' <summary>
	''' Event handler for when an error is encountered
	''' </summary>
	''' <param name="Details"></param>
	Private Sub ErrorEncountered(Details As ErrorDetails)
		_ErrorList.Add(Details)
	End Sub

End Module
