' Writes a ResultSet of Active Directory objects and their permission entries to a CSV file, an
' HTML table, an HTML tree or an Excel workbook. Each public export resets Cancelled, checks that
' results and selected columns exist, then walks every result depth first, writing an object's
' rows before its sorted children. GetCombinedPermissions folds an object's ACL into rows made of
' a primary entry plus similar entries, and GetColumnValue turns one such row, optionally for one
' group member, into a column's text. Cancelled is polled between rows and objects, so a cancelled
' export stops early. Only the Excel export keeps state across calls, in _LastGroupMemberRow and
' _GroupLocationsByName, which it resets first.
Imports C1.WPF.Excel
Imports System.Text
Imports System.IO
Imports System.DirectoryServices
Imports System.Windows.Media

Public Class ResultsExporter

#Region "Constants"

    ''' <summary>
    ''' Factors that turn a text length into an Excel column width. Text shorter than 5 characters
    ''' uses 125 + 16 = 141 per character, and longer text uses 108. So "True" (4 characters) gives
    ''' 564, while "Allow" (5 characters) gives only 540.
    ''' </summary>
    Private Const ShortExcelTextMultiplier As Integer = 125
    Private Const LongExcelTextMultiplier As Integer = 108
#End Region

#Region "Nested Types"

#Region "ExportFileformat"
    ''' <summary>
    ''' Unknown has no file extension, so GetFileExtensionFromExportFormat throws for it.
    ''' </summary>
    Public Enum ExportFileFormat
        Unknown = 0
        Csv = 1
        Excel = 2
        Html = 3
        Adpr = 4
    End Enum
#End Region

#Region "ColumnType"
    ''' <summary>
    ''' The values used in Settings.SelectedColumns and as keys of the Excel width dictionaries.
    ''' GetHeaderFromType gives each one a header, except Unspecified, which gets an empty header
    ''' and an empty value from GetColumnValue.
    ''' </summary>
    Public Enum ColumnType
        Unspecified = 0
        ObjectPath = 1
        ObjectType = 2
        ObjectOwner = 3
        AllowDeny = 4
        PrincipalName = 5
        PrincipalDisplayName = 6
        PrincipalType = 7
        PrincipalSid = 8
        FromGroup = 9
        Inherited = 10
        ApplyTo = 11
        ApplyToDirectChildrenOnly = 12
        Permissions = 13
        MembershipType = 14
    End Enum
#End Region


#End Region

#Region "Fields and Properties"

    ''' <summary>
    ''' Polled by every export loop and recursive writer between rows and objects. Each export sets
    ''' it to False at its start, so a True set before the call has no effect; only a change made
    ''' while the export is running stops it.
    ''' </summary>
    Private _Cancelled As Boolean
    Public Property Cancelled As Boolean
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    ''' <summary>
    ''' Must hold a Results list before any export is called. The report-details sections also read
    ''' RunBy, RunAt and Settings from it, and the exports sort Results and each object's Children
    ''' in place.
    ''' </summary>
    Private _ResultsData As ResultSet
    Public Property ResultsData As ResultSet
        Get
            Return _ResultsData
        End Get
        Set(value As ResultSet)
            _ResultsData = value
        End Set
    End Property

    ''' <summary>
    ''' SelectedColumns fixes both which columns are written and their left-to-right order in every
    ''' format; the remaining flags switch layout options such as colours, combining and the
    ''' separate members sheet.
    ''' </summary>
    Private _Settings As New ExportSettings
    Public Property Settings As ExportSettings
        Get
            Return _Settings
        End Get
        Set(value As ExportSettings)
            _Settings = value
        End Set
    End Property

    ''' <summary>
    ''' Used only by the Excel export. Maps a group principal's PrincipalName to the A1-style cell
    ''' ("B" plus a row number) on the Members sheet where that group's block starts. Its keys
    ''' double as the set of groups already written, so each name gets one block per workbook.
    ''' </summary>
    Private _GroupLocationsByName As New Dictionary(Of String, String)

    'index of where we are on the group member sheet
    Private _LastGroupMemberRow As Integer
#End Region

#Region "Public methods"

    ''' <summary>
    ''' Returns the extension in upper case and without a leading dot; for example, Excel gives
    ''' "XLSX". Unknown, or any other value, throws an ApplicationException.
    ''' </summary>
    Public Shared Function GetFileExtensionFromExportFormat(ByVal ExportFormat As ExportFileFormat) As String
        Select Case ExportFormat
            Case ExportFileFormat.Adpr
                Return "ADPR"
            Case ExportFileFormat.Csv
                Return "CSV"
            Case ExportFileFormat.Excel
                Return "XLSX"
            Case ExportFileFormat.Html
                Return "HTML"
            Case Else
                Throw New ApplicationException("Unexpected file format specified")
        End Select
    End Function

    ''' <summary>
    ''' Writes one header line (optional) and then one line per combined permission entry and per
    ''' group member. Each line has one quoted field for each selected column.
    ''' </summary>
    Public Sub ExportToCsv(ByVal FilePath As String)
        ' Reset before validation, so a cancel left over from a previous export does not stop this
        ' one.
        Cancelled = False

        ' Both checks run before the file is opened, so a failing call leaves any existing file at
        ' FilePath untouched.
        If ResultsData Is Nothing OrElse ResultsData.Results Is Nothing Then
            Throw New ApplicationException("No results to be exported")
        End If

        If Settings.SelectedColumns Is Nothing OrElse Settings.SelectedColumns.Count = 0 Then
            Throw New ApplicationException("No columns selected to be exported")
        End If

        ' FileMode.Create truncates an existing file. Leaving through Exit Sub, or through an
        ' exception, still disposes the writer and stream, so the rows written so far remain in
        ' the file.
        Using fs As New FileStream(FilePath, FileMode.Create, FileAccess.ReadWrite)
            ' Encoding.UTF8 makes the StreamWriter start the file with a UTF-8 byte order mark.
            Using sw As New StreamWriter(fs, System.Text.Encoding.UTF8)

                ' Headers are quoted but not escaped; none of the texts from GetHeaderFromType
                ' contains a quote.
                If Settings.IncludeHeaders Then
                    Dim ColHeaders As New StringBuilder
                    For i = 0 To (Settings.SelectedColumns.Count - 1)
                        If i <> 0 Then
                            ColHeaders.Append(",")
                        End If
                        ' The comma goes before every field but the first, so the line has no
                        ' trailing separator.
                        ColHeaders.Append("""" & GetHeaderFromType(Me.Settings.SelectedColumns(i)) & """")
                    Next

                    sw.WriteLine(ColHeaders)
                End If

                ' Sorts the caller's list in place by the ADObjectResult ordering, so
                ' ResultsData.Results stays sorted after the export.
                ResultsData.Results.Sort()

                For i = 0 To ResultsData.Results.Count - 1

                    ' Checked once per top-level result; WriteCsvRecursive also checks after each
                    ' row, so a cancel takes effect within the current object.
                    If Me.Cancelled Then
                        Exit Sub
                    End If

                    WriteCsvRecursive(ResultsData.Results(i), sw)
                Next
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Builds one HTML table: the shared page top, then a header row, then one row per combined
    ''' entry and per group member. Rows are shaded alternately per object.
    ''' </summary>
    Public Sub ExportToHtmlTable(ByVal FilePath As String)
        Cancelled = False

        If ResultsData Is Nothing OrElse ResultsData.Results Is Nothing Then
            Throw New ApplicationException("No results to be exported")
        End If

        If Settings.SelectedColumns Is Nothing OrElse Settings.SelectedColumns.Count = 0 Then
            Throw New ApplicationException("No columns selected to be exported")
        End If

        Using fs As New FileStream(FilePath, FileMode.Create, FileAccess.ReadWrite)
            Using sw As New StreamWriter(fs, System.Text.Encoding.UTF8)

                ' Writes the opening html, head and body tags, plus the report details when
                ' IncludeReportDetails is set.
                WriteHtmlHeader(sw)

                'MAIN CONTENT
                sw.WriteLine("<p>")

                ' The header cells here and the data cells written by WriteHtmlTableEntry both
                ' follow SelectedColumns in order, so each row has exactly as many cells as the
                ' header.
                sw.WriteLine("<table cellpadding=""1"">")

                'Write header row
                sw.WriteLine("<tr>")

                For i = 0 To Me.Settings.SelectedColumns.Count - 1
                    ' Header text goes through FixHtmlSpecialChars like every data value, although
                    ' none of the known headers contains &, < or >.
                    sw.WriteLine("<th bgcolor=""#C4D7F2"" nowrap=""nowrap"">" & FixHtmlSpecialChars(GetHeaderFromType(Me.Settings.SelectedColumns(i))) & "</th>")
                Next

                sw.WriteLine("</tr>")

                'Now write each record to the table
                ResultsData.Results.Sort()

                For i = 0 To ResultsData.Results.Count - 1

                    If Me.Cancelled Then
                        Exit Sub
                    End If

                    ' String.Empty is passed to a ByRef parameter, so each top-level result gets
                    ' its own temporary and starts unshaded. Within that result, the shading
                    ' toggles once before each descendant is visited.
                    WriteHtmlRecursive(ResultsData.Results(i), sw, String.Empty)

                Next

                'close table
                sw.WriteLine("</table>")

                ' Not reached on cancel; a cancelled export leaves the table, body and html tags
                ' unclosed.
                sw.WriteLine("</body>")
                sw.WriteLine("</html>")

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' The page top shared by both HTML exports: the opening tags and, with IncludeReportDetails,
    ''' the report details.
    ''' </summary>
    Private Sub WriteHtmlHeader(ByVal sw As StreamWriter)
        'Write the HTML top boilerplate
        sw.WriteLine("<html>")
        ' The page title is fixed text and needs no escaping. Every value taken from ResultsData
        ' below goes through FixHtmlSpecialChars, except the Boolean flags.
        sw.WriteLine("<head>")
        sw.WriteLine("<title>AD Permissions Reporter - Results Export</title>")

        sw.WriteLine("<STYLE type=""text/css"">")

        ' A single CSS rule sets the font for headings, cells and paragraphs. 80% scales these
        ' relative to the browser default.
        sw.WriteLine("h2,td,th,p{font-family:Verdana, Geneva, Tahoma, sans-serif;font-size:80%}")

        sw.WriteLine("</STYLE>")

        sw.WriteLine("</head>")
        sw.WriteLine("<body>")

        'check if report details specified and add if necessary
        If Me.Settings.IncludeReportDetails = True Then
            sw.WriteLine("<h2 style=""font-size:100%"">AD Permissions Reporter - Results Export</h2>")

            ' RunBy and RunAt come from ResultsData, which must therefore be set even though the
            ' table rows use only Results.
            sw.WriteLine("<p>Report run by: " & FixHtmlSpecialChars(ResultsData.RunBy) & "<br>")
            sw.WriteLine("Report run at: " & FixHtmlSpecialChars(ResultsData.RunAt.ToString()) & "<br>")

            sw.WriteLine("Domain: " & FixHtmlSpecialChars(ResultsData.Settings.Domain) & "<br>")

            'Now figure out report root
            Select Case ResultsData.Settings.RootType
                Case ReportSettings.ReportRootType.Custom
                    sw.WriteLine("Reporting on: " & FixHtmlSpecialChars(ResultsData.Settings.RootDn) & "<br>")

                Case ReportSettings.ReportRootType.Domain
                    ' A Domain root with no RootDn reports the whole domain; a Custom root always
                    ' prints RootDn, even when it is empty.
                    If String.IsNullOrEmpty(ResultsData.Settings.RootDn) Then
                        sw.WriteLine("Reporting on: Entire domain<br>")
                    Else
                        sw.WriteLine("Reporting on: " & FixHtmlSpecialChars(ResultsData.Settings.RootDn) & "<br>")
                    End If

                Case ReportSettings.ReportRootType.GPO
                    sw.WriteLine("Reporting on: Group Policy Objects<br>")

            End Select

            ' GPO reports omit the child-exclusion line entirely.
            If ResultsData.Settings.RootType <> ReportSettings.ReportRootType.GPO Then

                ' ExcludeChildrenAfterLevel is tested first, so when both flags are set only the
                ' level limit is reported.
                If Me.ResultsData.Settings.ExcludeChildrenAfterLevel Then
                    sw.WriteLine("Exclude child objects: Child objects more than " & Me.ResultsData.Settings.ChildLevelLimit.ToString() & " levels below the report starting point<br>")

                ElseIf Me.ResultsData.Settings.DoNotIncludeChildObjects Then
                    sw.WriteLine("Exclude child objects: All child objects excluded<br>")

                Else
                    sw.WriteLine("Exclude child objects: No child objects excluded<br>")

                End If
            End If

            If Me.ResultsData.Settings.Filter IsNot Nothing Then
                sw.WriteLine("Filter Name: " & FixHtmlSpecialChars(Me.ResultsData.Settings.Filter.Name) & "<br>")

                If Me.ResultsData.Settings.Filter.ObjectConditions Is Nothing OrElse Me.ResultsData.Settings.Filter.ObjectConditions.Count = 0 Then
                    sw.WriteLine("Object Filter: No filter specified<br>")
                Else
                    sw.WriteLine("Object Filter: " & FixHtmlSpecialChars(FilterDefinition.GetFullFilterDescription(Me.ResultsData.Settings.Filter.ObjectConditions)) & "<br>")
                End If

                If Me.ResultsData.Settings.Filter.PermissionConditions Is Nothing OrElse Me.ResultsData.Settings.Filter.PermissionConditions.Count = 0 Then
                    sw.WriteLine("Permission Filter: No filter specified<br>")
                Else
                    sw.WriteLine("Permission Filter: " & FixHtmlSpecialChars(FilterDefinition.GetFullFilterDescription(Me.ResultsData.Settings.Filter.PermissionConditions)) & "<br>")
                End If

            Else

                sw.WriteLine("Object Filter: No filter specified<br>")
                sw.WriteLine("Permission Filter: No filter specified<br>")

            End If

            ' The Boolean settings are concatenated as "True" or "False" and need no escaping.
            sw.WriteLine("Show group members: " & Me.ResultsData.Settings.GetDirectMembers & "<br>")
            sw.WriteLine("Show nested group members: " & Me.ResultsData.Settings.GetNestedMembers & "<br>")
            sw.WriteLine("Show primary group members: " & Me.ResultsData.Settings.GetPrimaryMembers & "<br>")
            sw.WriteLine("Show object owners: " & Me.ResultsData.Settings.GetOwners & "<br>")
            sw.WriteLine("Show account display names: " & Me.ResultsData.Settings.GetDisplayNames & "<br>")

            sw.WriteLine("</p><hr>")

        End If
    End Sub

    ''' <summary>
    ''' For example, "A&amp;B &lt;x&gt;" becomes "A&amp;amp;B &amp;lt;x&amp;gt;".
    ''' </summary>
    Private Shared Function FixHtmlSpecialChars(ByVal OriginalString As String) As String
        If String.IsNullOrEmpty(OriginalString) Then
            Return String.Empty
        End If

        ' The ampersand must be replaced first. Otherwise the "&" inside "&lt;" and "&gt;" would
        ' become "&amp;lt;" and "&amp;gt;". Quotes are left unchanged. Null or empty input gives
        ' an empty string.
        Return OriginalString.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    ''' <summary>
    ''' Requires ResultsData.Results and at least one selected column. Writes the same optional
    ''' report details as the table, then the result tree as nested lists: each object with its
    ''' combined permission entries (group members below each entry) and its child objects.
    ''' </summary>
    Public Sub ExportToHtmlTree(ByVal FilePath As String)
        ' Reset before validation, as in the other exports.
        Cancelled = False

        If ResultsData Is Nothing OrElse ResultsData.Results Is Nothing Then
            Throw New ApplicationException("No results to be exported")
        End If

        If Settings.SelectedColumns Is Nothing OrElse Settings.SelectedColumns.Count = 0 Then
            Throw New ApplicationException("No columns selected to be exported")
        End If

        Using fs As New FileStream(FilePath, FileMode.Create, FileAccess.ReadWrite)
            Using sw As New StreamWriter(fs, System.Text.Encoding.UTF8)

                WriteHtmlHeader(sw)

                ' This list holds one item per top-level result. Each item is opened and closed by
                ' WriteHtmlTreeRecursive, so the tags stay balanced unless the export is
                ' cancelled.
                sw.WriteLine("<ul>")

                ' Sorts the caller's list in place, as the CSV and table exports do.
                ResultsData.Results.Sort()

                For i = 0 To ResultsData.Results.Count - 1
                    ' As with the table, cancelling leaves the file without its closing tags.
                    If Me.Cancelled Then
                        Exit Sub
                    End If

                    WriteHtmlTreeRecursive(ResultsData.Results(i), sw)
                Next

                ' Closes the outer list opened above, then the body and html tags opened by
                ' WriteHtmlHeader.
                sw.WriteLine("</ul>")

                sw.WriteLine("</body>")
                sw.WriteLine("</html>")

            End Using
        End Using

    End Sub


    ''' <summary>
    ''' The fixed columns of every group block on the Members sheet, written to sheet columns 1 to 6
    ''' in this order, independent of SelectedColumns. Member rows are filled by calling
    ''' GetColumnValue with no permission entry and no object. That works only because each of these
    ''' six columns reads the member alone, so any column added here must not read PermissionItem or
    ''' AdObject.
    ''' </summary>
    Private _GroupMemberHeadings As New List(Of ColumnType) From {ColumnType.MembershipType, ColumnType.PrincipalName, ColumnType.PrincipalDisplayName, ColumnType.PrincipalType, ColumnType.PrincipalSid, ColumnType.FromGroup}

    ''' <summary>
    ''' Builds the workbook in memory and writes it to FilePath only at the very end. A cancelled or
    ''' failed export therefore creates no file. Unlike the other exports, it does not check for
    ''' missing results or an empty column selection.
    ''' </summary>
    Public Sub ExportToXlsx(ByVal FilePath As String)
        Cancelled = False
        ' Resetting the counter and the group table makes each export's Members sheet start
        ' empty from its top row.
        _LastGroupMemberRow = 0
        _GroupLocationsByName.Clear()

        'index of the next row to write on the report sheet
        Dim LastRow As Integer

        ' The Using block disposes the book on every exit, including a cancel, which leaves
        ' through it before Save.
        Using book As New C1XLBook()
            book.CompatibilityMode = CompatibilityMode.Excel2007
            ' The first sheet of a new book is reused as the report sheet and renamed, rather than
            ' adding a new one.
            Dim XlReportSheet As XLSheet = book.Sheets(0)
            XlReportSheet.Name = "Report"

            Dim XlMembersSheet As XLSheet = Nothing
            ' When GroupsOnSeparateSheet is off, XlMembersSheet stays Nothing. WriteXlsxRecursive
            ' touches it only under the same setting.
            If Settings.GroupsOnSeparateSheet Then
                'Add sheet to hold members of group
                book.Sheets.Add("Members")
                XlMembersSheet = book.Sheets("Members")
            End If

            ' ReportRowCount is the header row index. TextColCountAdjust shifts every report
            ' column one to the right when details are shown, and must match ColOffset in
            ' WriteXlsxEntry so that headers, data and widths line up.
            Dim ReportRowCount As Integer = 0
            Dim TextColCountAdjust As Integer = 0

            'If showing report details add those first
            If Settings.IncludeReportDetails Then
                TextColCountAdjust = 1

                ' Details fill rows 1 to 15 (the child-exclusion line last, on a row of its own), so
                ' a header at row 17 leaves row 16 blank and data starts at row 18. Without details
                ' the header is row 0 and data starts at row 1.
                ReportRowCount = 17

                ' Item takes row and column indexes; without details, the header sits at row 0 and
                ' the first column at 0.
                XlReportSheet.Item(1, 1).Value = "Prinovan AD Permissions Reporter Export"
                XlReportSheet.Item(1, 1).Style = New XLStyle(book) With {.Font = New XLFont("Arial", 13.0)}

                ' Merges the title across columns 1 to 3 of row 1; the range arguments are
                ' from-row, to-row, from-column and to-column.
                XlReportSheet.MergedCells.Add(New XLCellRange(1, 1, 1, 3))

                XlReportSheet.Item(3, 1).Value = "Run At:  " & Me.ResultsData.RunAt.ToString()
                XlReportSheet.Item(4, 1).Value = "Report Run By:  " & Me.ResultsData.RunBy

                XlReportSheet.Item(5, 1).Value = "Domain:  " & Me.ResultsData.Settings.Domain

                'Now figure out report root
                Select Case Me.ResultsData.Settings.RootType
                    Case ReportSettings.ReportRootType.Custom
                        XlReportSheet.Item(6, 1).Value = "Reporting on: " & Me.ResultsData.Settings.RootDn

                    Case ReportSettings.ReportRootType.Domain
                        If String.IsNullOrEmpty(Me.ResultsData.Settings.RootDn) Then
                            XlReportSheet.Item(6, 1).Value = "Reporting on: Entire domain"
                        Else
                            XlReportSheet.Item(6, 1).Value = "Reporting on: " & Me.ResultsData.Settings.RootDn
                        End If

                    Case ReportSettings.ReportRootType.GPO
                        XlReportSheet.Item(6, 1).Value = "Reporting on: Group Policy Objects"

                End Select

                ' As in the HTML page top, GPO roots skip the child-exclusion line, leaving row 15
                ' empty. The level limit wins when both flags are set.
                If Me.ResultsData.Settings.RootType <> ReportSettings.ReportRootType.GPO Then
                    If Me.ResultsData.Settings.ExcludeChildrenAfterLevel Then
                        XlReportSheet.Item(15, 1).Value = "Exclude child objects: Child objects more than " & Me.ResultsData.Settings.ChildLevelLimit.ToString() & " levels below the report starting point"

                    ElseIf Me.ResultsData.Settings.DoNotIncludeChildObjects Then
                        XlReportSheet.Item(15, 1).Value = "Exclude child objects: All child objects excluded"

                    Else
                        XlReportSheet.Item(15, 1).Value = "Exclude child objects: No child objects excluded"

                    End If
                End If

                ' Rows 7 to 9 always receive text, whether or not a filter is set.
                If Me.ResultsData.Settings.Filter IsNot Nothing Then
                    XlReportSheet.Item(7, 1).Value = "Filter Name: " & Me.ResultsData.Settings.Filter.Name

                    If Me.ResultsData.Settings.Filter.ObjectConditions Is Nothing OrElse Me.ResultsData.Settings.Filter.ObjectConditions.Count = 0 Then
                        XlReportSheet.Item(8, 1).Value = "Object Filter: No filter specified"
                    Else
                        XlReportSheet.Item(8, 1).Value = "Object Filter: " & FilterDefinition.GetFullFilterDescription(Me.ResultsData.Settings.Filter.ObjectConditions)
                    End If

                    If Me.ResultsData.Settings.Filter.PermissionConditions Is Nothing OrElse Me.ResultsData.Settings.Filter.PermissionConditions.Count = 0 Then
                        XlReportSheet.Item(9, 1).Value = "Permission Filter: No filter specified"
                    Else
                        XlReportSheet.Item(9, 1).Value = "Permission Filter: " & FilterDefinition.GetFullFilterDescription(Me.ResultsData.Settings.Filter.PermissionConditions)
                    End If

                Else

                    XlReportSheet.Item(7, 1).Value = "Filter Name: No filter specified"
                    XlReportSheet.Item(8, 1).Value = "Object Filter: No filter specified"
                    XlReportSheet.Item(9, 1).Value = "Permission Filter: No filter specified"

                End If

                ' The Boolean settings appear as "True" or "False" after the label.
                XlReportSheet.Item(10, 1).Value = "Show group members: " & Me.ResultsData.Settings.GetDirectMembers
                XlReportSheet.Item(11, 1).Value = "Show nested group members: " & Me.ResultsData.Settings.GetNestedMembers
                XlReportSheet.Item(12, 1).Value = "Show primary group members: " & Me.ResultsData.Settings.GetPrimaryMembers

                XlReportSheet.Item(13, 1).Value = "Show object owners: " & Me.ResultsData.Settings.GetOwners
                XlReportSheet.Item(14, 1).Value = "Show account display names: " & Me.ResultsData.Settings.GetDisplayNames

                ' Merges each detail row across columns 1 to 5 so that the long label text spans
                ' several cells.
                XlReportSheet.MergedCells.Add(New XLCellRange(1, 1, 1, 5))
                XlReportSheet.MergedCells.Add(New XLCellRange(3, 3, 1, 5))
                XlReportSheet.MergedCells.Add(New XLCellRange(4, 4, 1, 5))
                XlReportSheet.MergedCells.Add(New XLCellRange(5, 5, 1, 5))
                XlReportSheet.MergedCells.Add(New XLCellRange(6, 6, 1, 5))
                XlReportSheet.MergedCells.Add(New XLCellRange(7, 7, 1, 5))
                XlReportSheet.MergedCells.Add(New XLCellRange(8, 8, 1, 5))
                XlReportSheet.MergedCells.Add(New XLCellRange(9, 9, 1, 5))
                XlReportSheet.MergedCells.Add(New XLCellRange(10, 10, 1, 5))
                XlReportSheet.MergedCells.Add(New XLCellRange(11, 11, 1, 5))
                XlReportSheet.MergedCells.Add(New XLCellRange(12, 12, 1, 5))
                XlReportSheet.MergedCells.Add(New XLCellRange(13, 13, 1, 5))
                XlReportSheet.MergedCells.Add(New XLCellRange(14, 14, 1, 5))
                XlReportSheet.MergedCells.Add(New XLCellRange(15, 15, 1, 5))

            End If

            'Style header cells
            Dim HeaderCellStyle As New XLStyle(book)

            'Font and background
            HeaderCellStyle.Font = New XLFont("Arial", 10.0, True, False)
            ' The ARGB string is parsed by the WPF ColorConverter. It returns Object, hence the
            ' cast to Color.
            HeaderCellStyle.BackColor = CType(ColorConverter.ConvertFromString("#FFC1D5EB"), Color)

            'Borders
            HeaderCellStyle.BorderBottom = XLLineStyleEnum.Thin
            HeaderCellStyle.BorderLeft = XLLineStyleEnum.Thin
            HeaderCellStyle.BorderRight = XLLineStyleEnum.Thin
            HeaderCellStyle.BorderTop = XLLineStyleEnum.Thin

            'Style regular cells
            Dim RegularStyle As New XLStyle(book)

            'Font
            RegularStyle.Font = New XLFont("Arial", 10.0)

            'Borders
            RegularStyle.BorderBottom = XLLineStyleEnum.Thin
            RegularStyle.BorderLeft = XLLineStyleEnum.Thin
            RegularStyle.BorderRight = XLLineStyleEnum.Thin
            RegularStyle.BorderTop = XLLineStyleEnum.Thin


            'Style hyperlink cells
            Dim HyperlinkStyle As New XLStyle(book)
            'Font
            HyperlinkStyle.Font = New XLFont("Arial", 10.0, False, False, False, XLFontScript.None, XLUnderlineStyle.Single, Colors.Blue)

            'Borders
            HyperlinkStyle.BorderBottom = XLLineStyleEnum.Thin
            ' Hyperlink cells keep the same thin border as regular cells, so a linked name does
            ' not break the grid.
            HyperlinkStyle.BorderLeft = XLLineStyleEnum.Thin
            HyperlinkStyle.BorderRight = XLLineStyleEnum.Thin
            HyperlinkStyle.BorderTop = XLLineStyleEnum.Thin

            ' Create boldstyle for headings
            Dim BoldStyle As New XLStyle(book)
            ' Used only for the bold "<group> Members" title of each block on the Members sheet.
            BoldStyle.Font = New XLFont("Arial", 10.0, True, False, False, XLFontScript.None, XLUnderlineStyle.None, Colors.Black)

            'Style FullControl Permission cells
            Dim FcStyle As New XLStyle(book)
            'Font and background
            FcStyle.Font = New XLFont("Arial", 10.0)
            ' Applied to a Permissions cell whose combined rating is GenericAll.
            FcStyle.BackColor = CType(ColorConverter.ConvertFromString("#FFFBA5A5"), Color)

            'Borders
            FcStyle.BorderBottom = XLLineStyleEnum.Thin
            FcStyle.BorderLeft = XLLineStyleEnum.Thin
            FcStyle.BorderRight = XLLineStyleEnum.Thin
            FcStyle.BorderTop = XLLineStyleEnum.Thin

            'Style Read Permission cells
            Dim RdStyle As New XLStyle(book)
            'Font and background
            RdStyle.Font = New XLFont("Arial", 10.0)
            ' Applied to a Permissions cell whose combined rating is GenericRead.
            RdStyle.BackColor = CType(ColorConverter.ConvertFromString("#FFB6E9BA"), Color)

            'Borders
            RdStyle.BorderBottom = XLLineStyleEnum.Thin
            RdStyle.BorderLeft = XLLineStyleEnum.Thin
            RdStyle.BorderRight = XLLineStyleEnum.Thin
            RdStyle.BorderTop = XLLineStyleEnum.Thin

            'Style Modify Permission cells
            Dim ModStyle As New XLStyle(book)
            'Font and background
            ModStyle.Font = New XLFont("Arial", 10.0)
            ' Applied to a Permissions cell whose combined rating is GenericWrite.
            ModStyle.BackColor = CType(ColorConverter.ConvertFromString("#FFF9F9B4"), Color)

            'Borders
            ModStyle.BorderBottom = XLLineStyleEnum.Thin
            ModStyle.BorderLeft = XLLineStyleEnum.Thin
            ModStyle.BorderRight = XLLineStyleEnum.Thin
            ModStyle.BorderTop = XLLineStyleEnum.Thin


            'First figure out column widths
            Dim MinReportColWidths As New Dictionary(Of ColumnType, Integer)
            ' Both dictionaries start at the width of each header. WriteXlsxEntry and the member
            ' loop raise them whenever a cell's text is wider, and they are applied to the sheets
            ' only after every row is written. Keys are ColumnType, so listing the same column
            ' twice in SelectedColumns makes the Add below throw.
            Dim MinGroupColWidths As New Dictionary(Of ColumnType, Integer)

            ' Holds the header text so that its length can set the starting width.
            Dim HeaderName As String

            'Col headers first
            For i = 0 To Me.Settings.SelectedColumns.Count - 1
                ' Headers go in the same columns that WriteXlsxEntry fills, offset by
                ' TextColCountAdjust.
                HeaderName = GetHeaderFromType(Me.Settings.SelectedColumns(i))
                XlReportSheet.Item(ReportRowCount, i + TextColCountAdjust).Value = HeaderName
                XlReportSheet.Item(ReportRowCount, i + TextColCountAdjust).Style = HeaderCellStyle

                'Now set min size for column name
                If HeaderName.Length < 5 Then
                    ' Every non-empty header from GetHeaderFromType has at least 5 characters and
                    ' takes the long branch: "Inherited" gives 9 * 108 = 972. Only the empty
                    ' header of Unspecified takes the short branch, giving 0.
                    MinReportColWidths.Add(Me.Settings.SelectedColumns(i), HeaderName.Length * (ShortExcelTextMultiplier + 16))
                Else
                    MinReportColWidths.Add(Me.Settings.SelectedColumns(i), HeaderName.Length * LongExcelTextMultiplier)
                End If

            Next

            'Calculate column widths for the group members
            If Me.Settings.GroupsOnSeparateSheet Then
                'Store the column widths of the group member headers
                For Each HeaderColumn As ColumnType In _GroupMemberHeadings
                    ' Starting widths for the six member columns, computed the same way as for the
                    ' report headers.
                    HeaderName = GetHeaderFromType(HeaderColumn)
                    If HeaderName.Length < 5 Then
                        MinGroupColWidths.Add(HeaderColumn, HeaderName.Length * (ShortExcelTextMultiplier + 16))
                    Else
                        MinGroupColWidths.Add(HeaderColumn, HeaderName.Length * LongExcelTextMultiplier)
                    End If
                Next
            End If

            ' Data starts on the row after the header: row 1 without details, row 18 with them.
            ' WriteXlsxRecursive advances LastRow through its ByRef parameter.
            LastRow = ReportRowCount + 1

            ' Top-level results are written in their current list order, without the Sort call the
            ' other exports make. Each object's children are still sorted during the walk.
            For i = 0 To ResultsData.Results.Count - 1
                ' Leaving here disposes the book unsaved, so nothing is written to FilePath.
                If Me.Cancelled Then
                    Exit Sub
                End If

                WriteXlsxRecursive(ResultsData.Results(i), _
                                   XlReportSheet, _
                                   XlMembersSheet, _
                                   LastRow, _
                                   RegularStyle, _
                                   FcStyle, _
                                   RdStyle, _
                                   ModStyle, _
                                   HyperlinkStyle, _
                                   HeaderCellStyle, _
                                   BoldStyle, _
                                   MinReportColWidths, _
                                   MinGroupColWidths)

            Next

            'Set col widths to minimum width or width to fit if wider
            For i = 0 To Me.Settings.SelectedColumns.Count - 1
                ' Widths are set after all rows so that they reflect the widest text seen in each
                ' column, or the header width if that is wider.
                XlReportSheet.Columns(i + TextColCountAdjust).Width = MinReportColWidths(Me.Settings.SelectedColumns(i))
            Next

            'Set col width before Group Members, using header as guide
            If Me.Settings.GroupsOnSeparateSheet Then
                ' Member columns start at index 1, leaving the first column of the Members sheet
                ' empty, consistent with the "B" cell references stored for the links.
                For i = 0 To _GroupMemberHeadings.Count - 1
                    ' Only when the members sheet exists, which is the same condition under which
                    ' MinGroupColWidths was filled.
                    XlMembersSheet.Columns(i + 1).Width = MinGroupColWidths(_GroupMemberHeadings(i))
                Next
            End If

            ' Save the book
            book.Save(FilePath, FileFormat.OpenXml)

        End Using

    End Sub


#End Region

#Region "Private methods"

    ''' <summary>
    ''' Writes one table row: for the combined entry itself when Member is Nothing, otherwise for
    ''' one member of the entry's group. RowColour is an attribute string inserted into the tr tag,
    ''' either empty or a bgcolor attribute.
    ''' </summary>
    Private Sub WriteHtmlTableEntry(ByVal PermissionItem As Tuple(Of PermissionEntry, List(Of PermissionEntry)), _
                                    ByVal Member As GroupMember, _
                                    ByVal Writer As StreamWriter, _
                                    ByVal AdObject As ADObjectResult, _
                                    ByVal RowColour As String, _
                                    ByVal WriteObjectPath As Boolean)

        'Each row here will be one permission entry which will be one or more permissions applied in a single ACE against a single principal

        '=========Start new row=========

        Writer.WriteLine("<tr " & RowColour & ">")

        ' Both are reset for each cell in the loop below, so one cell's text or colour never
        ' carries into the next.
        Dim ColText As String = String.Empty
        Dim ColBkgdColour As String = String.Empty

        For i = 0 To Me.Settings.SelectedColumns.Count - 1
            ColText = String.Empty

            ' On rows that should not repeat the object, the path cell is left blank while all
            ' other columns keep their values.
            If WriteObjectPath = False AndAlso Me.Settings.SelectedColumns(i) = ColumnType.ObjectPath Then
                ColText = String.Empty
            Else
                ColText = GetColumnValue(PermissionItem, Member, Me.Settings.SelectedColumns(i), AdObject)
            End If

            ' Empty values become an en space, so the cell is still written and every row keeps
            ' one td per selected column.
            If String.IsNullOrEmpty(ColText) Then
                Writer.WriteLine("<td valign=""top"" nowrap=""nowrap"">&ensp;</td>")

            Else
                ColBkgdColour = String.Empty
                ' Only the Permissions column is coloured, and only when UseColours is set. A
                ' rating other than the three coloured ones leaves the cell uncoloured.
                If Me.Settings.UseColours AndAlso Me.Settings.SelectedColumns(i) = ColumnType.Permissions Then

                    Dim Colour As String = GetHtmlPermissionColour(PermissionItem)
                    If Colour <> String.Empty Then
                        ColBkgdColour = "bgcolor=""" & Colour & """ "
                    End If
                End If

                ' The value is escaped here; the colour attribute is fixed text and is not
                ' escaped.
                Writer.WriteLine("<td " & ColBkgdColour & "valign=""top"" nowrap=""nowrap"">" & FixHtmlSpecialChars(ColText) & "</td>")

            End If

        Next

        Writer.WriteLine("</tr>")

    End Sub

    ''' <summary>
    ''' The background colour of a combined entry's permissions in the HTML exports, or an empty
    ''' string for ratings other than GenericAll, GenericWrite or GenericRead.
    ''' </summary>
    Private Function GetHtmlPermissionColour(ByVal PermissionItem As Tuple(Of PermissionEntry, List(Of PermissionEntry))) As String
        'Figure out colour block to write out - we want to make this the highest rated permission from ANY ACE that applies to this combined entry

        'Get the most permissive permission in this combined entry as our ceiling starting point
        Dim MostPermissive As ActiveDirectoryRights = PermissionEntry.GetHighestRatedPermission(PermissionItem.Item1)


        ' The loop starts from the primary entry's rating and changes it only on GenericAll, which
        ' stops the loop, or on GenericWrite; any other rating in a similar entry leaves it
        ' unchanged. For example, a primary rated GenericRead with one similar entry rated
        ' GenericWrite gives GenericWrite.
        For Each SimilarPermissionItem In PermissionItem.Item2
            'Get the highest rated permission for this entry
            Dim CurrentPermission As ActiveDirectoryRights = PermissionEntry.GetHighestRatedPermission(SimilarPermissionItem)

            ' A rating of zero is skipped, so an entry with no rated permission never changes the
            ' result.
            If CurrentPermission <> 0 Then
                If CurrentPermission = ActiveDirectoryRights.GenericAll Then
                    MostPermissive = ActiveDirectoryRights.GenericAll
                    Exit For
                ElseIf CurrentPermission = ActiveDirectoryRights.GenericWrite Then
                    MostPermissive = ActiveDirectoryRights.GenericWrite
                End If
            End If

        Next

        ' Now we know the highest permission in the group
        If MostPermissive = ActiveDirectoryRights.GenericAll Then
            'Write background colour
            Return "#FF6861"
        ElseIf MostPermissive = ActiveDirectoryRights.GenericWrite Then
            Return "#F3FC7C"
        ElseIf MostPermissive = ActiveDirectoryRights.GenericRead Then
            Return "#5FE968"
        End If
        Return String.Empty
    End Function

#Region "WriteHtmlRecursive"
    ''' <summary>
    ''' Writes the object's combined entries, each followed by its group-member rows, then recurses
    ''' into its sorted children. Colour is passed ByRef, so the toggle made before each child is
    ''' seen by later siblings and by the caller. Consecutive objects in the output therefore
    ''' alternate shading, except that an object without ACL rows still toggles it.
    ''' </summary>
    Private Sub WriteHtmlRecursive(ByVal Root As ADObjectResult, _
                                      ByVal Writer As StreamWriter, _
                                      ByRef Colour As String)
        Dim SimilarPermissions As List(Of Tuple(Of PermissionEntry, List(Of PermissionEntry)))
        Dim WriteObjectPath As Boolean

        ' An object with no ACL writes no rows but is still descended into, so its children are
        ' reported.
        If Root.ACL IsNot Nothing Then
            SimilarPermissions = GetCombinedPermissions(Root.ACL)

            For i = 0 To SimilarPermissions.Count - 1
                'First write out basic permission details
                WriteObjectPath = True

                ' With OnlyShowObjectPathOnce, only the object's first combined entry shows the
                ' path, and member rows never show it.
                If Me.Settings.OnlyShowObjectPathOnce AndAlso i <> 0 Then
                    WriteObjectPath = False
                End If

                Me.WriteHtmlTableEntry(SimilarPermissions(i), _
                                       Nothing, _
                                       Writer, _
                                       Root, _
                                       Colour, _
                                       WriteObjectPath)

                'Now other primary members if any
                For j = 0 To SimilarPermissions(i).Item1.Principal.GroupMembers.Count - 1
                    ' One row per member of the primary entry's principal; GetColumnValue then
                    ' reports the member's own name, type and SID.
                    Me.WriteHtmlTableEntry(SimilarPermissions(i), _
                                           SimilarPermissions(i).Item1.Principal.GroupMembers(j), _
                                           Writer, _
                                           Root, _
                                           Colour, _
                                           Not Me.Settings.OnlyShowObjectPathOnce)


                    If Me.Cancelled Then
                        Exit Sub
                    End If
                Next

                If Me.Cancelled Then
                    Exit Sub
                End If

            Next

        End If

        ' Children are sorted in place before they are written, so the caller's tree stays sorted
        ' after the export.
        If Root.Children IsNot Nothing Then
            Root.Children.Sort()

            For i = 0 To Root.Children.Count - 1

                ' Flips between no attribute and the light blue bgcolor attribute, once per child
                ' before its rows are written.
                If Colour = String.Empty Then
                    Colour = "bgcolor=""#DDEEFF"""

                Else
                    Colour = String.Empty

                End If

                WriteHtmlRecursive(Root.Children(i), Writer, Colour)

                If Me.Cancelled Then
                    Exit Sub
                End If
            Next
        End If

    End Sub
#End Region

#Region "WriteHtmlTreeRecursive"
    ''' <summary>
    ''' Writes one object as a list item holding its entries, then its children. With
    ''' PermissionsInSeparateNode the entries go under a "Permissions" item; with
    ''' LeafObjectsInSeparateNode the common leaf children (users, groups, computers, contacts,
    ''' service accounts) go under a "Leaf objects" item after the other children.
    ''' </summary>
    Private Sub WriteHtmlTreeRecursive(ByVal Root As ADObjectResult, _
                                       ByVal Writer As StreamWriter)

        Writer.WriteLine("<li>" & FixHtmlSpecialChars(Root.Name & " (" & Root.TypeDisplayText & ")") & "<ul>")

        ' With PermissionsInSeparateNode, the entries sit under their own "Permissions" item, and
        ' the children follow as siblings of that item.
        If Me.Settings.PermissionsInSeparateNode Then
            Writer.WriteLine("<li>Permissions<ul>")
        End If

        ' Entries are combined exactly as in the table, so the tree shows the same rows grouped
        ' under their object.
        If Root.ACL IsNot Nothing Then
            For Each PermissionItem In GetCombinedPermissions(Root.ACL)
                Dim EntryText As String = GetHtmlTreeEntryText(PermissionItem, Nothing, Root)

                ' Coloured as the table colours this entry's Permissions cell.
                If Me.Settings.UseColours AndAlso Me.Settings.SelectedColumns.Contains(ColumnType.Permissions) Then
                    ' The span is added after GetHtmlTreeEntryText has escaped the text, so it
                    ' stays markup.
                    Dim Colour As String = GetHtmlPermissionColour(PermissionItem)
                    If Colour <> String.Empty Then
                        EntryText = "<span style=""background-color:" & Colour & """>" & EntryText & "</span>"
                    End If
                End If

                Writer.WriteLine("<li>" & EntryText & "<ul>")

                ' Member lines use the same column text as the entry line but take their principal
                ' values from the member.
                For Each Member In PermissionItem.Item1.Principal.GroupMembers
                    Writer.WriteLine("<li>" & GetHtmlTreeEntryText(PermissionItem, Member, Root) & "</li>")
                Next

                Writer.WriteLine("</ul></li>")

                If Me.Cancelled Then
                    Exit Sub
                End If
            Next
        End If

        If Me.Settings.PermissionsInSeparateNode Then
            Writer.WriteLine("</ul></li>")
        End If

        If Root.Children IsNot Nothing Then
            Root.Children.Sort()

            ' Holds the common leaf children when LeafObjectsInSeparateNode is set, so they are
            ' written after the other children under a single "Leaf objects" item.
            Dim LeafChildren As New List(Of ADObjectResult)

            ' Children keep their sorted order within each group. For example, sorted children
            ' [user A, OU B, user C] with the setting on come out as OU B, then Leaf objects: A,
            ' C.
            For Each Child In Root.Children
                If Me.Settings.LeafObjectsInSeparateNode AndAlso Child.IsCommonLeafObject Then
                    LeafChildren.Add(Child)
                Else
                    WriteHtmlTreeRecursive(Child, Writer)
                End If

                If Me.Cancelled Then
                    Exit Sub
                End If
            Next

            ' The "Leaf objects" item appears only when at least one leaf child was set aside;
            ' with the setting off, the list stays empty.
            If LeafChildren.Count > 0 Then
                Writer.WriteLine("<li>Leaf objects<ul>")

                For Each Child In LeafChildren
                    WriteHtmlTreeRecursive(Child, Writer)

                    If Me.Cancelled Then
                        Exit Sub
                    End If
                Next

                Writer.WriteLine("</ul></li>")
            End If
        End If

        Writer.WriteLine("</ul></li>")

    End Sub

    ''' <summary>
    ''' The selected columns as "Header: value" pairs, without empty values and without the path
    ''' and type columns, which the object's own item shows.
    ''' </summary>
    Private Function GetHtmlTreeEntryText(ByVal PermissionItem As Tuple(Of PermissionEntry, List(Of PermissionEntry)), _
                                          ByVal Member As GroupMember, _
                                          ByVal AdObject As ADObjectResult) As String
        ' Pieces are gathered unescaped and escaped once at the end, so the caller must not escape
        ' the result again.
        Dim Parts As New List(Of String)

        ' Columns keep their SelectedColumns order. For example, Allow/Deny then Inherited would
        ' give "Allow/Deny: Allow; Inherited: ..." joined by "; ".
        For Each Column In Me.Settings.SelectedColumns
            If Column <> ColumnType.ObjectPath AndAlso Column <> ColumnType.ObjectType Then
                Dim ColText As String = GetColumnValue(PermissionItem, Member, Column, AdObject)

                If Not String.IsNullOrEmpty(ColText) Then
                    Parts.Add(GetHeaderFromType(Column) & ": " & ColText)
                End If
            End If
        Next

        ' An entry whose selected columns are all empty, or are only path and type, gives an empty
        ' string.
        Return FixHtmlSpecialChars(String.Join("; ", Parts))
    End Function
#End Region

#Region "WriteCsvRecursive"

    ''' <summary>
    ''' Same walk as WriteHtmlRecursive but without shading: one line per combined entry, followed
    ''' by one line per member of that entry's principal, then the sorted children.
    ''' </summary>
    Private Sub WriteCsvRecursive(ByVal Root As ADObjectResult, _
                                      ByVal Writer As StreamWriter)
        Dim SimilarPermissions As List(Of Tuple(Of PermissionEntry, List(Of PermissionEntry)))

        ' An object without an ACL writes no lines, but its children are still written.
        If Root.ACL IsNot Nothing Then
            SimilarPermissions = GetCombinedPermissions(Root.ACL)

            For i = 0 To SimilarPermissions.Count - 1
                'First write out basic permission details
                Me.WriteCsvEntry(SimilarPermissions(i), Nothing, Writer, Root)

                'Now other primary members if any
                For j = 0 To SimilarPermissions(i).Item1.Principal.GroupMembers.Count - 1
                    Me.WriteCsvEntry(SimilarPermissions(i), SimilarPermissions(i).Item1.Principal.GroupMembers(j), Writer, Root)

                    If Me.Cancelled Then
                        Exit Sub
                    End If
                Next

                If Me.Cancelled Then
                    Exit Sub
                End If

            Next

        End If

        ' Sorting here mutates the caller's tree, as in the other exports.
        If Root.Children IsNot Nothing Then
            Root.Children.Sort()

            For i = 0 To Root.Children.Count - 1

                WriteCsvRecursive(Root.Children(i), Writer)

                If Me.Cancelled Then
                    Exit Sub
                End If
            Next
        End If

    End Sub

#End Region


    ''' <summary>
    ''' Maps one column to text for a combined entry, or for one of its group members when Member is
    ''' set. Principal columns then describe the member instead of the entry's principal. Columns
    ''' about the object read AdObject, and entry columns read PermissionItem; the Members sheet
    ''' calls this with both set to Nothing and only member-based columns. Unknown columns give an
    ''' empty string.
    ''' </summary>
    Private Function GetColumnValue(ByVal PermissionItem As Tuple(Of PermissionEntry, List(Of PermissionEntry)), _
                                    ByVal Member As GroupMember, _
                                    ByVal Column As ColumnType, _
                                    ByVal AdObject As ADObjectResult) As String

        ' Starts empty so that Unspecified and a FromGroup row without a member both return an
        ' empty string.
        Dim ReturnString As String = String.Empty

        Select Case Column
            Case ColumnType.AllowDeny
                If PermissionItem.Item1.AllowOrDeny = True Then
                    ReturnString = "Allow"
                Else
                    ReturnString = "Deny"
                End If

            Case ColumnType.ApplyTo
                ReturnString = PermissionEntry.GetApplyToDisplayText(PermissionItem.Item1.ApplyTo, PermissionItem.Item1.ChildClassInheriting)

            Case ColumnType.ApplyToDirectChildrenOnly
                ReturnString = PermissionItem.Item1.ApplyToDirectChildrenOnly

            ' On the entry's own row, there is no member and so no group to report.
            Case ColumnType.FromGroup
                If Member IsNot Nothing Then
                    ReturnString = Member.ParentGroupName
                End If

            Case ColumnType.Inherited
                ReturnString = PermissionItem.Item1.IsInherited

            ' The three object columns read only AdObject, so they are the same for every row of
            ' one object.
            Case ColumnType.ObjectOwner
                ReturnString = AdObject.OwnerDisplayName

            Case ColumnType.ObjectPath
                ReturnString = AdObject.DisplayPathReversed

            Case ColumnType.ObjectType
                ReturnString = AdObject.TypeDisplayText

            ' Joins the individual permissions of the primary entry and of all similar entries
            ' into one sorted list; duplicates are not removed. This is how combining puts several
            ' ACEs on one row.
            Case ColumnType.Permissions
                Dim OutputList As New List(Of String)
                OutputList.AddRange(PermissionItem.Item1.IndividualPermissions)

                For i = 0 To PermissionItem.Item2.Count - 1
                    OutputList.AddRange(PermissionItem.Item2(i).IndividualPermissions)
                Next

                ' PermissionStringComparer.SharedComparer sets the display order; the list is then
                ' joined with ", ".
                OutputList.Sort(PermissionStringComparer.SharedComparer)

                Dim PermissionsText As New StringBuilder

                For i = 0 To OutputList.Count - 1
                    If i <> 0 Then
                        PermissionsText.Append(", ")
                    End If

                    PermissionsText.Append(OutputList(i))

                Next

                ReturnString = PermissionsText.ToString

            ' Each principal column takes the member's principal on member rows and the entry's
            ' principal otherwise.
            Case ColumnType.PrincipalDisplayName
                If Member Is Nothing Then
                    ReturnString = PermissionItem.Item1.Principal.DisplayName
                Else
                    ReturnString = Member.Principal.DisplayName
                End If

            Case ColumnType.PrincipalName
                If Member Is Nothing Then
                    ReturnString = PermissionItem.Item1.Principal.DomainAndUsername
                Else
                    ReturnString = Member.Principal.DomainAndUsername
                End If

            Case ColumnType.PrincipalSid
                If Member Is Nothing Then
                    ReturnString = PermissionItem.Item1.Principal.SidString
                Else
                    ReturnString = Member.Principal.SidString
                End If

            Case ColumnType.PrincipalType
                If Member Is Nothing Then
                    ReturnString = PermissionItem.Item1.Principal.TypeDisplayName
                Else
                    ReturnString = Member.Principal.TypeDisplayName
                End If
            ' Returns at once with the enum member's name, or an empty string on the entry's own
            ' row.
            Case ColumnType.MembershipType
                If Member Is Nothing Then
                    Return String.Empty
                Else
                    Return Member.MembershipType.ToString
                End If
        End Select

        Return ReturnString

    End Function

    ''' <summary>
    ''' Groups an ACL, in order of first appearance, into tuples of a primary entry and the similar
    ''' entries that share its row. An empty ACL gives an empty list.
    ''' </summary>
    Private Function GetCombinedPermissions(ByVal ACL As List(Of PermissionEntry)) As List(Of Tuple(Of PermissionEntry, List(Of PermissionEntry)))
        'Add each permission for each principal to the list and consolidate similar permissions based on chosen column settings

        'Each element in the returned list is a tuple comprising a primary permission entry with the 
        'first instance of a similar permission and a nested list containing all other permissions that
        'are "similar" so they appear in one row, but can have different individual permissions

        Dim Output As New List(Of Tuple(Of PermissionEntry, List(Of PermissionEntry)))
        ' Without CombineSimilarPermissions, every ACL entry becomes its own tuple with an empty
        ' list, duplicates included.
        For i = 0 To ACL.Count - 1
            'See if current file permission has already been added to group

            Dim Added As Boolean = False

            ' With combining on, each entry is compared only until its first matching group: an
            ' exact match of that group's primary or of one of its nested entries is dropped,
            ' otherwise the entry is appended to the group. For example, [A read, B read, A
            ' write], where A write differs from A read only in permissions, gives [(A read, [A
            ' write]), (B read, [])].
            If Me.Settings.CombineSimilarPermissions Then

                For Each outputitem As Tuple(Of PermissionEntry, List(Of PermissionEntry)) In Output

                    ' An entry equal to a primary already in the output is dropped outright rather
                    ' than nested.
                    If outputitem.Item1.IsEqualTo(ACL(i), False) Then
                        'This permission has already been added, skip any more processing
                        Added = True
                        Exit For

                    End If

                    ' Once the primary matches on everything but permissions, this group decides
                    ' the outcome (dropped or nested) and no later group is checked.
                    If outputitem.Item1.IsEqualOtherThanPermissions(ACL(i)) Then
                        'Check against all nested items in base tuple
                        For Each NestedItem As PermissionEntry In outputitem.Item2
                            If NestedItem.IsEqualTo(ACL(i), False) Then
                                Added = True
                                Exit For
                            End If
                        Next

                        'If added exit for now
                        If Added Then
                            Exit For
                        Else
                            'This is a different permission but with similar details so add it to the
                            'additional tuple list and exit for
                            outputitem.Item2.Add(ACL(i))
                            Added = True

                            Exit For
                        End If
                    End If
                Next
            End If

            ' An entry that matched no group starts a new one, with an empty list of similar
            ' entries.
            If Not Added Then
                Output.Add(New Tuple(Of PermissionEntry, List(Of PermissionEntry))(ACL(i), New List(Of PermissionEntry)))
            End If

        Next

        Return Output

    End Function

    ''' <summary>
    ''' For a given permission item write it in the CSV file
    ''' </summary>
    ''' <param name="PermissionItem">A tuple that includes the primary permission and a list of similar permissions to be shown on the same row</param>
    ''' <param name="Member"></param>
    ''' <param name="Writer"></param>
    ''' <param name="AdObject"></param>
    ''' <remarks></remarks>
    Private Sub WriteCsvEntry(ByVal PermissionItem As Tuple(Of PermissionEntry, List(Of PermissionEntry)), _
                              ByVal Member As GroupMember, _
                              ByVal Writer As StreamWriter, _
                              ByVal AdObject As ADObjectResult)

        ' Each field is wrapped in double quotes, and embedded quotes are doubled: a value He said
        ' "hi" is written as "He said ""hi""".
        Dim ColValue As String
        For i = 0 To Me.Settings.SelectedColumns.Count - 1
            ColValue = GetColumnValue(PermissionItem, Member, Me.Settings.SelectedColumns(i), AdObject)

            ' Null, empty and whitespace-only values are all written as a single quoted space.
            ' This also guards the Replace call below against Nothing.
            If String.IsNullOrWhiteSpace(ColValue) Then
                ColValue = " "
            End If

            Writer.Write("""" & ColValue.Replace("""", """""") & """")
            ' A comma is written after every field except the last, matching the header line's
            ' layout.
            If i <> Me.Settings.SelectedColumns.Count - 1 Then
                Writer.Write(",")
            End If
        Next

        Writer.WriteLine()

    End Sub

    ''' <summary>
    ''' Writes one object's rows to the report sheet, then recurses into its sorted children.
    ''' LastRow is passed ByRef through the whole walk, so rows follow each other across objects.
    ''' The width dictionaries are shared too, so widths grow across the whole export.
    ''' </summary>
    Private Sub WriteXlsxRecursive(ByVal Root As ADObjectResult, _
                                   ByVal Sheet As XLSheet, _
                                   ByVal MembersSheet As XLSheet, _
                                   ByRef LastRow As Integer, _
                                   ByVal RegularStyle As XLStyle, _
                                   ByVal FullControlStyle As XLStyle, _
                                   ByVal ReadStyle As XLStyle, _
                                   ByVal ModifyStyle As XLStyle, _
                                   ByVal HyperlinkStyle As XLStyle, _
                                   ByVal HeaderStyle As XLStyle, _
                                   ByVal BoldStyle As XLStyle, _
                                   ByVal MinWidths As Dictionary(Of ColumnType, Integer), _
                                   ByVal MemberMinWidths As Dictionary(Of ColumnType, Integer))

        Dim SimilarPermissions As List(Of Tuple(Of PermissionEntry, List(Of PermissionEntry)))
        Dim WriteObjectPath As Boolean

        ' An object without an ACL adds no rows, but its children are still visited.
        If Root.ACL IsNot Nothing Then
            SimilarPermissions = GetCombinedPermissions(Root.ACL)

            For i = 0 To SimilarPermissions.Count - 1
                'First write out basic permission details
                WriteObjectPath = True

                ' As in the HTML table, only the first combined entry of an object shows the path
                ' when OnlyShowObjectPathOnce is set.
                If Me.Settings.OnlyShowObjectPathOnce AndAlso i <> 0 Then
                    WriteObjectPath = False
                End If

                'Add permission to main permissions sheet
                'If the permission has group members then add this first

                If Me.Settings.GroupsOnSeparateSheet AndAlso SimilarPermissions(i).Item1.Principal.GroupMembers.Count > 0 Then

                    'Add the group members if the location row if this principal has not already been seen
                    'The dictionary of group members keyed by group name serves as a seen filter
                    If Not _GroupLocationsByName.ContainsKey(SimilarPermissions(i).Item1.Principal.PrincipalName) Then

                        'Add the Group name and account information
                        MembersSheet.Item(_LastGroupMemberRow + 2, 1).Value = SimilarPermissions(i).Item1.Principal.PrincipalName & " Members"
                        ' The title goes at _LastGroupMemberRow + 2, and its stored reference
                        ' names row _LastGroupMemberRow + 3 in column B. With zero-based row
                        ' indexes, that is this title cell, so the link lands on the group's
                        ' heading.
                        MembersSheet.Item(_LastGroupMemberRow + 2, 1).Style = BoldStyle
                        ' Widens the title so the "<group> Members" text spans the block's
                        ' columns.
                        MembersSheet.MergedCells.Add(_LastGroupMemberRow + 2, 1, 1, 5)

                        'Add the info about this group to the collection
                        _GroupLocationsByName.Add(SimilarPermissions(i).Item1.Principal.PrincipalName, "B" & CStr(_LastGroupMemberRow + 3))

                        'Write out the headers
                        For y = 0 To _GroupMemberHeadings.Count - 1
                            ' The header row follows directly under the title, with the fixed
                            ' _GroupMemberHeadings columns starting at column 1.
                            MembersSheet.Item(_LastGroupMemberRow + 3, y + 1).Style = HeaderStyle
                            MembersSheet.Item(_LastGroupMemberRow + 3, y + 1).Value = GetHeaderFromType(_GroupMemberHeadings(y))

                        Next

                        ' After this, the counter points at the header row, and each member row
                        ' below advances it by one.
                        _LastGroupMemberRow = _LastGroupMemberRow + 3

                        'Then write each record
                        For y = 0 To SimilarPermissions(i).Item1.Principal.GroupMembers.Count - 1
                            ' For example, starting at 0, a group with two members gets its title
                            ' at row 2, its header at row 3 and its members at rows 4 and 5. The
                            ' counter ends at 5, so the next group's title lands at row 7, leaving
                            ' row 6 blank.
                            _LastGroupMemberRow = _LastGroupMemberRow + 1

                            ' Every member cell gets the bordered regular style, even when its
                            ' value is empty.
                            For x = 0 To _GroupMemberHeadings.Count - 1
                                MembersSheet.Item(_LastGroupMemberRow, x + 1).Style = RegularStyle

                                'Now figure out what value to set
                                Dim SheetValue As String = GetColumnValue(Nothing, SimilarPermissions(i).Item1.Principal.GroupMembers(y), _GroupMemberHeadings(x), Nothing)

                                MembersSheet.Item(_LastGroupMemberRow, x + 1).Value = SheetValue

                                'Finally check if the value is wider than min col width and reset if so
                                Dim MinSiz As Integer = MemberMinWidths(_GroupMemberHeadings(x))
                                ' Uses the same width rule as the report sheet, applied to this
                                ' member's value.
                                Dim SheetWidth As Integer = 0
                                If SheetValue.Length < 5 Then
                                    SheetWidth = SheetValue.Length * (ShortExcelTextMultiplier + 16)
                                Else
                                    SheetWidth = SheetValue.Length * LongExcelTextMultiplier
                                End If

                                ' Widths only ever grow; a narrower value leaves the header's
                                ' width in place.
                                If SheetWidth > MinSiz Then
                                    MemberMinWidths(_GroupMemberHeadings(x)) = SheetWidth
                                End If

                            Next
                        Next

                    End If
                    'add the current permission with a link to this new member sheet

                    WriteXlsxEntry(SimilarPermissions(i), _
                                   Nothing, _
                                   Sheet, _
                                   LastRow, _
                                   Root, _
                                   WriteObjectPath, _
                                   RegularStyle, _
                                   FullControlStyle, _
                                   ReadStyle, _
                                   ModifyStyle, _
                                   HyperlinkStyle, _
                                   MinWidths)

                Else
                    ' Without a separate members sheet, or for a principal without members, the
                    ' entry's row is followed by inline member rows, as in the CSV.
                    WriteXlsxEntry(SimilarPermissions(i), _
                                   Nothing, _
                                   Sheet, _
                                   LastRow, _
                                   Root, _
                                   WriteObjectPath, _
                                   RegularStyle, _
                                   FullControlStyle, _
                                   ReadStyle, _
                                   ModifyStyle, _
                                   HyperlinkStyle, _
                                   MinWidths)

                    'Now other primary members if any
                    For j = 0 To SimilarPermissions(i).Item1.Principal.GroupMembers.Count - 1
                        ' Member rows show the path only when OnlyShowObjectPathOnce is off.
                        WriteXlsxEntry(SimilarPermissions(i), _
                                       SimilarPermissions(i).Item1.Principal.GroupMembers(j), _
                                       Sheet, _
                                       LastRow, _
                                       Root, _
                                       Not Me.Settings.OnlyShowObjectPathOnce, _
                                       RegularStyle, _
                                       FullControlStyle, _
                                       ReadStyle, _
                                       ModifyStyle, _
                                       HyperlinkStyle, _
                                       MinWidths)


                        If Me.Cancelled Then
                            Exit Sub
                        End If
                    Next

                End If

                If Me.Cancelled Then
                    Exit Sub
                End If

            Next

        End If

        If Root.Children IsNot Nothing Then
            ' Children are sorted in place and receive the same sheets, styles, row counter and
            ' width dictionaries.
            Root.Children.Sort()
            For i = 0 To Root.Children.Count - 1
                WriteXlsxRecursive(Root.Children(i), Sheet, MembersSheet, LastRow, RegularStyle, FullControlStyle, ReadStyle, ModifyStyle, HyperlinkStyle, HeaderStyle, BoldStyle, MinWidths, MemberMinWidths)

                If Me.Cancelled Then
                    Exit Sub
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Fills one report row for a combined entry, or for one member when Member is set, then
    ''' advances the caller's row number. Every call uses one row, even when all its cells are
    ''' empty. Cell widths are recorded in MinWidths, and group names link to their block on the
    ''' Members sheet.
    ''' </summary>
    Private Sub WriteXlsxEntry(ByVal PermissionItem As Tuple(Of PermissionEntry, List(Of PermissionEntry)), _
                               ByVal Member As GroupMember, _
                               ByVal Sheet As XLSheet, _
                               ByRef RowNumber As Integer, _
                               ByVal AdObject As ADObjectResult, _
                               ByVal WriteObjectPath As Boolean, _
                               ByVal RegularStyle As XLStyle, _
                               ByVal FullControlStyle As XLStyle, _
                               ByVal ReadStyle As XLStyle, _
                               ByVal ModifyStyle As XLStyle, _
                               ByVal HyperLinkStyle As XLStyle, _
                               ByVal MinWidths As Dictionary(Of ColumnType, Integer))


        ' Column i of SelectedColumns goes to sheet column ColOffset + i, matching the headers
        ' written in ExportToXlsx.
        For i = 0 To Me.Settings.SelectedColumns.Count - 1
            Dim CellValue As String = String.Empty

            If WriteObjectPath = False AndAlso Me.Settings.SelectedColumns(i) = ColumnType.ObjectPath Then
                CellValue = String.Empty

            Else
                CellValue = GetColumnValue(PermissionItem, Member, Me.Settings.SelectedColumns(i), AdObject)

            End If

            'Offset columns by 1 when the report details are shown
            Dim ColOffset As Integer = 1
            ' Must stay in step with TextColCountAdjust in ExportToXlsx; otherwise data would sit
            ' one column away from its header.
            If Me.Settings.IncludeReportDetails = False Then
                ColOffset = 0
            End If

            ' Empty cells still get the bordered regular style, so the grid has no gaps, and they
            ' never widen a column.
            If String.IsNullOrEmpty(CellValue) Then
                Sheet.Item(RowNumber, ColOffset + i).Value = String.Empty
                Sheet.Item(RowNumber, ColOffset + i).Style = RegularStyle

            Else
                ' Every non-empty cell uses the regular style unless it is a coloured Permissions
                ' cell or a linked group name.
                Dim PermissionCellStyle As XLStyle = RegularStyle

                'Figure out colour block to write out - we want to make this the highest rated permission from ANY ACE that applies to this combined entry
                If Me.Settings.UseColours AndAlso Me.Settings.SelectedColumns(i) = ColumnType.Permissions Then
                    'Get the most permissive permission in this combined entry as our ceiling starting point
                    Dim MostPermissive As ActiveDirectoryRights = PermissionEntry.GetHighestRatedPermission(PermissionItem.Item1)

                    ' Same rating rule as GetHtmlPermissionColour: only a GenericAll (which stops
                    ' the loop) or a GenericWrite in a similar entry changes the primary's rating.
                    ' GenericAll, GenericWrite and GenericRead then choose the full control,
                    ' modify and read styles; any other rating keeps the regular style.
                    For Each SimilarPermissionItem In PermissionItem.Item2
                        Dim CurrentPermission As ActiveDirectoryRights = PermissionEntry.GetHighestRatedPermission(SimilarPermissionItem)

                        If CurrentPermission <> 0 Then
                            If CurrentPermission = ActiveDirectoryRights.GenericAll Then
                                MostPermissive = ActiveDirectoryRights.GenericAll
                                Exit For
                            ElseIf CurrentPermission = ActiveDirectoryRights.GenericWrite Then
                                MostPermissive = ActiveDirectoryRights.GenericWrite
                            End If
                        End If

                    Next

                    ' Now we know the highest permission in the group
                    If MostPermissive = ActiveDirectoryRights.GenericAll Then
                        'Write background colour

                        PermissionCellStyle = FullControlStyle
                    ElseIf MostPermissive = ActiveDirectoryRights.GenericWrite Then
                        PermissionCellStyle = ModifyStyle

                    ElseIf MostPermissive = ActiveDirectoryRights.GenericRead Then
                        PermissionCellStyle = ReadStyle
                    End If
                End If

                'Check if the length of the text is the largest yet and update if so
                Dim MinWid As Integer = MinWidths(Me.Settings.SelectedColumns(i))
                ' For example, "Allow" gives 5 * 108 = 540, less than the "Allow/Deny" header's 10
                ' * 108 = 1080, so the width stays 1080.
                Dim TextWidth As Integer = 0
                If CellValue.Length < 5 Then
                    TextWidth = CellValue.Length * (ShortExcelTextMultiplier + 16)
                Else
                    TextWidth = CellValue.Length * LongExcelTextMultiplier

                End If

                ' The dictionary is shared with the caller, so the widest text from any row sets
                ' the final column width.
                If TextWidth > MinWid Then
                    MinWidths(Me.Settings.SelectedColumns(i)) = TextWidth
                End If

                'If we reach here we need to write the data to the cell
                Sheet.Item(RowNumber, ColOffset + i).Value = CellValue
                Sheet.Item(RowNumber, ColOffset + i).Style = PermissionCellStyle

                'Finally see if the object name is a group and the group has members and if so add a link to the record
                If Me.Settings.SelectedColumns(i) = ColumnType.PrincipalName OrElse Me.Settings.SelectedColumns(i) = ColumnType.PrincipalDisplayName Then
                    ' Links only the name columns of an entry whose principal has members, and
                    ' only when members are on their own sheet. This is also the only case in
                    ' which WriteXlsxRecursive writes no inline member rows.
                    If Me.Settings.GroupsOnSeparateSheet AndAlso PermissionItem.Item1.Principal.GroupMembers.Count > 0 Then
                        ' WriteXlsxRecursive adds the name to the dictionary before it calls this
                        ' method under the same condition, so through that caller the lookup
                        ' always succeeds and the log branch is not reached.
                        If _GroupLocationsByName.ContainsKey(PermissionItem.Item1.Principal.PrincipalName) Then
                            Sheet.Item(RowNumber, ColOffset + i).Style = HyperLinkStyle

                            ' Overwrites the cell with a HYPERLINK formula to an in-book reference
                            ' such as "#Members!B5". Its display text is PrincipalName in both
                            ' name columns, so in the display-name column it replaces the display
                            ' name.
                            Sheet.Item(RowNumber, ColOffset + i).Formula = "HYPERLINK(""#Members!" & _GroupLocationsByName(PermissionItem.Item1.Principal.PrincipalName) & """, """ & PermissionItem.Item1.Principal.PrincipalName & """)"

                        Else
                            Log.WriteDebugEntry("Error writing hyperlink formula: This group has members but no group with the name " & PermissionItem.Item1.Principal.PrincipalName & " was found in the group members cell location list")

                        End If
                    End If
                End If

            End If

        Next

        'Increment the row number
        RowNumber += 1

    End Sub

#End Region

    ''' <summary>
    ''' Gives the visible header of each column. It is used for the CSV and HTML headers, the tree's
    ''' "Header: value" labels and the Excel header cells, whose lengths set the starting column
    ''' widths. Unspecified and unknown values give an empty string.
    ''' </summary>
    Public Shared Function GetHeaderFromType(ByVal ColType As ColumnType) As String
        Select Case ColType
            Case ColumnType.AllowDeny
                Return "Allow/Deny"
            Case ColumnType.ApplyTo
                Return "Apply To"
            Case ColumnType.ApplyToDirectChildrenOnly
                Return "Apply To Direct Children Only"
            Case ColumnType.FromGroup
                Return "From Group"
            Case ColumnType.Inherited
                Return "Inherited"
            Case ColumnType.ObjectOwner
                Return "Object Owner"
            Case ColumnType.ObjectPath
                Return "Object Path"
            Case ColumnType.ObjectType
                Return "Object Type"
            Case ColumnType.Permissions
                Return "Permissions"
            Case ColumnType.PrincipalDisplayName
                Return "Account Display Name"
            Case ColumnType.PrincipalName
                Return "Account Name"
            Case ColumnType.PrincipalSid
                Return "Account SID"
            Case ColumnType.PrincipalType
                Return "Account Type"
            Case ColumnType.MembershipType
                Return "Membership Type"
            Case Else
                Return String.Empty
        End Select
    End Function

End Class
