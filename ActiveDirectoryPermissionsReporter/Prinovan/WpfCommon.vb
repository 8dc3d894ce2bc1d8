Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Global.Prinovan.WpfCommon

    ''' <summary>
    ''' Helpers for WPF element trees and list views.
    ''' </summary>
    Public NotInheritable Class UiHelpers

        ''' <summary>
        ''' Walks up from Source, itself included, to the first element of type T. Returns Nothing
        ''' if there is none.
        ''' </summary>
        Public Shared Function VisualUpwardSearch(Of T As DependencyObject)(Source As DependencyObject) As T
            While Source IsNot Nothing AndAlso Not TypeOf Source Is T
                If TypeOf Source Is Visual OrElse TypeOf Source Is Media3D.Visual3D Then
                    Source = VisualTreeHelper.GetParent(Source)
                Else
                    Source = LogicalTreeHelper.GetParent(Source)
                End If
            End While
            Return DirectCast(Source, T)
        End Function

        ''' <summary>
        ''' Makes an auto-sized column measure its content again.
        ''' </summary>
        Public Shared Sub ResizeColumn(Column As GridViewColumn)
            If Double.IsNaN(Column.Width) Then Column.Width = Column.ActualWidth
            Column.Width = Double.NaN
        End Sub

    End Class

    Public Class SortableObservableCollection(Of T)
        Inherits ObservableCollection(Of T)
    End Class

End Namespace
