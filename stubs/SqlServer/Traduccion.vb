' Part of the stand-in for Microsoft SQL Server: rewrites the T-SQL that SentCobranzas sends into
' MariaDB's dialect (the session runs with PIPES_AS_CONCAT and NO_BACKSLASH_ESCAPES, not strict).
Public Module Traduccion
    Const Literal As String = "('(?:[^']|'')*')"
    Const Opciones As RegexOptions = RegexOptions.IgnoreCase

    ' valores holds the parameters of an RPC call, as SQL text; DECLARE'd variables join them.
    Public Function Traducir(ByVal sql As String, ByVal valores As Dictionary(Of String, String)) As String
        sql = Regex.Replace(sql, "\bDECLARE\s+@\w+\s+\w+\s*(\([^)]*\))?(\s*,\s*@\w+\s+\w+\s*(\([^)]*\))?)*", "", Opciones)
        sql = Regex.Replace(sql, "\bSET\s+(@\w+)\s*=\s*(" & Literal & "|[-+]?[\d.]+)",
            Function(m)
                valores(m.Groups(1).Value) = m.Groups(2).Value
                Return ""
            End Function, Opciones)
        Dim partes As String() = Regex.Split(sql, Literal)
        For i As Integer = 0 To partes.Length - 1 Step 2
            partes(i) = Regex.Replace(partes(i), "@\w+", Function(m) If(valores.ContainsKey(m.Value), valores(m.Value), m.Value))
        Next
        partes = Regex.Split(String.Concat(partes), Literal)
        For i As Integer = 0 To partes.Length - 1
            If i Mod 2 = 1 Then
                ' A date as dd/mm/yyyy text is read as SQL Server reads it with DATEFORMAT dmy.
                partes(i) = Regex.Replace(partes(i), "^'(\d{1,2})/(\d{1,2})/(\d{4})'$", "'$3-$2-$1'")
                Continue For
            End If
            Dim parte As String = partes(i)
            parte = Regex.Replace(parte, "\bISNULL\s*\(", "IFNULL(", Opciones)
            parte = Regex.Replace(parte, "\bGETDATE\s*\(\s*\)", "NOW()", Opciones)
            parte = Regex.Replace(parte, "\bAS\s+NUMERIC\b", "AS DECIMAL", Opciones)
            ' + beside a string is T-SQL's concatenation.
            If i > 0 Then parte = Regex.Replace(parte, "^(\s*)\+", "$1||")
            If i < partes.Length - 1 Then parte = Regex.Replace(parte, "\+(\s*)$", "||$1")
            partes(i) = parte
        Next
        Return Convertir(String.Concat(partes))
    End Function

    ' CONVERT(VARCHAR(10), d, 103) gives dd/mm/yyyy; any other CONVERT(type, x[, style]) is a CAST.
    Private Function Convertir(ByVal sql As String) As String
        Dim patron As New Regex("\bCONVERT\s*\(", Opciones)
        Dim m As Match = patron.Match(sql)
        While m.Success
            Dim argumentos As New List(Of String)
            Dim nivel, desde As Integer
            Dim fin As Integer = m.Index + m.Length
            desde = fin
            Do
                Select Case sql(fin)
                    Case "'"c : fin = sql.IndexOf("'"c, fin + 1)
                    Case "("c : nivel += 1
                    Case ")"c, ","c
                        If nivel = 0 Then
                            argumentos.Add(sql.Substring(desde, fin - desde).Trim())
                            desde = fin + 1
                            If sql(fin) = ")"c Then Exit Do
                        ElseIf sql(fin) = ")"c Then
                            nivel -= 1
                        End If
                End Select
                fin += 1
            Loop
            Dim expresion As String = Convertir(argumentos(1))
            Dim nuevo As String = "CAST(" & expresion & " AS " & argumentos(0) & ")"
            If argumentos.Count > 2 AndAlso argumentos(2) = "103" AndAlso argumentos(0).ToUpperInvariant().Contains("CHAR") Then
                nuevo = "DATE_FORMAT(" & expresion & ", '%d/%m/%Y')"
            End If
            sql = sql.Substring(0, m.Index) & nuevo & sql.Substring(fin + 1)
            m = patron.Match(sql, m.Index + nuevo.Length)
        End While
        Return sql
    End Function
End Module
