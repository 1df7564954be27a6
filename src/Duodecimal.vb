''' <summary>
''' Month arithmetic on yyyyMM periods. DuoDate holds the first day of its month.
''' </summary>
Public Class Duodecimal
    Public DuoDate As Date

    Public Sub New(ByVal dtMonth As Date)
        DuoDate = New Date(dtMonth.Year, dtMonth.Month, 1)
    End Sub

    Public Function getPeriod() As String
        Return DuoDate.ToString("yyyyMM")
    End Function

    ''' <summary>
    ''' Moves the held month by intMonths, in place.
    ''' </summary>
    Public Sub Add(ByVal intMonths As Integer)
        DuoDate = DuoDate.AddMonths(intMonths)
    End Sub

    Public Shared Function Add(ByVal dtMonth As Date, ByVal intMonths As Integer) As Date
        Return dtMonth.AddMonths(intMonths)
    End Function
End Class
