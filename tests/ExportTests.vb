Imports System.IO
Imports ClosedXML.Excel
Imports Prinovan.ActiveDirectory
Imports Prinovan.ActiveDirectory.Permissions
Imports Xunit

Public Class ExportTests
    ''' <summary>
    ''' Raw rights masks stored in RawPermissionsInt. The exporter derives permission text and
    ''' colours from them.
    ''' </summary>
    Private Const FullControl As Integer = &HF01FF
    Private Const ReadOnlyRights As Integer = &H20094

    Private Shared Function Principal(ByVal Name As String, ByVal Rid As Integer, ByVal Type As DomainInfo.AdObjectType) As PrincipalDetails
        ' The SID is built from a fixed domain part and the RID. RID 512 gives
        ' "S-1-5-21-1-2-3-512", which is checked after reloading.
        Return New PrincipalDetails With {.PrincipalName = Name, .DisplayName = Name, .NetBiosDomain = "CORP", .DnsDomain = TestDomain.DomainName,
            .SidString = "S-1-5-21-1-2-3-" & Rid, .Type = Type}
    End Function

    Private Shared Function Entry(ByVal Who As PrincipalDetails, ByVal Rights As Integer, ByVal Allow As Boolean) As PermissionEntry
        ' Every entry records OU=Sales as its source path, Carol's included.
        Return New PermissionEntry With {.Principal = Who, .RawPermissionsInt = Rights, .AllowOrDeny = Allow, .FromObjectPath = TestDomain.SalesDn}
    End Function

    ''' <summary>
    ''' OU=Sales as the reporter leaves it: a group with two members holding full control, a
    ''' user who may read, a denied write; below it the user Carol (the group again) and OU=East.
    ''' </summary>
    Private Shared Function SalesResults() As ResultSet
        Dim Alice As PrincipalDetails = Principal("alice", 1104, DomainInfo.AdObjectType.User)
        Dim Bob As PrincipalDetails = Principal("bob", 1105, DomainInfo.AdObjectType.User)
        Dim Admins As PrincipalDetails = Principal("Sales Admins", 1110, DomainInfo.AdObjectType.WindowsGroup)
        Admins.GroupMembers.Add(New GroupMember With {.Principal = Alice, .MembershipType = GroupMember.GroupMembershipType.Direct, .ParentGroupName = "Sales Admins"})
        ' ParentGroupName records the group that carries the nested membership, which differs from
        ' the group holding it.
        Admins.GroupMembers.Add(New GroupMember With {.Principal = Bob, .MembershipType = GroupMember.GroupMembershipType.Nested, .ParentGroupName = "Sales Staff"})

        Dim Sales As New ADObjectResult With {.DistinguishedName = TestDomain.SalesDn, .ObjectClass = "organizationalUnit", .ObjectType = DomainInfo.AdObjectType.OrganizationalUnit,
            .Owner = Principal("Domain Admins", 512, DomainInfo.AdObjectType.WindowsGroup)}
        ' The group's entry comes first, which is why its rows lead each object's block in the
        ' exports below.
        Sales.ACL.AddRange({Entry(Admins, FullControl, True), Entry(Alice, ReadOnlyRights, True), Entry(Bob, &H20, False)})
        Dim Carol As New ADObjectResult With {.DistinguishedName = "CN=Carol," & TestDomain.SalesDn, .ObjectClass = "user", .ObjectType = DomainInfo.AdObjectType.User}
        Carol.ACL.Add(Entry(Admins, FullControl, True))
        ' East is added before Carol, and the saved file keeps that order.
        Sales.AddChildObject(New ADObjectResult With {.DistinguishedName = "OU=East," & TestDomain.SalesDn, .ObjectClass = "organizationalUnit", .ObjectType = DomainInfo.AdObjectType.OrganizationalUnit})
        Sales.AddChildObject(Carol)

        Dim Settings As ReportSettings = TestDomain.SalesReportSettings()
        Settings.ExcludeChildrenAfterLevel = True
        Settings.ChildLevelLimit = 2
        Settings.GetDirectMembers = True
        ' A fixed RunAt lets the saved and loaded sets be compared exactly.
        Dim Results As New ResultSet With {.RunAt = New DateTime(2026, 12, 15, 18, 0, 0), .RunBy = TestDomain.ReporterUsername, .Settings = Settings}
        Results.Results.Add(Sales)
        ' A single warning, so the reloaded set can be checked with Single.
        Results.ErrorsEncounterd.Add(New ErrorDetails(ErrorDetails.ErrorType.Warning, "Could not read OU=Hidden", "LDAP://localhost/OU=Hidden," & TestDomain.SalesDn, Results.RunAt))
        Return Results
    End Function

    Private Shared Function Exporter(ByVal Settings As ExportSettings) As ResultsExporter
        ' Three columns in this order. Without details the table starts at A1; with details it
        ' starts at row 18, one column to the right.
        Settings.SelectedColumns.AddRange({ResultsExporter.ColumnType.ObjectPath, ResultsExporter.ColumnType.PrincipalName, ResultsExporter.ColumnType.Permissions})
        Return New ResultsExporter With {.ResultsData = SalesResults(), .Settings = Settings}
    End Function

    <Fact>
    Public Sub ExcelWorkbookHoldsReportDetailsOneRowPerEntryAndColouredPermissions()
        Dim FilePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
        ' Report details and colours are both on, so the header block is written above the table.
        Exporter(New ExportSettings With {.IncludeReportDetails = True, .UseColours = True}).ExportToXlsx(FilePath)

        Using Book As New XLWorkbook(FilePath)
            Dim Sheet As IXLWorksheet = Book.Worksheet("Report")
            Assert.Equal("Prinovan AD Permissions Reporter Export", Sheet.Cell("B2").GetString())
            Assert.Equal("Domain:  " & TestDomain.DomainName, Sheet.Cell("B6").GetString())
            Assert.Equal("Filter Name: No filter specified", Sheet.Cell("B8").GetString())
            Assert.Equal("Exclude child objects: Child objects more than 2 levels below the report starting point", Sheet.Cell("B16").GetString())
            Assert.Equal("Account Name", Sheet.Cell("C18").GetString())
            ' Sales: three entries and the group's two members; Carol: the group and its members.
            Assert.Equal({"CORP\Sales Admins", "CORP\alice", "CORP\bob", "CORP\alice", "CORP\bob", "CORP\Sales Admins", "CORP\alice", "CORP\bob"},
                         Enumerable.Range(19, 8).Select(Function(r) Sheet.Cell(r, 3).GetString()))
            ' OU=East has no entries and adds no rows, so the table ends at row 26.
            Assert.Equal("", Sheet.Cell(27, 3).GetString())
            ' Member rows carry their group's permissions, so they share its colour.
            Assert.Equal({"FFFBA5A5", "FFFBA5A5", "FFB6E9BA", "FFF9F9B4"}, {19, 20, 22, 23}.Select(Function(r) Sheet.Cell(r, 4).Style.Fill.BackgroundColor.ToString()))
        End Using
        File.Delete(FilePath)
    End Sub

    <Fact>
    Public Sub ExcelWithoutDetailsOrColoursStartsAtTheTopAndLeavesCellsPlain()
        Dim FilePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
        ' The default settings leave out the details and colours and produce a single sheet.
        Exporter(New ExportSettings).ExportToXlsx(FilePath)

        Using Book As New XLWorkbook(FilePath)
            Dim Sheet As IXLWorksheet = Book.Worksheet("Report")
            Assert.Equal("Object Path", Sheet.Cell("A1").GetString())
            Assert.Equal("CORP\Sales Admins", Sheet.Cell("B2").GetString())
            Assert.Equal(XLFillPatternValues.None, Sheet.Cell("C2").Style.Fill.PatternType)
            Assert.Equal(1, Book.Worksheets.Count)
        End Using
        File.Delete(FilePath)
    End Sub

    <Fact>
    Public Sub MembersSheetLinksLandOnEachGroupAlsoInASecondExport()
        ' The same exporter writes twice, so the links must also be right on a second export.
        Dim Export As ResultsExporter = Exporter(New ExportSettings With {.GroupsOnSeparateSheet = True})
        For Each Attempt In {1, 2}
            Dim FilePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
            Export.ExportToXlsx(FilePath)

            Using Book As New XLWorkbook(FilePath)
                Dim Sheet As IXLWorksheet = Book.Worksheet("Report")
                Dim Links = Sheet.CellsUsed(Function(c) c.HasFormula).ToList()
                ' One link for the group's entry on Sales and one on Carol; members stay off the sheet.
                Assert.Equal(2, Links.Count)
                ' Five rows: the header, three entries on Sales and one on Carol.
                Assert.Equal(5, Sheet.LastRowUsed().RowNumber())
                For Each Link In Links
                    Assert.Equal("Sales Admins", Link.CachedValue.ToString())
                    ' Takes the text between the first pair of double quotes, drops its first
                    ' character and splits at '!' into the sheet name and the cell address the
                    ' link points to.
                    Dim Target As String() = Link.FormulaA1.Split(""""c)(1).Substring(1).Split("!"c)
                    Assert.Equal("Sales Admins Members", Book.Worksheet(Target(0)).Cell(Target(1)).GetString())
                Next
                Dim Members As IXLWorksheet = Book.Worksheet("Members")
                Assert.Equal({"Direct", "CORP\alice"}, {Members.Cell("B5").GetString(), Members.Cell("C5").GetString()})
                ' Column G holds the parent group name, filled only for the nested member.
                Assert.Equal({"Nested", "CORP\bob", "Sales Staff"}, {Members.Cell("B6").GetString(), Members.Cell("C6").GetString(), Members.Cell("G6").GetString()})
            End Using
            File.Delete(FilePath)
        Next
    End Sub

    <Fact>
    Public Sub ResultSetSavedToAdprLoadsBackTheSame()
        Dim FilePath As String = Path.GetTempFileName()
        Dim Saved As ResultSet = SalesResults()
        Saved.SaveToFile(FilePath)
        ' The saved file does not contain the text "<ResultSet".
        Assert.DoesNotContain("<ResultSet", File.ReadAllText(FilePath))

        Dim Loaded As ResultSet = ResultSet.LoadReportFromFile(FilePath)
        File.Delete(FilePath)
        Assert.Equal(Saved.RunAt, Loaded.RunAt)
        Assert.Equal(Saved.RunBy, Loaded.RunBy)
        Assert.Equal(TestDomain.SalesDn, Loaded.Settings.RootDn)
        Assert.Equal(2, Loaded.Settings.ChildLevelLimit)
        Assert.True(Loaded.Settings.GetDirectMembers)
        Dim Sales As ADObjectResult = Loaded.Results.Single()
        Assert.Equal({"OU=East," & TestDomain.SalesDn, "CN=Carol," & TestDomain.SalesDn}, Sales.Children.Select(Function(c) c.DistinguishedName))
        ' Children(1) is Carol, because the insertion order survives the round trip.
        Assert.Equal(DomainInfo.AdObjectType.User, Sales.Children(1).ObjectType)
        Assert.Equal("S-1-5-21-1-2-3-512", Sales.Owner.SidString)
        Assert.Equal(Saved.Results(0).ACL.Select(Function(e) e.Principal.DomainAndUsername & e.RawPermissionsInt & e.AllowOrDeny),
                     Sales.ACL.Select(Function(e) e.Principal.DomainAndUsername & e.RawPermissionsInt & e.AllowOrDeny))
        ' Member 1 is the nested one, so its ParentGroupName must survive saving.
        Dim Member As GroupMember = Sales.ACL(0).Principal.GroupMembers(1)
        Assert.Equal({"bob", "S-1-5-21-1-2-3-1105", "Nested", "Sales Staff"}, {Member.Principal.PrincipalName, Member.Principal.SidString, Member.MembershipType.ToString(), Member.ParentGroupName})
        Dim Warning As ErrorDetails = Loaded.ErrorsEncounterd.Single()
        Assert.Equal({"Warning", "Could not read OU=Hidden", Saved.ErrorsEncounterd(0).LdapPath}, {Warning.Type.ToString(), Warning.Details, Warning.LdapPath})
    End Sub

    <Fact>
    Public Sub HtmlTreeNestsObjectsEntriesAndMembersWithEitherNodeOption()
        Dim FilePath As String = Path.GetTempFileName()
        ' The first export uses the default node options with details on.
        Exporter(New ExportSettings With {.IncludeReportDetails = True}).ExportToHtmlTree(FilePath)
        Dim Page As String = File.ReadAllText(FilePath)
        Assert.Contains("Exclude child objects: Child objects more than 2 levels below the report starting point<br>", Page)
        ' Removing carriage returns makes the comparison independent of the line endings written.
        Assert.Contains("<li>Sales (Organizational unit)<ul>" & vbLf & "<li>Account Name: CORP\Sales Admins; Permissions: ", Page.Replace(vbCr, ""))
        Assert.Contains("<ul>" & vbLf & "<li>Account Name: CORP\alice; Permissions: ", Page.Replace(vbCr, ""))
        ' Carol is listed before East, although East was added first.
        Assert.True(Page.IndexOf("<li>Carol (User)") < Page.IndexOf("<li>East (Organizational unit)"))
        Assert.DoesNotContain("<li>Permissions", Page)
        Assert.DoesNotContain("<li>Leaf objects", Page)
        Assert.DoesNotContain("background-color", Page)
        Assert.Equal(CountOf(Page, "<ul>"), CountOf(Page, "</ul>"))

        ' Overwrites the same file with both node options and colours on, but without details.
        Exporter(New ExportSettings With {.LeafObjectsInSeparateNode = True, .PermissionsInSeparateNode = True, .UseColours = True}).ExportToHtmlTree(FilePath)
        Page = File.ReadAllText(FilePath).Replace(vbCr, "")
        File.Delete(FilePath)
        Assert.DoesNotContain("Exclude child objects", Page)
        Assert.Contains("<li>Sales (Organizational unit)<ul>" & vbLf & "<li>Permissions<ul>" & vbLf & "<li><span style=""background-color:#FF6861"">Account Name: CORP\Sales Admins", Page)
        Assert.Contains("</ul></li>" & vbLf & "<li>Leaf objects<ul>" & vbLf & "<li>Carol (User)", Page)
        ' Containers come before the leaf-object node, which holds Carol.
        Assert.True(Page.IndexOf("<li>East (Organizational unit)") < Page.IndexOf("<li>Leaf objects"))
        Assert.Equal(CountOf(Page, "<ul>"), CountOf(Page, "</ul>"))
    End Sub

    Private Shared Function CountOf(ByVal Text As String, ByVal Part As String) As Integer
        ' Removes every occurrence and divides the lost length by the length of Part. "<ul><ul>"
        ' with "<ul>" gives (8 - 0) \ 4 = 2. An empty Part would divide by zero.
        Return (Text.Length - Text.Replace(Part, "").Length) \ Part.Length
    End Function

    <Fact>
    Public Sub CsvAndHtmlTableWriteOneLinePerEntryAndMember()
        Dim FilePath As String = Path.GetTempFileName()
        Dim Export As ResultsExporter = Exporter(New ExportSettings With {.IncludeHeaders = True, .IncludeReportDetails = True, .UseColours = True})
        Export.ExportToCsv(FilePath)
        Dim Lines As String() = File.ReadAllLines(FilePath)
        ' Nine lines: the header plus the same eight rows as the workbook. The report details add
        ' no lines.
        Assert.Equal(9, Lines.Length)
        Assert.Equal("""Object Path"",""Account Name"",""Permissions""", Lines(0))
        Assert.StartsWith("""corp.example.test\Sales"",""CORP\alice"",""", Lines(2))
        Assert.StartsWith("""corp.example.test\Sales\Carol"",""CORP\Sales Admins"",""", Lines(6))

        Export.ExportToHtmlTable(FilePath)
        Dim Page As String = File.ReadAllText(FilePath)
        File.Delete(FilePath)
        Assert.Contains("<p>Report run by: CORP\reporter<br>", Page)
        Assert.Contains("Object Filter: No filter specified<br>", Page)
        ' Nine table rows: the header plus eight data rows, matching the CSV.
        Assert.Equal(9, CountOf(Page, "<tr"))
        Assert.Contains("<td bgcolor=""#FF6861"" valign=""top"" nowrap=""nowrap"">", Page)
    End Sub
End Class
