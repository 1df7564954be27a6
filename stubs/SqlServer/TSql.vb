' Stand-in for SQL Server (see Program.vb): rewrites just the T-SQL forms that TelviLor sends and
' SQLite reads otherwise.
Imports System.Text.RegularExpressions

Public Class TSql

    ''' <summary>
    ''' Splits SQL into tokens: quoted strings and identifiers, words, numbers, white space, and
    ''' single characters.
    ''' </summary>
    Public Shared Function Tokens(ByVal sql As String) As List(Of String)
        Return (From m As Match In Regex.Matches(sql, "'(?:[^']|'')*'|""[^""]*""|\[[^\]]*\]|[A-Za-z_@#][\w@#$.]*|\d+(?:\.\d+)?|\.\d+|\s+|<>|>=|<=|\|\||.", RegexOptions.Singleline) Select m.Value).ToList()
    End Function

    Public Shared Function Rewrite(ByVal sql As String) As String
        sql = Regex.Replace(sql, "\bdecimal\s*\(", "REAL DECIMAL(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY", RegexOptions.IgnoreCase)
        ' UPDATE t SET ... FROM t INNER JOIN u ON c ...: SQLite's FROM may not name t again.
        sql = Regex.Replace(sql, "^(\s*UPDATE\s+(\w+)\s+SET\s+.*?\s+FROM\s+)\2\s+INNER\s+JOIN\s+(\w+)\s+ON\s+(.*?)\s+((?:INNER\s+JOIN\s+.*?\s+)?)WHERE\s+(.*)$",
                            "$1$3 $5WHERE ($4) AND ($6)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        ' MAX(str...)+n: SQL Server makes the whole UNION column a number; SQLite would sort that
        ' number before the text of the other rows, so it stays text here.
        sql = Regex.Replace(sql, "(MAX\(str\w+\)\s*\+\s*\d+)", "CAST($1 AS varchar(10))", RegexOptions.IgnoreCase)
        Dim t As List(Of String) = Tokens(sql)
        ' LEFT(x, n) becomes SUBSTR(x, 1, n).
        For i As Integer = 0 To t.Count - 1
            If t(i).Equals("LEFT", StringComparison.OrdinalIgnoreCase) AndAlso NextWord(t, i) >= 0 AndAlso t(NextWord(t, i)) = "(" Then
                t(i) = "SUBSTR"
                Dim depth As Integer = 0
                For j As Integer = NextWord(t, i) To t.Count - 1
                    If t(j) = "(" Then depth += 1
                    If t(j) = ")" Then depth -= 1
                    If depth = 1 AndAlso t(j) = "," Then t(j) = ", 1," : Exit For
                Next
            End If
        Next
        ' + between strings becomes ||.
        For i As Integer = 0 To t.Count - 1
            If t(i) = "+" AndAlso (IsText(t, OperandBefore(t, i), i) OrElse IsText(t, NextWord(t, i), OperandAfterEnd(t, i))) Then t(i) = "||"
        Next
        ' ORDER BY 'alias' orders by that column in SQL Server.
        Dim inOrder As Boolean = False
        For i As Integer = 0 To t.Count - 1
            If t(i).Equals("BY", StringComparison.OrdinalIgnoreCase) AndAlso PreviousWord(t, i) >= 0 AndAlso t(PreviousWord(t, i)).Equals("ORDER", StringComparison.OrdinalIgnoreCase) Then inOrder = True
            If t(i) = ")" OrElse t(i) = ";" Then inOrder = False
            If inOrder AndAlso t(i).StartsWith("'") Then t(i) = """" & t(i).Substring(1, t(i).Length - 2) & """"
        Next
        Return String.Concat(t)
    End Function

    Private Shared Function NextWord(ByVal t As List(Of String), ByVal i As Integer) As Integer
        For j As Integer = i + 1 To t.Count - 1
            If t(j).Trim() <> "" Then Return j
        Next
        Return -1
    End Function

    Private Shared Function PreviousWord(ByVal t As List(Of String), ByVal i As Integer) As Integer
        For j As Integer = i - 1 To 0 Step -1
            If t(j).Trim() <> "" Then Return j
        Next
        Return -1
    End Function

    ''' <summary>The first token of the operand before t(i), a call counted from its name.</summary>
    Private Shared Function OperandBefore(ByVal t As List(Of String), ByVal i As Integer) As Integer
        Dim j As Integer = PreviousWord(t, i)
        If j < 0 OrElse t(j) <> ")" Then Return j
        Dim depth As Integer = 0
        For k As Integer = j To 0 Step -1
            If t(k) = ")" Then depth += 1
            If t(k) = "(" Then depth -= 1
            If depth = 0 Then Return If(PreviousWord(t, k) >= 0 AndAlso Char.IsLetter(t(PreviousWord(t, k))(0)), PreviousWord(t, k), k)
        Next
        Return j
    End Function

    ''' <summary>The token after the operand that follows t(i).</summary>
    Private Shared Function OperandAfterEnd(ByVal t As List(Of String), ByVal i As Integer) As Integer
        Dim j As Integer = NextWord(t, i)
        If j < 0 OrElse NextWord(t, j) < 0 OrElse t(NextWord(t, j)) <> "(" Then Return j + 1
        Dim depth As Integer = 0
        For k As Integer = NextWord(t, j) To t.Count - 1
            If t(k) = "(" Then depth += 1
            If t(k) = ")" Then depth -= 1
            If depth = 0 Then Return k + 1
        Next
        Return t.Count
    End Function

    ''' <summary>A quoted string, or a call of CHAR, SUBSTR or CAST(... AS varchar).</summary>
    Private Shared Function IsText(ByVal t As List(Of String), ByVal first As Integer, ByVal last As Integer) As Boolean
        If first < 0 Then Return False
        If t(first).StartsWith("'") Then Return True
        Dim name As String = t(first).ToUpperInvariant()
        If name = "CHAR" OrElse name = "SUBSTR" Then Return True
        Return name = "CAST" AndAlso Regex.IsMatch(String.Concat(t.GetRange(first, Math.Max(0, Math.Min(last, t.Count) - first))), "\bAS\s+N?VARCHAR", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>The expressions of the first SELECT's list, aliases left off.</summary>
    Public Shared Function SelectItems(ByVal sql As String) As List(Of String)
        Dim items As New List(Of String)
        Dim t As List(Of String) = Tokens(sql)
        Dim start As Integer = t.FindIndex(Function(s) s.Equals("SELECT", StringComparison.OrdinalIgnoreCase))
        If start < 0 Then Return items
        Dim depth As Integer = 0
        Dim current As New Text.StringBuilder
        For i As Integer = start + 1 To t.Count - 1
            If t(i) = "(" Then depth += 1
            If t(i) = ")" Then depth -= 1
            If depth = 0 AndAlso (t(i) = "," OrElse t(i).Equals("FROM", StringComparison.OrdinalIgnoreCase)) Then
                items.Add(Regex.Replace(current.ToString(), "\s+AS\s+('[^']*'|""[^""]*""|\S+)\s*$", "", RegexOptions.IgnoreCase).Trim())
                current.Clear()
                If t(i) <> "," Then Exit For
            Else
                current.Append(t(i))
            End If
        Next
        If current.Length > 0 Then items.Add(Regex.Replace(current.ToString(), "\s+AS\s+('[^']*'|""[^""]*""|\S+)\s*$", "", RegexOptions.IgnoreCase).Trim())
        Return items
    End Function
End Class
