''' <summary>
''' Turns compact numeric date stamps into display text, records a user's sign-in, and works out the
''' bounds of the last completed fiscal year. The two fiscal functions each read the company row and
''' today's yyyyMM period row and compute their date on their own, so they can be called in any
''' order. LogginUser puts the matched user row in the session before it writes a usage entry, and
''' that entry's stamp uses the 14-digit form DisplayDate reads.
''' </summary>
Public Class SystemFunctions

    ''' <summary>
    ''' The stamp's length picks the layout: 6 is yyyyMM on day 1, 8 is yyyyMMdd, 12 adds HHmm, 14
    ''' adds ss, and 18 is read as a tick count. A non-empty format replaces the default pattern in
    ''' every case.
    ''' </summary>
    Public Shared Function DisplayDate(strDT As String, Optional format As String = "") As String
        Try
            Dim dt As Date
            Select Case strDT.Length
                Case 6
                    dt = New Date(CInt(strDT.Substring(0, 4)), CInt(strDT.Substring(4, 2)), 1)
                    If format = "" Then
                        Return (dt.ToString("MMM yyyy"))
                    Else
                        Return (dt.ToString(format))
                    End If
                Case 8
                    dt = New Date(CInt(strDT.Substring(0, 4)), CInt(strDT.Substring(4, 2)), CInt(strDT.Substring(6, 2)))
                    If format = "" Then
                        Return (dt.ToString("d MMM yyyy"))
                    Else
                        Return (dt.ToString(format))
                    End If
                Case 12
                    ' The stamp has no seconds, so they are 0.
                    dt = New Date(CInt(strDT.Substring(0, 4)), CInt(strDT.Substring(4, 2)), CInt(strDT.Substring(6, 2)), CInt(strDT.Substring(8, 2)), CInt(strDT.Substring(10, 2)), 0)
                    If format = "" Then
                        Return (dt.ToString("d MMM yyyy HH:mm"))
                    Else
                        Return (dt.ToString(format))
                    End If
                Case 14
                    dt = New Date(CInt(strDT.Substring(0, 4)), CInt(strDT.Substring(4, 2)), CInt(strDT.Substring(6, 2)), CInt(strDT.Substring(8, 2)), CInt(strDT.Substring(10, 2)), CInt(strDT.Substring(12, 2)))
                    If format = "" Then
                        ' Seconds are parsed but left out of this default, so 12- and 14-digit
                        ' stamps display alike.
                        Return (dt.ToString("d MMM yyyy HH:mm"))
                    Else
                        Return (dt.ToString(format))
                    End If
                Case 18
                    dt = New Date(CLng(strDT))
                    If format = "" Then
                        Return (dt.ToString("d MMM yyyy HH:mm:ss"))
                    Else
                        Return (dt.ToString(format))
                    End If
            End Select

        Catch ex As System.InvalidCastException
            ' Non-numeric text makes CInt throw this and gives "n/a". Other failures, such as
            ' month 13 or a null stamp, fall to "err".
            Return "n/a"
        Catch ex As Exception
            Return "err"
        End Try
        ' Reached only when the length is none of the handled five.
        Return Nothing
    End Function

    ''' <summary>
    ''' True only when a user row is found and the log insert succeeds. If the insert throws, the
    ''' session already holds the user even though False is returned.
    ''' </summary>
    Public Shared Function LogginUser(ByVal Request As Object, ByRef Session As Object) As Boolean
        Dim strUserID As String = db.CleanString(CStr(Request.ServerVariables("LOGON_USER").ToUpper()))
        Try
            Dim rowUser As Object = db.getRow(ProjectFunctions.sql_get_Users(strUserID, "Forecast"), False)
            If rowUser IsNot Nothing Then
                Session.Item("USER") = rowUser
                Threading.Thread.Sleep(13)

                db.doQuery("INSERT INTO mstUsageLog(mstUserID, dtStamp, strSystem) VALUES (" & rowUser("UserID") & ", '" & Date.Now.ToString("yyyyMMddHHmmss") & "', 'Forecast')")
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    Shared Function getLastCompletedFiscalStart() As Date
        Dim rowCompany As Object = db.getRow("SELECT * FROM mstCompany WHERE CompanyID = 1", False)
        Dim rowCurrentPeriod As Object = db.getRow("SELECT * FROM mstPeriod WHERE strPeriod = '" & Date.Today.ToString("yyyyMM") & "'", False)

        ' With start month "01", the last completed year starts in January of intFiscalYear-1.
        ' Otherwise it starts two years back: for fiscal year N and start "07", that is month 7 of
        ' N-2.
        If rowCompany("strFYStart") = "01" Then
            Return (New Date(CInt(rowCurrentPeriod("intFiscalYear") - 1), 1, 1))
        Else
            Return (New Date(CInt(rowCurrentPeriod("intFiscalYear") - 2), CInt(rowCompany("strFYStart")), 1))
        End If
    End Function

    Shared Function getLastCompletedFiscalEnd() As Date
        Dim rowCompany As Object = db.getRow("SELECT * FROM mstCompany WHERE CompanyID = 1", False)
        Dim rowCurrentPeriod As Object = db.getRow("SELECT * FROM mstPeriod WHERE strPeriod = '" & Date.Today.ToString("yyyyMM") & "'", False)

        If rowCompany("strFYStart") = "01" Then
            Return (New Date(CInt(rowCurrentPeriod("intFiscalYear") - 1), 12, 1))
        Else
            ' This is the first day of the end month, not its last day. For fiscal year N and end
            ' "06", it is month 6 of N-1, matching the start above.
            Return (New Date(CInt(rowCurrentPeriod("intFiscalYear") - 1), CInt(rowCompany("strFYEnd")), 1))
        End If
    End Function

End Class
