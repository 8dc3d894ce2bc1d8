Imports Prinovan.ActiveDirectory.Permissions

''' <summary>
''' One row of the error log list.
''' </summary>
Public Class ErrorDetailItem
    ''' <summary>
    ''' The log entry behind this row. Both display properties read it on every get, so they throw
    ''' if it is left Nothing.
    ''' </summary>
    Public Property ErrorData As ErrorDetails

    Public ReadOnly Property TypeDisplayText As String
        Get
            ' Only Warning and FatalError get their own text. Any other type value shows as
            ' "Error".
            Select Case ErrorData.Type
                Case ErrorDetails.ErrorType.Warning
                    Return "Warning"
                Case ErrorDetails.ErrorType.FatalError
                    Return "Fatal Error"
                Case Else
                    Return "Error"
            End Select
        End Get
    End Property

    Public ReadOnly Property TimeDisplayText As String
        Get
            Return ErrorData.Time.ToString()
        End Get
    End Property
End Class
