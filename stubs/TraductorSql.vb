' Stand-in for SQL Server (part of stubs/): rewrites the T-SQL forms that the project's SQL uses
' into SQLite's dialect. Only those forms; anything else goes to SQLite as it is.
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Rewrites T-SQL into SQLite text in fixed passes: the bracket, IsNull, GETDATE and IDENTITY forms
''' outside quoted literals, then the CONVERT, Format and cast calls, then a leading TOP n into a
''' trailing LIMIT n. Unlike SQL Server, a statement that starts with INSERT or UPDATE has every
''' 'True' and 'False' literal turned into 1 and 0, even where the column is text. A two-argument
''' CONVERT becomes CAST(x AS TEXT), so a date comes back as its stored text rather than in SQL
''' Server's default varchar style.
''' </summary>
Module TraductorSql

    Public Function Traducir(sql As String) As String
        Dim s As String = FueraDeTextos(sql, AddressOf Simples)
        s = Funcion(s, "CONVERT", AddressOf Convertir)
        s = Funcion(s, "Format", AddressOf Formato)
        s = Funcion(s, "cast", AddressOf Moldear)
        Dim top As Match = Regex.Match(s, "^(\s*SELECT\s+)TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
        If top.Success Then
            s = top.Groups(1).Value & s.Substring(top.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(2).Value
        End If
        s = Regex.Replace(s, "^(\s*)DELETE\s+(?!FROM\b)", "$1DELETE FROM ", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "^(\s*)TRUNCATE\s+TABLE\s+", "$1DELETE FROM ", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        If Regex.IsMatch(s, "^\s*(INSERT|UPDATE)\b", RegexOptions.IgnoreCase) Then
            s = Regex.Replace(s, "'True'", "1", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "'False'", "0", RegexOptions.IgnoreCase)
        End If
        Return s
    End Function

    ''' <summary>Word-level forms, applied outside string literals.</summary>
    Private Function Simples(parte As String) As String
        parte = Regex.Replace(parte, "\[dbo\]\.", "", RegexOptions.IgnoreCase)
        parte = Regex.Replace(parte, "\[([^\]]*)\]", """$1""")
        parte = Regex.Replace(parte, "\bIsNull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
        parte = Regex.Replace(parte, "\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
        parte = Regex.Replace(parte, "\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        Return parte
    End Function

    Private Function FueraDeTextos(sql As String, cambio As Func(Of String, String)) As String
        Dim sb As New StringBuilder
        Dim i As Integer = 0
        While i < sql.Length
            Dim q As Integer = sql.IndexOf("'"c, i)
            If q < 0 Then q = sql.Length
            sb.Append(cambio(sql.Substring(i, q - i)))
            If q >= sql.Length Then Exit While
            Dim fin As Integer = FinDeTexto(sql, q)
            sb.Append(sql, q, fin - q)
            i = fin
        End While
        Return sb.ToString()
    End Function

    ''' <summary>Index just past the literal that starts at the quote at q ('' is a quote inside).</summary>
    Private Function FinDeTexto(sql As String, q As Integer) As Integer
        Dim j As Integer = q + 1
        While j < sql.Length
            If sql(j) = "'"c Then
                If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then
                    j += 2
                    Continue While
                End If
                Return j + 1
            End If
            j += 1
        End While
        Return sql.Length
    End Function

    ''' <summary>Rewrites each call NAME(args) outside literals; the rewrite gets the top-level args.</summary>
    Private Function Funcion(sql As String, nombre As String, cambio As Func(Of List(Of String), String)) As String
        Dim patron As New Regex("\b" & nombre & "\s*\(", RegexOptions.IgnoreCase)
        Dim inicio As Integer = 0
        Do
            Dim m As Match = patron.Match(sql, inicio)
            If Not m.Success Then Return sql
            If DentroDeTexto(sql, m.Index) Then
                inicio = m.Index + m.Length
                Continue Do
            End If
            Dim args As New List(Of String)
            Dim nivel As Integer = 0
            Dim desde As Integer = m.Index + m.Length
            Dim j As Integer = desde
            While j < sql.Length
                Dim c As Char = sql(j)
                If c = "'"c Then
                    j = FinDeTexto(sql, j)
                    Continue While
                End If
                If c = "("c Then nivel += 1
                If c = ")"c Then
                    If nivel = 0 Then Exit While
                    nivel -= 1
                End If
                If c = ","c AndAlso nivel = 0 Then
                    args.Add(sql.Substring(desde, j - desde).Trim())
                    desde = j + 1
                End If
                j += 1
            End While
            args.Add(sql.Substring(desde, j - desde).Trim())
            Dim nuevo As String = cambio(args)
            If nuevo Is Nothing Then
                inicio = m.Index + m.Length
            Else
                ' The search goes on inside the rewrite, so a call nested in the arguments is met next.
                sql = sql.Substring(0, m.Index) & nuevo & sql.Substring(Math.Min(j + 1, sql.Length))
                inicio = m.Index + 1
            End If
        Loop
    End Function

    Private Function DentroDeTexto(sql As String, posicion As Integer) As Boolean
        Dim i As Integer = 0
        While i < posicion
            If sql(i) = "'"c Then
                Dim fin As Integer = FinDeTexto(sql, i)
                If posicion < fin Then Return True
                i = fin
            Else
                i += 1
            End If
        End While
        Return False
    End Function

    ' CONVERT(varchar, x, 20) and CONVERT(varchar, x, 23)
    Private Function Convertir(args As List(Of String)) As String
        If args.Count = 3 AndAlso args(2) = "20" Then Return "strftime('%Y-%m-%d %H:%M:%S'," & args(1) & ")"
        If args.Count = 3 AndAlso args(2) = "23" Then Return "strftime('%Y-%m-%d'," & args(1) & ")"
        If args.Count = 2 Then Return "CAST(" & args(1) & " AS TEXT)"
        Return Nothing
    End Function

    ' Format(x, 'yyyy-MM-dd')
    Private Function Formato(args As List(Of String)) As String
        If args.Count = 2 AndAlso args(1) = "'yyyy-MM-dd'" Then Return "strftime('%Y-%m-%d'," & args(0) & ")"
        Return Nothing
    End Function

    ' cast(x as Date)
    Private Function Moldear(args As List(Of String)) As String
        Dim m As Match = Regex.Match(args(0), "^(.*)\s+as\s+date$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If args.Count = 1 AndAlso m.Success Then Return "date(" & m.Groups(1).Value & ")"
        Return Nothing
    End Function

End Module
