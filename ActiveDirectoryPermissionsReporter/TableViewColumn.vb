Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Prinovan.ActiveDirectory.Permissions

''' <summary>
''' A column of the results table view. AllColumns holds every column in display order.
''' </summary>
Public Class TableViewColumn
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every column the table can show. MembershipType has no column in the table view.
    ''' </summary>
    Public Shared Property AllColumns As List(Of TableViewColumn) = CreateAllColumns()

    Public Property Type As ResultsExporter.ColumnType
    Public Property Header As String
    Public Property Visible As Boolean
    Public Property Column As GridViewColumn

    Private _IsChecked As Boolean
    Public Property IsChecked As Boolean
        Get
            Return _IsChecked
        End Get
        Set(value As Boolean)
            _IsChecked = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecked"))
        End Set
    End Property

    Private Shared Function CreateAllColumns() As List(Of TableViewColumn)
        Dim columns As New List(Of TableViewColumn)
        For Each columnType As ResultsExporter.ColumnType In [Enum].GetValues(GetType(ResultsExporter.ColumnType))
            If columnType <> ResultsExporter.ColumnType.Unspecified AndAlso columnType <> ResultsExporter.ColumnType.MembershipType Then
                columns.Add(New TableViewColumn With {.Type = columnType, .Header = ResultsExporter.GetHeaderFromType(columnType)})
            End If
        Next
        Return columns
    End Function

    ''' <summary>
    ''' Finds the column whose ColumnType has the given name, as saved in the VisibleColumns
    ''' setting. Returns Nothing for an unknown name.
    ''' </summary>
    Public Shared Function GetColumnFromTypeText(TypeText As String) As TableViewColumn
        Dim columnType As ResultsExporter.ColumnType
        If Not [Enum].TryParse(TypeText, columnType) Then Return Nothing
        Return AllColumns.Find(Function(c) c.Type = columnType)
    End Function

    ''' <summary>
    ''' Moves the column of the given type to Index in AllColumns.
    ''' </summary>
    Public Shared Sub MoveColumn(ColumnType As ResultsExporter.ColumnType, Index As Integer)
        Dim column = AllColumns.Find(Function(c) c.Type = ColumnType)
        If column Is Nothing Then Return
        AllColumns.Remove(column)
        AllColumns.Insert(Math.Min(Index, AllColumns.Count), column)
    End Sub

    ''' <summary>
    ''' Returns the path of the ResultsTreeItem property that the column with this header shows,
    ''' or Nothing if no column has that header.
    ''' </summary>
    Public Shared Function GetPropertyPathFromHeader(Header As String) As String
        Dim column = AllColumns.Find(Function(c) c.Header = Header)
        Return TryCast(column?.Column?.DisplayMemberBinding, Binding)?.Path?.Path
    End Function
End Class
