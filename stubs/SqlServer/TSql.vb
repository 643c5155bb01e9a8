' Part of the SQL Server stand-in: the T-SQL that the program writes, rewritten for PostgreSQL.
' Only what the program's own statements use: (nolock) hints are dropped, [x] becomes "x",
' isnull becomes coalesce, and convert(type, x[, 103]) becomes a cast (convert to int truncates;
' style 103 is dd/mm/yyyy). Text + text is an operator that the setup creates in the database.
Imports System.Text
Imports System.Text.RegularExpressions

Friend Module TSql
    Private ReadOnly ConvertCall As New Regex("\Gconvert\s*\(", RegexOptions.IgnoreCase)

    Public Function ToPostgres(ByVal lSql As String) As String
        ' Split keeps the captured literals at the odd places, the code between them at the even.
        Dim lParts As String() = Regex.Split(lSql, "('(?:[^']|'')*')")
        For i As Integer = 0 To lParts.Length - 1 Step 2
            lParts(i) = Regex.Replace(lParts(i), "\bwith\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
            lParts(i) = Regex.Replace(lParts(i), "\[(\w+)\]", """$1""")
            lParts(i) = Regex.Replace(lParts(i), "\bisnull\s*\(", "coalesce(", RegexOptions.IgnoreCase)
        Next
        Return Converts(String.Concat(lParts))
    End Function

    Private Function Converts(ByVal lSql As String) As String
        Dim lOut As New StringBuilder
        Dim i As Integer = 0
        While i < lSql.Length
            Dim lMatch As Match = ConvertCall.Match(lSql, i)
            If lSql(i) = "'"c Then
                Dim lEnd As Integer = LiteralEnd(lSql, i)
                lOut.Append(lSql, i, lEnd - i)
                i = lEnd
            ElseIf lMatch.Success AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(lSql(i - 1)) OrElse lSql(i - 1) = "_"c)) Then
                Dim lArgs As List(Of String) = Arguments(lSql, i + lMatch.Length, i)
                Dim lType As String = lArgs(0).Trim.ToLower, lValue As String = Converts(lArgs(1))
                If lArgs.Count > 2 AndAlso lArgs(2).Trim = "103" Then
                    lOut.Append("to_char(" & lValue & ", 'DD/MM/YYYY')")
                ElseIf lType = "int" Then
                    lOut.Append("cast(trunc(" & lValue & ") as int)")
                Else
                    lOut.Append("cast(" & lValue & " as " & lType.Replace("nvarchar", "varchar") & ")")
                End If
            Else
                lOut.Append(lSql(i))
                i += 1
            End If
        End While
        Return lOut.ToString
    End Function

    ''' <summary>The index just past the literal that starts at lStart ('' inside it is a quote).</summary>
    Private Function LiteralEnd(ByVal lSql As String, ByVal lStart As Integer) As Integer
        Dim i As Integer = lStart + 1
        While i < lSql.Length
            If lSql(i) = "'"c Then
                If i + 1 < lSql.Length AndAlso lSql(i + 1) = "'"c Then i += 1 Else Return i + 1
            End If
            i += 1
        End While
        Return i
    End Function

    ''' <summary>The arguments of a call whose "(" ends before lStart, split at its own commas; lNext is set past its ")".</summary>
    Private Function Arguments(ByVal lSql As String, ByVal lStart As Integer, ByRef lNext As Integer) As List(Of String)
        Dim lArgs As New List(Of String)
        Dim lDepth As Integer = 0, lFrom As Integer = lStart, i As Integer = lStart
        While i < lSql.Length
            Select Case lSql(i)
                Case "'"c
                    i = LiteralEnd(lSql, i) - 1
                Case "("c
                    lDepth += 1
                Case ")"c
                    If lDepth = 0 Then Exit While
                    lDepth -= 1
                Case ","c
                    If lDepth = 0 Then
                        lArgs.Add(lSql.Substring(lFrom, i - lFrom))
                        lFrom = i + 1
                    End If
            End Select
            i += 1
        End While
        lArgs.Add(lSql.Substring(lFrom, i - lFrom))
        lNext = i + 1
        Return lArgs
    End Function

End Module
