' Stand-in for SQL Server (see Program.vb): runs the rewritten T-SQL on Debian's libsqlite3 and
' types each result column as SQL Server would, for the TDS answer.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>
''' With only these four kinds, a date or time column reaches the client as text, unlike SQL Server,
''' which sends it as a date type that SqlClient reads as a DateTime.
''' </summary>
Public Enum ColumnKind
    Bit
    Int
    [Decimal]
    Text
End Enum

Public Class ResultColumn
    Public Name As String
    Public Kind As ColumnKind
    Public Wide As Boolean      ' Int: 8 bytes
    Public Scale As Integer     ' Decimal
End Class

''' <summary>One statement's answer: columns and rows, or, with no columns, the rows changed.</summary>
Public Class StatementResult
    Public Columns As New List(Of ResultColumn)
    Public Rows As New List(Of Object())
    Public Changes As Integer
End Class

Public Class SqliteEngine
    Private Const Lib3 As String = "libsqlite3.so.0"
    <DllImport(Lib3)> Private Shared Function sqlite3_open16(<MarshalAs(UnmanagedType.LPWStr)> file As String, ByRef db As IntPtr) As Integer
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_prepare16_v2(db As IntPtr, sql As IntPtr, nBytes As Integer, ByRef stmt As IntPtr, ByRef tail As IntPtr) As Integer
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_step(stmt As IntPtr) As Integer
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_finalize(stmt As IntPtr) As Integer
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_column_count(stmt As IntPtr) As Integer
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_column_name16(stmt As IntPtr, i As Integer) As IntPtr
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_column_decltype16(stmt As IntPtr, i As Integer) As IntPtr
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_column_type(stmt As IntPtr, i As Integer) As Integer
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_column_int64(stmt As IntPtr, i As Integer) As Long
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_column_double(stmt As IntPtr, i As Integer) As Double
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_column_text16(stmt As IntPtr, i As Integer) As IntPtr
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_changes(db As IntPtr) As Integer
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_errmsg16(db As IntPtr) As IntPtr
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_bind_parameter_index(stmt As IntPtr, <MarshalAs(UnmanagedType.LPStr)> name As String) As Integer
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_bind_int64(stmt As IntPtr, i As Integer, value As Long) As Integer
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_bind_double(stmt As IntPtr, i As Integer, value As Double) As Integer
    End Function
    <DllImport(Lib3)> Private Shared Function sqlite3_bind_text16(stmt As IntPtr, i As Integer, <MarshalAs(UnmanagedType.LPWStr)> value As String, nBytes As Integer, destructor As IntPtr) As Integer
    End Function

    Private ReadOnly handle As IntPtr
    Private ReadOnly gate As New Object

    Public Sub New(ByVal file As String)
        If sqlite3_open16(file, handle) <> 0 Then Throw New Exception("cannot open " & file)
    End Sub

    ''' <summary>
    ''' Runs each statement of a batch in turn. Parameters are bound by name (@x) in every
    ''' statement that names them. An error stops the batch and is thrown with SQLite's message.
    ''' </summary>
    Public Function Execute(ByVal batch As String, Optional ByVal parameters As Dictionary(Of String, Object) = Nothing) As List(Of StatementResult)
        Dim sql As String = TSql.Rewrite(batch)
        Dim results As New List(Of StatementResult)
        Dim buffer As IntPtr = Marshal.StringToHGlobalUni(sql)
        Dim bufferEnd As Long = buffer.ToInt64() + sql.Length * 2
        Try
            ' One SQLite connection serves every client and this lock runs one batch at a time,
            ' unlike SQL Server, which runs sessions side by side, each with its own transaction
            ' state.
            SyncLock gate
                Dim position As IntPtr = buffer
                Do While position.ToInt64() < bufferEnd
                    Dim stmt, tail As IntPtr
                    If sqlite3_prepare16_v2(handle, position, CInt(bufferEnd - position.ToInt64()), stmt, tail) <> 0 Then Throw New Exception(LastError())
                    Dim text As String = Marshal.PtrToStringUni(position, CInt((tail.ToInt64() - position.ToInt64()) / 2))
                    position = tail
                    If stmt = IntPtr.Zero Then Continue Do
                    Try
                        Bind(stmt, parameters)
                        results.Add(Run(stmt, text))
                    Finally
                        sqlite3_finalize(stmt)
                    End Try
                Loop
            End SyncLock
        Finally
            Marshal.FreeHGlobal(buffer)
        End Try
        Return results
    End Function

    Private Function LastError() As String
        Return Marshal.PtrToStringUni(sqlite3_errmsg16(handle))
    End Function

    Private Shared Sub Bind(ByVal stmt As IntPtr, ByVal parameters As Dictionary(Of String, Object))
        If parameters Is Nothing Then Return
        For Each p In parameters
            Dim i As Integer = sqlite3_bind_parameter_index(stmt, p.Key)
            If i = 0 OrElse p.Value Is Nothing Then Continue For
            If TypeOf p.Value Is String Then
                sqlite3_bind_text16(stmt, i, p.Value, -1, New IntPtr(-1))
            ElseIf TypeOf p.Value Is Double OrElse TypeOf p.Value Is Decimal Then
                sqlite3_bind_double(stmt, i, CDbl(p.Value))
            Else
                sqlite3_bind_int64(stmt, i, CLng(p.Value))
            End If
        Next
    End Sub

    Private Function Run(ByVal stmt As IntPtr, ByVal text As String) As StatementResult
        Dim result As New StatementResult
        Dim count As Integer = sqlite3_column_count(stmt)
        Dim declared(count - 1) As String
        For i As Integer = 0 To count - 1
            result.Columns.Add(New ResultColumn With {.Name = Marshal.PtrToStringUni(sqlite3_column_name16(stmt, i))})
            declared(i) = Marshal.PtrToStringUni(sqlite3_column_decltype16(stmt, i))
        Next
        Do
            Dim rc As Integer = sqlite3_step(stmt)
            If rc = 101 Then Exit Do
            If rc <> 100 Then Throw New Exception(LastError())
            If count = 0 Then Continue Do
            Dim row(count - 1) As Object
            For i As Integer = 0 To count - 1
                Select Case sqlite3_column_type(stmt, i)
                    Case 1 : row(i) = sqlite3_column_int64(stmt, i)
                    Case 2 : row(i) = sqlite3_column_double(stmt, i)
                    Case 3, 4 : row(i) = Marshal.PtrToStringUni(sqlite3_column_text16(stmt, i))
                End Select
            Next
            result.Rows.Add(row)
        Loop
        If count = 0 Then
            result.Changes = sqlite3_changes(handle)
            Return result
        End If
        Dim items As List(Of String) = TSql.SelectItems(text)
        If items.Count <> count Then items = Nothing
        For i As Integer = 0 To count - 1
            TypeColumn(result, i, declared(i), If(items Is Nothing, "", items(i)))
        Next
        Return result
    End Function

    ''' <summary>
    ''' A column takes its declared type; an expression the type of its values; an expression
    ''' with no values the type its text shows (a literal, a string function, an aggregate).
    ''' </summary>
    Private Shared Sub TypeColumn(ByVal result As StatementResult, ByVal i As Integer, ByVal declared As String, ByVal expression As String)
        Dim column As ResultColumn = result.Columns(i)
        Dim sawText, sawReal, sawInt As Boolean
        For Each row In result.Rows
            If TypeOf row(i) Is String Then sawText = True
            If TypeOf row(i) Is Double Then sawReal = True
            If TypeOf row(i) Is Long Then sawInt = True
        Next
        Dim d As String = If(declared, "").ToUpperInvariant()
        Dim e As String = expression.Trim().ToUpperInvariant()
        If d.Contains("BIT") Then
            column.Kind = ColumnKind.Bit
        ElseIf d.Contains("INT") Then
            column.Kind = ColumnKind.Int
        ElseIf d.Contains("DEC") OrElse d.Contains("NUM") OrElse d.Contains("REAL") OrElse d.Contains("FLOA") OrElse d.Contains("DOUB") Then
            column.Kind = ColumnKind.Decimal
        ElseIf d <> "" OrElse sawText Then
            column.Kind = ColumnKind.Text
        ElseIf sawReal Then
            column.Kind = ColumnKind.Decimal
        ElseIf sawInt Then
            column.Kind = ColumnKind.Int
        ElseIf e.StartsWith("'") OrElse e.Contains("||") OrElse e.StartsWith("CHAR(") OrElse e.StartsWith("SUBSTR(") OrElse Regex.IsMatch(e, "^CAST\(.* AS N?VARCHAR") Then
            column.Kind = ColumnKind.Text
        ElseIf Regex.IsMatch(e, "^-?\d+$") OrElse e.StartsWith("COUNT(") Then
            column.Kind = ColumnKind.Int
        ElseIf Regex.IsMatch(e, "^-?\d*\.\d+$") OrElse Regex.IsMatch(e, "^(ROUND|SUM|AVG)\(") OrElse e.StartsWith("CASE") Then
            column.Kind = ColumnKind.Decimal
        Else
            column.Kind = ColumnKind.Text
        End If

        For Each row In result.Rows
            If row(i) Is Nothing Then Continue For
            Select Case column.Kind
                Case ColumnKind.Decimal
                    Dim value As Decimal = If(TypeOf row(i) Is String, Decimal.Parse(row(i), Globalization.CultureInfo.InvariantCulture), Convert.ToDecimal(row(i)))
                    row(i) = value
                    ' The scale is the largest one among the values, not the declared one, and a
                    ' decimal column with no rows gets 4, unlike SQL Server, which reports the
                    ' scale the column declares.
                    column.Scale = Math.Max(column.Scale, (Decimal.GetBits(value)(3) >> 16) And &HFF)
                Case ColumnKind.Int, ColumnKind.Bit
                    Dim value As Long = If(TypeOf row(i) Is String, Long.Parse(row(i)), Convert.ToInt64(row(i)))
                    row(i) = value
                    If value > Integer.MaxValue OrElse value < Integer.MinValue Then column.Wide = True
                Case ColumnKind.Text
                    row(i) = Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture)
            End Select
        Next
        If column.Kind = ColumnKind.Decimal AndAlso result.Rows.Count = 0 Then column.Scale = 4
    End Sub
End Class
