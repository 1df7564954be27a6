''' <summary>
''' Builds SQL text for callers to run and formats numbers for display. The user query joins a
''' per-domain group table, named by appending strDomain, onto mstUser. The two BrandQF builders
''' share one pipe-separated param layout, so the removal update matches queued rows only when built
''' from the same arguments as the insert. Both format wrappers return "0.0" when formatting fails.
''' </summary>
Public Class ProjectFunctions


    Public Shared Function sql_get_Users(ByVal strDomainLogin As String, ByVal strDomain As String) As String
        ' strDomain is appended to the table and column names, so "X" gives mstUserGroupX joined
        ' on refUserGroupXID.
        Dim s As String = _
"SELECT * FROM mstUserGroup" + strDomain + " INNER JOIN mstUser ON mstUserGroup" + strDomain + ".UserGroupID = mstUser.refUserGroup" + strDomain + "ID" + _
" WHERE mstUser.strDomainLogin = '" + Replace(strDomainLogin, "'", "''") + "'"

        Return (s)
    End Function

    Public Shared Function FormatPercent(ByVal MyValue As Object, Optional ByVal intDecimals As Integer = 0, Optional ByVal IncludeLeadingDigit As TriState = Microsoft.VisualBasic.TriState.UseDefault, Optional ByVal UseParensForNeg As TriState = Microsoft.VisualBasic.TriState.UseDefault, Optional ByVal GroupDigits As TriState = Microsoft.VisualBasic.TriState.UseDefault) As String

        Try
            ' CDbl throws on non-numeric input, which lands in the Catch; only values above zero
            ' get a "+", so 0.125 with one decimal gives "+12.5%".
            If CDbl(MyValue) > 0 Then
                Return ("+" & Strings.FormatPercent(MyValue, intDecimals, IncludeLeadingDigit, UseParensForNeg, GroupDigits))
            Else
                Return (Strings.FormatPercent(MyValue, intDecimals, IncludeLeadingDigit, UseParensForNeg, GroupDigits))
            End If

        Catch ex As Exception
            Return "0.0"

        End Try

    End Function

    Public Shared Function FormatNumber(ByVal MyValue As Object, Optional ByVal intDecimals As Integer = 0, Optional ByVal IncludeLeadingDigit As TriState = Microsoft.VisualBasic.TriState.UseDefault, Optional ByVal UseParensForNeg As TriState = Microsoft.VisualBasic.TriState.UseDefault, Optional ByVal GroupDigits As TriState = Microsoft.VisualBasic.TriState.UseDefault) As String

        Try
            ' Chr(160) is a non-breaking space, which some cultures use as the group separator; it
            ' becomes a comma.
            Return (Strings.FormatNumber(MyValue, intDecimals, IncludeLeadingDigit, UseParensForNeg, GroupDigits).ToString.Replace(Chr(160), ","))
        Catch ex As Exception
            Return "0.0"
        End Try

    End Function

    Public Shared Function sql_insert_BrandQF_Job(ByVal BrandID As Integer, ByVal Finyear As Integer, ByVal BrandName As String, Optional ByVal CopyBrandID As Integer = 0) As String

        ' Keep this layout identical to the removal builder, or duplicates will no longer match.
        Dim value As String = "BrandID=" & CStr(BrandID) & _
"|Finyear=" & CStr(Finyear) & _
"|CopyBrandID=" & CStr(CopyBrandID) & _
"|BrandName=" & Replace(BrandName, "'", "''")

        Dim result As String = "INSERT INTO sysCronJob(dtCronJob, Type, param, Status)" & _
"VALUES('" & System.DateTime.Now.ToString("yyyyMMddHHmm") & "', 'BrandQF', '" & value & "', 'New')"

        Return (result)
    End Function

    Public Shared Function sql_remove_duplicate_BrandQF_Job(ByVal BrandID As Integer, ByVal Finyear As Integer, ByVal BrandName As String, Optional ByVal CopyBrandID As Integer = 0) As String

        Dim value As String = "BrandID=" & CStr(BrandID) & _
"|Finyear=" & CStr(Finyear) & _
"|CopyBrandID=" & CStr(CopyBrandID) & _
"|BrandName=" & Replace(BrandName, "'", "''")

        ' The LIKE pattern has no wildcards of its own, so it matches only New rows whose param
        ' equals this one.
        Dim result As String = "UPDATE sysCronJob SET Status = 'Removed', Result = 'Duplicate Job in Queue [" & System.DateTime.Now.ToString("yyyyMMdd HH:mm:ss") & "]' WHERE" & _
" Type = 'BrandQF' AND param like '" & value & "' AND Status = 'New' "

        Return (result)
    End Function


End Class
