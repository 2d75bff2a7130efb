' Imports a DataTable into SQL Server as a single transaction. Importar hashes the whole table and
' registers the sheet, rejecting a repeat hash for the same client. It then bulk-loads a per-row
' hash table, a per-cell value table and one pending classification row per source row. After that
' it checks the stored counts, runs an optional callback and writes a history event. Every step
' shares one connection and transaction, so an exception before Commit keeps nothing. ValorTexto
' is the single value-to-text rule behind the table hash, the row hashes and the cell values.
Imports System.Data
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Data.SqlClient

Public NotInheritable Class ImportacaoTabelaService

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the new planilha id. Throws for a client id of 0 or less, for a null or empty table,
    ''' and when this client already has the same content hash. The history event takes tipo, abas
    ''' and mensagem; extra, when given, runs in the same transaction with the new planilha id after
    ''' the count check.
    ''' </summary>
    Public Shared Function Importar(
        clienteId As Integer,
        nomeOrigem As String,
        identificadorOrigem As String,
        tabela As DataTable,
        Optional tipo As String = "ODBC",
        Optional abas As Integer = 1,
        Optional mensagem As String = "Origem ODBC somente leitura. Integridade conferida: 100%",
        Optional extra As Action(Of SqlConnection, SqlTransaction, Integer) = Nothing) As Integer

        If clienteId <= 0 Then Throw New ArgumentException("Cliente inválido.")
        If tabela Is Nothing OrElse tabela.Rows.Count = 0 Then
            Throw New ArgumentException("A tabela não contém registros.")
        End If

        ' The content hash covers the source identifier, the dimensions, the column names and
        ' every cell. CriarRegistro uses it for the duplicate check.
        Dim hashArquivo = CalcularHashTabela(identificadorOrigem, tabela)

        Using conn = Conexao.Abrir()
            conn.Open()

            ' Disposing the transaction without Commit rolls it back. A throw from the duplicate
            ' check, a bulk copy, Validar, extra or the history insert therefore discards the
            ' planilha and all its rows.
            Using tr = conn.BeginTransaction()

                Dim planilhaId = CriarRegistro(
                    conn, tr, clienteId, nomeOrigem, identificadorOrigem, hashArquivo,
                    tabela.Rows.Count, tabela.Columns.Count)

                ' All three bulk loads number rows 1..Rows.Count, so they line up on planilha_id
                ' and numero_linha.
                BulkCopy(conn, tr, MontarLinhas(planilhaId, tabela), "dbo.tb_planilha_linhas")
                BulkCopy(conn, tr, MontarCampos(planilhaId, tabela), "dbo.tb_planilha_campos")
                BulkCopy(conn, tr, MontarClassificacao(clienteId, planilhaId, tabela.Rows.Count), "dbo.tb_lancamentos_classificados")

                ' Validar runs after all three loads and before extra, so the callback only sees
                ' an import whose counts matched.
                Validar(conn, tr, planilhaId, tabela.Rows.Count, tabela.Columns.Count)
                extra?.Invoke(conn, tr, planilhaId)

                HistoricoImportacao.Registrar(
                    conn, tr, clienteId, planilhaId, nomeOrigem, tipo,
                    "IMPORTACAO", "CONCLUIDA", abas, tabela.Rows.Count,
                    tabela.Columns.Count, mensagem)

                tr.Commit()
                Return planilhaId
            End Using
        End Using
    End Function

    Private Shared Function CriarRegistro(
        conn As SqlConnection,
        tr As SqlTransaction,
        clienteId As Integer,
        nome As String,
        caminho As String,
        hash As String,
        linhas As Integer,
        colunas As Integer) As Integer

        ' ExecuteScalar returns Nothing when no row matches, so any returned id means this client
        ' already imported identical content. Other clients may hold the same hash.
        Using ver As New SqlCommand("SELECT id FROM dbo.tb_planilhas_importadas WHERE cliente_id=@cliente AND hash_arquivo=@hash", conn, tr)

            ver.Parameters.Add("@cliente", SqlDbType.Int).Value = clienteId
            ver.Parameters.Add("@hash", SqlDbType.VarChar, 64).Value = hash

            If ver.ExecuteScalar() IsNot Nothing Then
                Throw New Exception("Esta versão da tabela já foi importada para este cliente.")
            End If
        End Using

        ' SCOPE_IDENTITY in the same batch yields the id created by this insert. The cast to int
        ' lets CInt read it directly.
        Using cmd As New SqlCommand("INSERT INTO dbo.tb_planilhas_importadas(cliente_id,nome_arquivo,caminho_arquivo,hash_arquivo,total_linhas,total_colunas) VALUES(@cliente,@nome,@caminho,@hash,@linhas,@colunas); SELECT CAST(SCOPE_IDENTITY() AS int);", conn, tr)

            cmd.Parameters.Add("@cliente", SqlDbType.Int).Value = clienteId
            cmd.Parameters.Add("@nome", SqlDbType.NVarChar, 500).Value = nome
            cmd.Parameters.Add("@caminho", SqlDbType.NVarChar, 1000).Value = caminho
            cmd.Parameters.Add("@hash", SqlDbType.VarChar, 64).Value = hash
            cmd.Parameters.Add("@linhas", SqlDbType.Int).Value = linhas
            cmd.Parameters.Add("@colunas", SqlDbType.Int).Value = colunas

            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    Private Shared Function MontarLinhas(planilhaId As Integer, origem As DataTable) As DataTable
        Dim destino As New DataTable

        destino.Columns.Add("planilha_id", GetType(Integer))
        destino.Columns.Add("numero_linha", GetType(Integer))
        destino.Columns.Add("hash_linha", GetType(String))

        For i = 0 To origem.Rows.Count - 1
            ' Prefixing the 1-based line number makes identical source rows hash differently. For
            ' example, row 0 with A=1 and B=x hashes the text 'LINHA=1|A=1|B=x|'.
            Dim txt As New StringBuilder("LINHA=" & (i + 1).ToString(CultureInfo.InvariantCulture) & "|")

            For Each col As DataColumn In origem.Columns
                txt.Append(col.ColumnName).Append("=").Append(ValorTexto(origem.Rows(i).Item(col))).Append("|")
            Next

            destino.Rows.Add(planilhaId, i + 1, GerarSha256(txt.ToString()))
        Next

        Return destino
    End Function

    Private Shared Function MontarCampos(planilhaId As Integer, origem As DataTable) As DataTable
        Dim destino As New DataTable

        destino.Columns.Add("planilha_id", GetType(Integer))
        destino.Columns.Add("numero_linha", GetType(Integer))
        destino.Columns.Add("nome_coluna", GetType(String))
        destino.Columns.Add("valor_coluna", GetType(String))

        ' This yields Rows.Count × Columns.Count rows, so 3 rows × 4 columns give 12, the count
        ' Validar expects.
        For i = 0 To origem.Rows.Count - 1
            For Each col As DataColumn In origem.Columns
                destino.Rows.Add(
                    planilhaId,
                    i + 1,
                    col.ColumnName,
                    ValorTexto(origem.Rows(i).Item(col)))
            Next
        Next

        Return destino
    End Function

    Private Shared Function MontarClassificacao(
        clienteId As Integer,
        planilhaId As Integer,
        quantidade As Integer) As DataTable

        Dim t As New DataTable

        t.Columns.Add("cliente_id", GetType(Integer))
        t.Columns.Add("planilha_id", GetType(Integer))
        t.Columns.Add("numero_linha", GetType(Integer))
        t.Columns.Add("plano_conta_id", GetType(Integer))
        t.Columns.Add("status_classificacao", GetType(String))
        t.Columns.Add("origem_classificacao", GetType(String))
        t.Columns.Add("data_classificacao", GetType(Date))
        t.Columns.Add("data_cadastro", GetType(Date))

        ' Each row starts as PENDENTE with no account, origin or classification date. Only
        ' data_cadastro is set, from local time.
        For i = 1 To quantidade
            t.Rows.Add(clienteId, planilhaId, i, DBNull.Value, "PENDENTE", DBNull.Value, DBNull.Value, Date.Now)
        Next

        Return t
    End Function

    Private Shared Sub BulkCopy(
        conn As SqlConnection,
        tr As SqlTransaction,
        dados As DataTable,
        destino As String)

        Using bulk As New SqlBulkCopy(conn, SqlBulkCopyOptions.Default, tr)
            bulk.DestinationTableName = destino
            ' Rows go to the server 5000 per batch, and a timeout of 0 lets large tables load
            ' without a time limit.
            bulk.BatchSize = 5000
            bulk.BulkCopyTimeout = 0

            ' Mapping by name makes column order in the destination irrelevant, but every
            ' DataTable column must exist there.
            For Each col As DataColumn In dados.Columns
                bulk.ColumnMappings.Add(col.ColumnName, col.ColumnName)
            Next

            ' The copy joins the caller's transaction, so its committed batches are still undone
            ' on rollback.
            bulk.WriteToServer(dados)
        End Using
    End Sub

    Private Shared Sub Validar(
        conn As SqlConnection,
        tr As SqlTransaction,
        planilhaId As Integer,
        linhas As Integer,
        colunas As Integer)

        Using cmd As New SqlCommand("SELECT (SELECT COUNT_BIG(*) FROM dbo.tb_planilha_linhas WHERE planilha_id=@id), (SELECT COUNT_BIG(*) FROM dbo.tb_planilha_campos WHERE planilha_id=@id), (SELECT COUNT_BIG(*) FROM dbo.tb_lancamentos_classificados WHERE planilha_id=@id)", conn, tr)

            cmd.Parameters.Add("@id", SqlDbType.Int).Value = planilhaId

            Using r = cmd.ExecuteReader()
                r.Read()

                ' The expected cell count is widened to Long before multiplying, so large tables
                ' can't overflow Integer. For example, 3 rows and 4 columns require 3, 12 and 3.
                If CLng(r(0)) <> linhas OrElse CLng(r(1)) <> CLng(linhas) * colunas OrElse CLng(r(2)) <> linhas Then
                    Throw New Exception("A conferência detectou uma importação incompleta. Nenhum dado foi mantido.")
                End If
            End Using
        End Using
    End Sub

    Private Shared Function CalcularHashTabela(origem As String, tabela As DataTable) As String
        Dim txt As New StringBuilder(origem)

        txt.Append("|")
        ' Counts and column names are part of the hash, so a renamed or reordered column changes
        ' it even when the cells match.
        txt.Append(tabela.Rows.Count)
        txt.Append("|")
        txt.Append(tabela.Columns.Count)
        txt.Append("|")

        For Each col As DataColumn In tabela.Columns
            txt.Append(col.ColumnName).Append("|")
        Next

        For Each r As DataRow In tabela.Rows
            For Each col As DataColumn In tabela.Columns
                ' Control characters 30 and 31 end each cell and each row, which keeps 'ab'+'c'
                ' distinct from 'a'+'bc'.
                txt.Append(ValorTexto(r.Item(col))).Append(ChrW(30))
            Next
            txt.Append(ChrW(31))
        Next

        Return GerarSha256(txt.ToString())
    End Function

    Private Shared Function ValorTexto(valor As Object) As String
        ' Nothing and DBNull both become an empty string, so in hashes and stored values they
        ' can't be told apart from an empty text cell.
        If valor Is Nothing OrElse Convert.IsDBNull(valor) Then Return ""
        If TypeOf valor Is Byte() Then Return Convert.ToBase64String(DirectCast(valor, Byte()))
        ' Dates use a fixed invariant format with seven fractional digits, and other values use
        ' invariant culture. The text, and so the hash, does not vary with the machine's locale.
        If TypeOf valor Is Date Then Return DirectCast(valor, Date).ToString("yyyy-MM-dd HH:mm:ss.fffffff", CultureInfo.InvariantCulture)
        Return Convert.ToString(valor, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function GerarSha256(texto As String) As String
        Using sha As SHA256 = SHA256.Create()
            ' The 32-byte digest becomes 64 lowercase hex characters, which fits the VarChar(64)
            ' hash parameter.
            Return BitConverter.ToString(
                sha.ComputeHash(Encoding.UTF8.GetBytes(texto))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

End Class
