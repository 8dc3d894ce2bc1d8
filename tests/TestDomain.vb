Imports Prinovan.ActiveDirectory.Permissions
Imports Xunit

' Reports on one server share the credentials registered for it, and a report that ends drops
' them, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test domain that stubs/dc/testdc.sh provisions and starts on this machine.
''' </summary>
Public Module TestDomain
    Public Const DomainName As String = "corp.example.test"
    Public Const DomainDn As String = "DC=corp,DC=example,DC=test"
    Public Const SalesDn As String = "OU=Sales," & DomainDn
    Public Const ReporterUsername As String = "CORP\reporter"
    Public Const ReporterPassword As String = "Rep0rter!Pass2026"

    ''' <summary>
    ''' Settings for a report run as the reporter account on OU=Sales, with the controller given
    ''' as localhost.
    ''' </summary>
    Public Function SalesReportSettings() As ReportSettings
        Return New ReportSettings With {.Domain = DomainName, .Username = ReporterUsername, .Password = ReporterPassword,
            .LdapServer = "localhost", .RootType = ReportSettings.ReportRootType.Custom, .RootDn = SalesDn}
    End Function
End Module
