' Part of the stand-in for Microsoft.Data.SqlClient (see SqlClient.vb): runs T-SQL batches on
' PostgreSQL. It translates only the forms that GestorAnalytics' SQL uses; IF ... BEGIN ... END
' and @@ROWCOUNT are carried out here, statement by statement, since PostgreSQL has no batches.
' Character types become citext, which compares text as SQL Server's usual collation does: case
' aside, accents counted.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Microsoft.Data.SqlClient

    ''' <summary>
    ''' Where SqlClient starts a reader at the batch's first result set and reaches the rest through
    ''' NextResult, this stub gives the reader only the last statement's rows. Each earlier
    ''' statement runs as a non-query and its rows are dropped, so a batch whose SELECT is not last
    ''' reads differently here.
    ''' </summary>
    Friend Module TSql

        Private Const Marca As Char = ChrW(1)

        Private MustInherit Class Unidade
        End Class

        Private NotInheritable Class Instrucao
            Inherits Unidade
            Public Texto As String
        End Class

        Private NotInheritable Class Condicional
            Inherits Unidade
            Public Condicao As String
            Public Corpo As List(Of Unidade)
        End Class

        ''' <summary>
        ''' Runs the command's batch. With leitor given, the batch's last statement is opened as a
        ''' reader and handed to it; otherwise the rows affected are added up and returned.
        ''' </summary>
        Public Function Executar(cmd As SqlCommand, leitor As Action(Of NpgsqlDataReader)) As Integer
            Dim literais As New List(Of String)
            Dim texto As String

            If cmd.CommandType = CommandType.StoredProcedure Then
                texto = "CALL " & cmd.CommandText & "(" &
                    String.Join(", ", cmd.Parameters.Select(Function(p) p.ParameterName.TrimStart("@"c) & " => @" & p.ParameterName.TrimStart("@"c))) & ")"
            Else
                texto = Mascarar(cmd.CommandText, literais)
                Dim procedimento = TraduzirProcedimento(texto, literais)
                If procedimento IsNot Nothing Then texto = procedimento
            End If

            Dim pos = 0
            Dim unidades = LerUnidades(texto, pos, False)
            Dim total = 0
            Dim linhasAfetadas = 0

            For i = 0 To unidades.Count - 1
                Dim ultima = leitor IsNot Nothing AndAlso i = unidades.Count - 1
                ExecutarUnidade(cmd, unidades(i), literais, If(ultima, leitor, Nothing), total, linhasAfetadas)
            Next

            ' SqlClient's ExecuteNonQuery gives -1 when the batch runs no INSERT, UPDATE or
            ' DELETE, for example a batch of only CREATE TABLE. Here such a batch returns 0,
            ' because total starts at 0 and negative counts are never added.
            Return total
        End Function

        Private Sub ExecutarUnidade(cmd As SqlCommand, unidade As Unidade, literais As List(Of String),
                                    leitor As Action(Of NpgsqlDataReader), ByRef total As Integer, ByRef linhasAfetadas As Integer)
            Dim cond = TryCast(unidade, Condicional)
            If cond IsNot Nothing Then
                Dim condicao = cond.Condicao.Replace("@@ROWCOUNT", linhasAfetadas.ToString())
                Dim teste = Criar(cmd, "SELECT CASE WHEN " & Traduzir(condicao, literais) & " THEN 1 ELSE 0 END")
                If Convert.ToInt32(teste.ExecuteScalar()) = 1 Then
                    For Each u In cond.Corpo
                        ExecutarUnidade(cmd, u, literais, Nothing, total, linhasAfetadas)
                    Next
                End If
                Return
            End If

            Dim npg = Criar(cmd, Traduzir(DirectCast(unidade, Instrucao).Texto, literais))
            If leitor IsNot Nothing Then
                leitor(npg.ExecuteReader())
            Else
                linhasAfetadas = npg.ExecuteNonQuery()
                If linhasAfetadas > 0 Then total += linhasAfetadas
            End If
        End Sub

        Private Function Criar(cmd As SqlCommand, texto As String) As NpgsqlCommand
            If cmd.Connection Is Nothing Then Throw New InvalidOperationException("A conexão do comando não foi definida.")
            If cmd.Connection.State <> ConnectionState.Open Then Throw New InvalidOperationException("A conexão não está aberta.")
            Dim npg As New NpgsqlCommand(texto, cmd.Connection.Npg) With {.CommandTimeout = cmd.CommandTimeout}
            Dim tr = If(cmd.Transaction, cmd.Connection.TransacaoAtual)
            If tr IsNot Nothing Then npg.Transaction = tr.Npg
            For Each p In cmd.Parameters
                ' SqlClient sends every parameter in the collection. Here a parameter is passed to
                ' Npgsql only when "@name" appears in the translated text, matched without regard
                ' to case, so a parameter the statement never names is not sent at all.
                If Regex.IsMatch(texto, "@" & Regex.Escape(p.ParameterName.TrimStart("@"c)) & "\b", RegexOptions.IgnoreCase) Then
                    npg.Parameters.Add(p.ParaNpgsql())
                End If
            Next
            Return npg
        End Function

        ''' <summary>Values as SQL Server hands them: smallint (BIT here) as Boolean.</summary>
        Public Function Valor(v As Object) As Object
            ' Every smallint becomes Boolean here, including columns declared SMALLINT and columns
            ' declared TINYINT, since both are created as smallint. SqlClient gives Int16 for
            ' SMALLINT, Byte for TINYINT, and Boolean only for BIT.
            If TypeOf v Is Short Then Return CShort(v) <> 0
            Return v
        End Function

        Public Function Tipo(t As Type) As Type
            ' The same mapping applies to reported column types, so a SMALLINT or TINYINT column
            ' is described as Boolean, where SqlClient reports Int16 or Byte.
            Return If(t Is GetType(Short), GetType(Boolean), t)
        End Function

        ' ---- splitting a batch into statements and IF blocks ----

        Private ReadOnly InicioInstrucao As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "BEGIN", "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER", "SET", "EXEC", "WITH", "CALL", "TRUNCATE"}

        Private Function LerUnidades(s As String, ByRef pos As Integer, ateEnd As Boolean) As List(Of Unidade)
            Dim lista As New List(Of Unidade)
            Do
                While pos < s.Length AndAlso (Char.IsWhiteSpace(s(pos)) OrElse s(pos) = ";"c)
                    pos += 1
                End While
                If pos >= s.Length Then Exit Do

                Dim palavra = PalavraEm(s, pos)
                If ateEnd AndAlso palavra.Equals("END", StringComparison.OrdinalIgnoreCase) Then
                    pos += 3
                    Exit Do
                End If

                If palavra.Equals("IF", StringComparison.OrdinalIgnoreCase) Then
                    pos += 2
                    Dim inicio = pos
                    AvancarAte(s, pos, Function(p) InicioInstrucao.Contains(PalavraEm(s, p)), False)
                    Dim cond As New Condicional With {.Condicao = s.Substring(inicio, pos - inicio)}
                    If PalavraEm(s, pos).Equals("BEGIN", StringComparison.OrdinalIgnoreCase) Then
                        pos += 5
                        cond.Corpo = LerUnidades(s, pos, True)
                    Else
                        cond.Corpo = New List(Of Unidade) From {LerInstrucao(s, pos, ateEnd)}
                    End If
                    lista.Add(cond)
                ElseIf palavra.Equals("BEGIN", StringComparison.OrdinalIgnoreCase) Then
                    pos += 5
                    lista.AddRange(LerUnidades(s, pos, True))
                Else
                    lista.Add(LerInstrucao(s, pos, ateEnd))
                End If
            Loop
            Return lista
        End Function

        Private Function LerInstrucao(s As String, ByRef pos As Integer, ateEnd As Boolean) As Instrucao
            Dim inicio = pos
            AvancarAte(s, pos, Function(p) s(p) = ";"c OrElse (ateEnd AndAlso PalavraEm(s, p).Equals("END", StringComparison.OrdinalIgnoreCase)), True)
            Return New Instrucao With {.Texto = s.Substring(inicio, pos - inicio)}
        End Function

        ''' <summary>
        ''' Moves pos to the first place outside parentheses and CASE ... END where fim holds, or to
        ''' the end of the text.
        ''' </summary>
        Private Sub AvancarAte(s As String, ByRef pos As Integer, fim As Func(Of Integer, Boolean), contarCase As Boolean)
            Dim nivel = 0
            Dim casos = 0
            While pos < s.Length
                Dim c = s(pos)
                If c = "("c Then
                    nivel += 1
                ElseIf c = ")"c Then
                    nivel -= 1
                ElseIf nivel = 0 AndAlso (pos = 0 OrElse Not EhPalavra(s(pos - 1)) OrElse Not EhPalavra(c)) Then
                    Dim palavra = PalavraEm(s, pos)
                    If contarCase AndAlso palavra.Equals("CASE", StringComparison.OrdinalIgnoreCase) Then
                        casos += 1
                    ElseIf casos > 0 AndAlso palavra.Equals("END", StringComparison.OrdinalIgnoreCase) Then
                        casos -= 1
                        pos += 3
                        Continue While
                    ElseIf casos = 0 AndAlso fim(pos) Then
                        Return
                    End If
                    If palavra.Length > 0 Then
                        pos += palavra.Length
                        Continue While
                    End If
                End If
                pos += 1
            End While
        End Sub

        Private Function EhPalavra(c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c
        End Function

        Private Function PalavraEm(s As String, pos As Integer) As String
            Dim fim = pos
            While fim < s.Length AndAlso EhPalavra(s(fim))
                fim += 1
            End While
            Return s.Substring(pos, fim - pos)
        End Function

        ' ---- string literals and comments ----

        ''' <summary>Replaces each '...' literal by a numbered mark and drops -- comments.</summary>
        Private Function Mascarar(sql As String, literais As List(Of String)) As String
            Dim sb As New StringBuilder
            Dim i = 0
            While i < sql.Length
                If sql(i) = "'"c Then
                    Dim j = i + 1
                    While j < sql.Length
                        If sql(j) = "'"c Then
                            If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then
                                j += 2
                                Continue While
                            End If
                            Exit While
                        End If
                        j += 1
                    End While
                    literais.Add(sql.Substring(i, Math.Min(j + 1, sql.Length) - i))
                    sb.Append(Marca).Append(literais.Count - 1).Append(Marca)
                    i = j + 1
                ElseIf sql(i) = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                    While i < sql.Length AndAlso sql(i) <> ControlChars.Lf
                        i += 1
                    End While
                Else
                    sb.Append(sql(i))
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        Private Function Desmascarar(s As String, literais As List(Of String)) As String
            Return Regex.Replace(s, Marca & "(\d+)" & Marca, Function(m) literais(Integer.Parse(m.Groups(1).Value)))
        End Function

        ' ---- translation of one statement ----

        Private ReadOnly Substituicoes As (De As String, Para As String)() = {
            ("\[([^\]]*)\]", """$1"""),
            ("\bN(?=" & Marca & ")", ""),
            ("\bISNULL\s*\(", "COALESCE("),
            ("\bCOUNT_BIG\s*\(", "COUNT("),
            ("\b(GETDATE|SYSDATETIME)\s*\(\s*\)", "LOCALTIMESTAMP"),
            ("\bSCOPE_IDENTITY\s*\(\s*\)", "lastval()"),
            ("\bDB_NAME\s*\(\s*\)", "current_database()"),
            ("\bOBJECT_ID\s*\(\s*(" & Marca & "\d+" & Marca & ")\s*,\s*" & Marca & "\d+" & Marca & "\s*\)", "to_regclass($1)"),
            ("\bIDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "GENERATED BY DEFAULT AS IDENTITY"),
            ("\bVARBINARY\s*\(\s*MAX\s*\)", "BYTEA"),
            ("\bN?(VAR)?CHAR\b(\s*\(\s*(\d+|MAX)\s*\))?", "CITEXT"),
            ("\bDATETIME2?\b", "TIMESTAMP"),
            ("\b(BIT|TINYINT)\b", "SMALLINT"),
            ("\bOUTER\s+APPLY\b", "LEFT JOIN LATERAL"),
            ("\bCROSS\s+APPLY\b", "CROSS JOIN LATERAL")}

        Private Function Traduzir(s As String, literais As List(Of String)) As String
            For Each par In Substituicoes
                s = Regex.Replace(s, par.De, par.Para, RegexOptions.IgnoreCase)
            Next
            s = TraduzirConvert(s)
            s = TraduzirTop(s)
            s = FecharLateral(s)
            Return Desmascarar(s, literais)
        End Function

        ''' <summary>CONVERT(type, x, 103) becomes to_char(x, 'DD/MM/YYYY'); CONVERT(type, x) a CAST.</summary>
        Private Function TraduzirConvert(s As String) As String
            Dim m = Regex.Match(s, "\bCONVERT\s*\(", RegexOptions.IgnoreCase)
            While m.Success
                Dim abre = m.Index + m.Length - 1
                Dim fecha = Fechamento(s, abre)
                Dim args = DividirArgumentos(s.Substring(abre + 1, fecha - abre - 1))
                Dim novo = If(args.Count = 3 AndAlso args(2).Trim() = "103",
                              "to_char(" & args(1) & ", 'DD/MM/YYYY')",
                              "CAST(" & args(1) & " AS " & args(0) & ")")
                s = s.Substring(0, m.Index) & novo & s.Substring(fecha + 1)
                m = Regex.Match(s, "\bCONVERT\s*\(", RegexOptions.IgnoreCase)
            End While
            Return s
        End Function

        ''' <summary>SELECT TOP n ... becomes SELECT ... LIMIT n, at the end of that SELECT.</summary>
        Private Function TraduzirTop(s As String) As String
            Dim m = Regex.Match(s, "\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
            While m.Success
                Dim pos = m.Index + m.Length
                Dim nivel = 0
                While pos < s.Length
                    If s(pos) = "("c Then nivel += 1
                    If s(pos) = ")"c Then
                        If nivel = 0 Then Exit While
                        nivel -= 1
                    End If
                    If s(pos) = ";"c AndAlso nivel = 0 Then Exit While
                    pos += 1
                End While
                s = s.Substring(0, m.Index) & "SELECT " & s.Substring(m.Index + m.Length, pos - m.Index - m.Length) &
                    " LIMIT " & m.Groups(1).Value & " " & s.Substring(pos)
                m = Regex.Match(s, "\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
            End While
            Return s
        End Function

        ''' <summary>LEFT JOIN LATERAL (...) alias takes the ON TRUE that PostgreSQL requires.</summary>
        Private Function FecharLateral(s As String) As String
            Dim inicio = 0
            Do
                Dim m = Regex.Match(s.Substring(inicio), "\bLEFT JOIN LATERAL\s*\(")
                If Not m.Success Then Return s
                Dim abre = inicio + m.Index + m.Length - 1
                Dim apelido = Regex.Match(s.Substring(Fechamento(s, abre) + 1), "^\s*(AS\s+)?[A-Za-z_][A-Za-z0-9_]*")
                Dim fim = Fechamento(s, abre) + 1 + apelido.Length
                s = s.Substring(0, fim) & " ON TRUE" & s.Substring(fim)
                inicio = fim
            Loop
        End Function

        Private Function Fechamento(s As String, abre As Integer) As Integer
            Dim nivel = 0
            For i = abre To s.Length - 1
                If s(i) = "("c Then nivel += 1
                If s(i) = ")"c Then
                    nivel -= 1
                    If nivel = 0 Then Return i
                End If
            Next
            Throw New ArgumentException("Parênteses sem fechamento no comando SQL.")
        End Function

        Private Function DividirArgumentos(s As String) As List(Of String)
            Dim lista As New List(Of String)
            Dim nivel = 0
            Dim inicio = 0
            For i = 0 To s.Length - 1
                If s(i) = "("c Then nivel += 1
                If s(i) = ")"c Then nivel -= 1
                If s(i) = ","c AndAlso nivel = 0 Then
                    lista.Add(s.Substring(inicio, i - inicio))
                    inicio = i + 1
                End If
            Next
            lista.Add(s.Substring(inicio))
            Return lista
        End Function

        ''' <summary>
        ''' CREATE [OR ALTER] PROCEDURE name @a INT, ... AS BEGIN body END becomes a PostgreSQL
        ''' procedure in SQL whose body reads the parameters as $1, $2 ...
        ''' </summary>
        Private Function TraduzirProcedimento(s As String, literais As List(Of String)) As String
            Dim m = Regex.Match(s, "^\s*CREATE\s+(OR\s+ALTER\s+)?PROC(EDURE)?\s+([\w.]+)\s*\(?(.*?)\)?\s+AS\s+BEGIN\b(.*)\bEND\s*;?\s*$",
                                RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Return Nothing

            Dim nomes As New List(Of String)
            Dim declaracoes As New List(Of String)
            For Each p In m.Groups(4).Value.Split(","c).Where(Function(x) x.Trim().Length > 0)
                Dim partes = p.Trim().Split({" "c, ControlChars.Tab}, 2, StringSplitOptions.RemoveEmptyEntries)
                nomes.Add(partes(0).TrimStart("@"c))
                declaracoes.Add(partes(0).TrimStart("@"c) & " " & partes(1))
            Next

            Dim corpo = Regex.Replace(m.Groups(5).Value, "\bSET\s+NOCOUNT\s+ON\s*;?", "", RegexOptions.IgnoreCase)
            For i = 0 To nomes.Count - 1
                corpo = Regex.Replace(corpo, "@" & nomes(i) & "\b", "$" & (i + 1), RegexOptions.IgnoreCase)
            Next

            literais.Add("$proc$" & Traduzir(corpo, literais) & "$proc$")
            Return "CREATE OR REPLACE PROCEDURE " & m.Groups(3).Value & "(" & Traduzir(String.Join(", ", declaracoes), literais) &
                ") LANGUAGE sql AS " & Marca & (literais.Count - 1) & Marca
        End Function

    End Module

End Namespace
