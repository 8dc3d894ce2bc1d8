Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports ClosedXML.Excel
Imports Prinovan.ActiveDirectory.Permissions
Imports Prinovan.ActiveDirectory.Permissions.Standard
Imports Xunit

''' <summary>
''' Runs the command-line program on the example configs in stubs/dc against the test domain.
''' </summary>
Public Class ProgramRunTests
    ''' <summary>
    ''' Walks four folders up from the test output folder to reach stubs/dc, so it relies on the
    ''' build output sitting four levels below the folder that holds stubs.
    ''' </summary>
    Private Shared ReadOnly ExamplesFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "dc")

    ''' <summary>
    ''' Copies an example config into a new folder with its export file there too, lets Change
    ''' alter it, and returns the copy's path.
    ''' </summary>
    Private Shared Function PrepareConfig(ByVal Example As String, Optional ByVal Change As Action(Of CommandLineConfig) = Nothing) As String
        ' A new GUID-named folder on each call keeps each run's config copy and export file apart
        ' from those of other runs.
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Folder)
        Dim Config As CommandLineConfig = CommandLineConfig.LoadFromFile(Path.Combine(ExamplesFolder, "example-" & Example & ".xml"))
        ' Only the file name of the example's export path is kept, so the export lands in the new
        ' folder instead of where the example pointed.
        Config.ExportFilePath = Path.Combine(Folder, Path.GetFileName(Config.ExportFilePath))
        ' Change runs after the export path is moved, so a change can still override
        ' ExportFilePath.
        If Change IsNot Nothing Then Change(Config)
        Config.SaveToFile(Path.Combine(Folder, "config.xml"))
        Return Path.Combine(Folder, "config.xml")
    End Function

    <Theory>
    <InlineData("csv")>
    <InlineData("html")>
    <InlineData("excel")>
    <InlineData("adpr")>
    Public Sub EachExampleWritesTheSalesReport(ByVal Example As String)
        ' Mail is switched off so that this run needs no SMTP listener.
        Dim ConfigPath As String = PrepareConfig(Example, Sub(c) c.SendEmail = False)
        Dim Output As String = CommandLineTests.RunProgram("/settings """ & ConfigPath & """")
        Assert.Contains("Command line process finished", Output)
        Assert.DoesNotContain("Error exporting", Output)
        ' The export path is read back from the saved copy, so it is the path PrepareConfig wrote.
        Dim ExportPath As String = CommandLineConfig.LoadFromFile(ConfigPath).ExportFilePath
        ' Each format gets its own check: the workbook's Report sheet, the first result of the
        ' loaded result set, or the raw text for csv and html.
        Select Case Example
            Case "excel"
                Using Book As New XLWorkbook(ExportPath)
                    Assert.Contains(Book.Worksheet("Report").CellsUsed(), Function(c) c.GetString() = "CORP\Sales Team")
                End Using
            Case "adpr"
                Dim Loaded As ResultSet = ResultSet.LoadReportFromFile(ExportPath)
                Assert.Equal(TestDomain.SalesDn, Loaded.Results(0).DistinguishedName)
                Assert.Contains(Loaded.Results(0).ACL, Function(p) p.Principal.DomainAndUsername = "CORP\Sales Team")
            Case Else
                Assert.Contains("CORP\Sales Team", File.ReadAllText(ExportPath))
        End Select
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub MailCarriesTheResultsAndTheErrorList(ByVal TempFolderExists As Boolean)
        ' The folder passed to the program is created only in the True case, so in the False case
        ' the temporary export has nowhere to go and fails.
        Dim TempFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        If TempFolderExists Then Directory.CreateDirectory(TempFolder)
        ' Port 0 lets the system pick a free port, which is read back and written into the SMTP
        ' settings.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
        ' Accepting runs on a background task so that the program's SMTP connection is served
        ' while RunProgram blocks.
        Dim Mail = Task.Run(Function() ReceiveMail(Listener))
        ' With file export off, the attachment comes from a temp file that is deleted afterwards.
        Dim ConfigPath As String = PrepareConfig("excel", Sub(c)
                                                               c.ExportToFile = False
                                                               c.SmtpSettings.Port = Port
                                                           End Sub)
        Dim Output As String = CommandLineTests.RunProgram("/settings """ & ConfigPath & """", TempFolder)
        Assert.Contains("Command line process finished", Output)
        ' Waits up to 30 seconds; False means no session ended within that time.
        Assert.True(Mail.Wait(30000))
        Listener.Stop()
        Assert.Contains("Errors.csv", Mail.Result)
        If TempFolderExists Then
            Assert.Contains("AD_Permissions_Reporter_Results.XLSX", Mail.Result)
            ' The temporary export was removed after sending, so the folder is left empty.
            Assert.Empty(Directory.GetFiles(TempFolder))
        Else
            ' A temp export that fails is told, and the mail goes without the results.
            Assert.Contains("Error exporting results for email: ", Output)
            Assert.DoesNotContain("AD_Permissions_Reporter_Results", Mail.Result)
        End If
    End Sub

    <Fact>
    Public Sub UnreachableServerStillFinishesWithItsFatalErrorInTheMail()
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
        Dim Mail = Task.Run(Function() ReceiveMail(Listener))
        Dim ConfigPath As String = PrepareConfig("excel", Sub(c)
                                                               ' Sends the report's LDAP server to port 1 on
                                                               ' localhost, which the test treats as unreachable,
                                                               ' so the run hits a fatal error but should still
                                                               ' finish and mail.
                                                               c.ReportSettings.LdapServer = "localhost:1"
                                                               c.SmtpSettings.Port = Port
                                                           End Sub)
        Assert.Contains("Command line process finished", CommandLineTests.RunProgram("/settings """ & ConfigPath & """"))
        Assert.True(Mail.Wait(30000))
        Listener.Stop()
        ' The pattern needs a count of at least one with no leading zero.
        Assert.Matches("[1-9][0-9]* errors/warnings encountered", Mail.Result)
        ' Takes the text after the first blank line that follows the attachment name as its base64
        ' body. Since base64 never contains a hyphen, cutting at the first hyphen drops the MIME
        ' boundary. Line breaks are removed before decoding.
        Dim ErrorsCsv As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(
            Mail.Result.Substring(Mail.Result.IndexOf("Errors.csv")).Split(New String() {vbCrLf & vbCrLf}, StringSplitOptions.None)(1).Split("-"c)(0).Replace(vbCrLf, "")))
        Assert.Contains("""FatalError""", ErrorsCsv)
    End Sub

    <Fact>
    Public Sub DebugSwitchWritesTheLogBesideTheProgram()
        Dim LogPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ADPR CMD DEBUG LOG.txt")
        ' Clearing the old log makes the read below reflect only this run. File.Delete does
        ' nothing if the file is absent.
        File.Delete(LogPath)
        CommandLineTests.RunProgram("/settings """ & PrepareConfig("csv") & """ /debug")
        Assert.Contains("Command line process finished", File.ReadAllText(LogPath))
    End Sub

    ''' <summary>
    ''' Takes one message as an SMTP server would and returns its text.
    ''' </summary>
    Private Shared Function ReceiveMail(ByVal Listener As TcpListener) As String
        ' Only one connection is accepted, so only the first client's messages are captured.
        Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream(),
              Reader As New StreamReader(Stream), Writer As New StreamWriter(Stream) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim Message As New Text.StringBuilder
            ' The greeting must come first, because an SMTP client waits for it before sending any
            ' command.
            Writer.WriteLine("220 localhost")
            Do
                Dim Line As String = Reader.ReadLine()
                ' A closed connection, where ReadLine returns Nothing, or a QUIT command ends the
                ' session.
                If Line Is Nothing OrElse Line.StartsWith("QUIT") Then Exit Do
                If Line.StartsWith("DATA") Then
                    Writer.WriteLine("354 go ahead")
                    Line = Reader.ReadLine()
                    ' A lone dot ends the data. Dot-stuffed lines are kept as they were sent.
                    Do Until Line = "."
                        Message.Append(Line).Append(vbCrLf)
                        Line = Reader.ReadLine()
                    Loop
                End If
                ' Every command except QUIT, and the end of each message's data, gets 250, so
                ' EHLO, MAIL and RCPT all succeed unchecked.
                Writer.WriteLine("250 OK")
            Loop
            Writer.WriteLine("221 bye")
            ' Holds only the DATA contents, each line ending in CRLF, so callers search headers
            ' and MIME parts in it.
            Return Message.ToString()
        End Using
    End Function
End Class
