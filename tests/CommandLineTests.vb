Imports System.IO
Imports Prinovan.ActiveDirectory.Permissions
Imports Prinovan.ActiveDirectory.Permissions.Standard
Imports Xunit

''' <summary>
''' Drives the built command-line program, its saved configuration and the key helpers.
''' </summary>
Public Class CommandLineTests
    ''' <summary>
    ''' Runs the command-line program as the README starts it and returns what it printed.
    ''' </summary>
    Friend Shared Function RunProgram(ByVal Arguments As String, Optional ByVal TempFolder As String = Nothing) As String
        ' Runs the program under mono from the test output folder, quoting the path for spaces.
        ' Arguments are appended unchanged, so callers quote their own values.
        Dim Start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ADPermissionsReporterCmd.exe") & """ " & Arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        ' Points the program's TEMP at a chosen folder. Nothing leaves the inherited environment
        ' as it is.
        If TempFolder IsNot Nothing Then Start.EnvironmentVariables("TEMP") = TempFolder
        Using Program As Process = Process.Start(Start)
            ' Only standard output is captured, and it is read fully before waiting for exit.
            Dim Output As String = Program.StandardOutput.ReadToEnd()
            Program.WaitForExit()
            Return Output
        End Using
    End Function

    <Fact>
    Public Sub RefusesToRunWithoutAUsableSettingsFile()
        Assert.Contains("No settings file path specified", RunProgram(""))
        ' The settings path points at a file that does not exist, so loading must fail.
        Dim Output As String = RunProgram("/settings """ & Path.Combine(Path.GetTempPath(), "no-such-config.xml") & """")
        Assert.Contains("Error loading settings from command line config file: ", Output)
        ' A failed load must stop the program before any report starts.
        Assert.DoesNotContain("Running report", Output)
    End Sub

    <Fact>
    Public Sub ConfigFileKeepsItsSettingsAndEncryptedPassword()
        Dim FilePath As String = Path.GetTempFileName()
        ' The program password and the SMTP password are each encrypted separately before saving.
        Dim Config As New CommandLineConfig With {.EncryptedPassword = Keys.EncryptString("S3cret pass"), .ExportToFile = True,
            .ExportFormat = ResultsExporter.ExportFileFormat.Excel, .ExportFilePath = "report.xlsx",
            .SmtpSettings = New SmtpSettings With {.Server = "localhost", .Port = 2525, .EncryptedPassword = Keys.EncryptString("mail pass")}}
        Config.ReportSettings.Domain = TestDomain.DomainName
        Config.ReportSettings.GetOwners = True
        Config.SaveToFile(FilePath)

        Dim Loaded As CommandLineConfig = CommandLineConfig.LoadFromFile(FilePath)
        ' The file is deleted at once, so the assertions below check only the loaded copy.
        File.Delete(FilePath)
        Assert.NotEqual("S3cret pass", Loaded.EncryptedPassword)
        Assert.Equal("S3cret pass", Keys.DecryptString(Loaded.EncryptedPassword))
        ' The SMTP password reads back as plain text through Password, while the program password
        ' stays encrypted on the loaded object.
        Assert.Equal("mail pass", Loaded.SmtpSettings.Password)
        Assert.Equal(ResultsExporter.ExportFileFormat.Excel, Loaded.ExportFormat)
        Assert.Equal(TestDomain.DomainName, Loaded.ReportSettings.Domain)
        Assert.True(Loaded.ReportSettings.GetOwners)
        ' LoadFromFile records the path it read from.
        Assert.Equal(FilePath, Loaded.FilePath)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("1234")>
    <InlineData("12345678901234567")>
    Public Sub ProductKeysOfTheWrongShapeAreRefused(ByVal Key As String)
        ' Empty, 4-character and 17-character keys must all be refused.
        Assert.False(Keys.IsValidProductKey(Key))
    End Sub
End Class
