Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' The data layer: shared calls over System.Data.SqlClient against the Superbowl database,
''' connecting with My.Settings.SQLConnectionDebug in a Debug build and SQLConnectionRelease
''' otherwise.
''' </summary>
Public Class db

    Private Shared ReadOnly Property ConnectionString As String
        Get
#If DEBUG Then
            Return My.Settings.SQLConnectionDebug
#Else
            Return My.Settings.SQLConnectionRelease
#End If
        End Get
    End Property

    ''' <summary>
    ''' Gives a DataSet for SQL that returns rows, and the number of rows affected for a
    ''' statement. On failure a SELECT gives Nothing and a statement -1. New SQL passes its
    ''' values as parameters.
    ''' </summary>
    Public Shared Function doQuery(ByVal sql As String, ByVal ParamArray parameters() As SqlParameter) As Object
        Try
            Using cn As New SqlConnection(ConnectionString), cmd As New SqlCommand(sql, cn)
                cmd.CommandTimeout = 600
                cmd.Parameters.AddRange(parameters)
                cn.Open()
                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    If rdr.FieldCount = 0 Then
                        rdr.Close()
                        Return rdr.RecordsAffected
                    End If
                    Dim ds As New DataSet
                    Call New ReaderLoader().Load(ds, rdr)
                    Return ds
                End Using
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("db.doQuery: " & ex.Message & " [" & sql & "]")
            If sql.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The first row, or Nothing when there is none. Every caller passes False for blnReserved,
    ''' which takes no part.
    ''' </summary>
    Public Shared Function getRow(ByVal sql As String, ByVal blnReserved As Boolean) As DataRow
        Dim ds As DataSet = TryCast(doQuery(sql), DataSet)
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then Return Nothing
        Return ds.Tables(0).Rows(0)
    End Function

    ''' <summary>
    ''' Runs a statement on the thread pool, so the request does not wait for it. Both callers
    ''' pass True for blnAsync.
    ''' </summary>
    Public Shared Sub doQueryAsync(ByVal sql As String, ByVal blnAsync As Boolean)
        Threading.ThreadPool.QueueUserWorkItem(Sub(state) doQuery(sql))
    End Sub

    ''' <summary>
    ''' Runs sql and pivots it in memory: one row per distinct value of the row columns (the
    ''' items of rowColumns), one column per distinct value of pivotColumn, holding the data
    ''' column that dataColumns(2) names and dataColumns(1) aggregates (a repeated cell is
    ''' summed). The row columns' SQL expressions are already in sql.
    ''' </summary>
    Public Shared Function doQueryXTab(ByVal sql As String, ByVal rowColumns As Collection, ByVal pivotColumn As String,
                                       ByVal dataColumns As Collection, ByVal expressions As Collection) As DataSet
        Dim dtSource As DataTable = CType(doQuery(sql), DataSet).Tables(0)
        Dim dtPivot As New DataTable
        Dim rowsByKey As New Dictionary(Of String, DataRow)
        Dim strData As String = dataColumns(2)

        For Each strColumn As String In rowColumns
            dtPivot.Columns.Add(strColumn, dtSource.Columns(strColumn).DataType)
        Next

        For Each drSource As DataRow In dtSource.Rows
            Dim strKey As String = ""
            For Each strColumn As String In rowColumns
                strKey &= drSource(strColumn).ToString & vbTab
            Next
            Dim drPivot As DataRow = Nothing
            If Not rowsByKey.TryGetValue(strKey, drPivot) Then
                drPivot = dtPivot.NewRow
                For Each strColumn As String In rowColumns
                    drPivot(strColumn) = drSource(strColumn)
                Next
                dtPivot.Rows.Add(drPivot)
                rowsByKey.Add(strKey, drPivot)
            End If

            Dim strPivot As String = drSource(pivotColumn).ToString
            If Not dtPivot.Columns.Contains(strPivot) Then dtPivot.Columns.Add(strPivot, dtSource.Columns(strData).DataType)
            If IsDBNull(drPivot(strPivot)) Then
                drPivot(strPivot) = drSource(strData)
            ElseIf Not IsDBNull(drSource(strData)) Then
                drPivot(strPivot) += drSource(strData)
            End If
        Next

        Dim ds As New DataSet
        ds.Tables.Add(dtPivot)
        Return ds
    End Function

    ''' <summary>
    ''' Collapses the rows of ds.Tables(0) that share the key column into one row, in the order
    ''' the keys first appear. Each cell takes the first value that a row gives it; a cell that
    ''' no row fills reads as its type's empty value.
    ''' </summary>
    Public Shared Function MergeDataSets(ByVal ds As DataSet, ByVal strKey As String) As DataTable
        Dim dtSource As DataTable = ds.Tables(0)
        Dim dtResult As DataTable = dtSource.Clone()
        Dim rowsByKey As New Dictionary(Of String, DataRow)

        For Each drSource As DataRow In dtSource.Rows
            Dim drResult As DataRow = Nothing
            If Not rowsByKey.TryGetValue(drSource(strKey).ToString, drResult) Then
                drResult = dtResult.NewRow
                dtResult.Rows.Add(drResult)
                rowsByKey.Add(drSource(strKey).ToString, drResult)
            End If
            For i As Integer = 0 To dtSource.Columns.Count - 1
                If IsDBNull(drResult(i)) Then drResult(i) = drSource(i)
            Next
        Next

        For Each drResult As DataRow In dtResult.Rows
            CleanData(drResult)
        Next
        Return dtResult
    End Function

    ''' <summary>
    ''' Replaces DBNull in the row by its column type's empty value: 0, "" or False.
    ''' </summary>
    Public Shared Function CleanData(ByVal dr As DataRow) As DataRow
        For Each dc As DataColumn In dr.Table.Columns
            If IsDBNull(dr(dc)) Then
                If dc.DataType Is GetType(String) Then
                    dr(dc) = ""
                Else
                    dr(dc) = Activator.CreateInstance(dc.DataType)
                End If
            End If
        Next
        Return dr
    End Function

    Public Shared Function nz(ByVal value As Object, ByVal objDefault As Object) As Object
        If value Is Nothing OrElse IsDBNull(value) Then Return objDefault
        Return value
    End Function

    ''' <summary>
    ''' Makes text safe to stand inside '...' in SQL. Nothing gives "".
    ''' </summary>
    Public Shared Function CleanString(ByVal text As String) As String
        If text Is Nothing Then Return ""
        Return text.Replace("'", "''")
    End Function

    Private Class ReaderLoader
        Inherits DataAdapter

        Public Sub Load(ByVal ds As DataSet, ByVal rdr As IDataReader)
            Fill(ds, "Table", rdr, 0, 0)
        End Sub
    End Class
End Class
