' Keeps an import-history table in SQL Server and appends one event row per call. Registrar first
' runs GarantirEstrutura on the same connection and transaction. The table and its client/date
' index are therefore created on demand before the insert, and a caller's rollback also undoes the
' new row. Both members are shared, and the private constructor leaves no instances.
Imports System.Data
Imports Microsoft.Data.SqlClient

Public NotInheritable Class HistoricoImportacao

    Private Sub New()
    End Sub

    Public Shared Sub GarantirEstrutura(conn As SqlConnection, Optional transacao As SqlTransaction = Nothing)
        ' The OBJECT_ID check with type 'U' turns the script into a no-op once the table exists,
        ' so it can run before every insert. The index orders rows by cliente_id, then by newest
        ' data_evento first.
        Dim sql = "
        IF OBJECT_ID('dbo.tb_importacao_historico','U') IS NULL
        BEGIN
            CREATE TABLE dbo.tb_importacao_historico(
                id INT IDENTITY(1,1) PRIMARY KEY,
                cliente_id INT NOT NULL,
                planilha_id INT NULL,
                nome_arquivo NVARCHAR(500) NOT NULL,
                tipo_arquivo VARCHAR(20) NOT NULL,
                evento VARCHAR(30) NOT NULL,
                status VARCHAR(20) NOT NULL,
                total_abas INT NOT NULL DEFAULT 1,
                total_linhas INT NOT NULL DEFAULT 0,
                total_colunas INT NOT NULL DEFAULT 0,
                mensagem NVARCHAR(2000) NULL,
                data_evento DATETIME2 NOT NULL DEFAULT SYSDATETIME()
            );
            CREATE INDEX IX_importacao_historico_cliente_data
            ON dbo.tb_importacao_historico(cliente_id, data_evento DESC);
        END"

        Using cmd As New SqlCommand(sql, conn, transacao)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Sub Registrar(
        conn As SqlConnection,
        transacao As SqlTransaction,
        clienteId As Integer,
        planilhaId As Integer?,
        nomeArquivo As String,
        tipo As String,
        evento As String,
        status As String,
        abas As Integer,
        linhas As Integer,
        colunas As Integer,
        mensagem As String)

        GarantirEstrutura(conn, transacao)

        Using cmd As New SqlCommand("INSERT INTO dbo.tb_importacao_historico(cliente_id,planilha_id,nome_arquivo,tipo_arquivo,evento,status,total_abas,total_linhas,total_colunas,mensagem) VALUES(@cliente,@planilha,@arquivo,@tipo,@evento,@status,@abas,@linhas,@colunas,@mensagem)", conn, transacao)

            cmd.Parameters.Add("@cliente", SqlDbType.Int).Value = clienteId
            ' A missing planilha id is stored as NULL. CObj gives both branches of If the common
            ' type Object.
            cmd.Parameters.Add("@planilha", SqlDbType.Int).Value = If(planilhaId.HasValue, CObj(planilhaId.Value), DBNull.Value)
            cmd.Parameters.Add("@arquivo", SqlDbType.NVarChar, 500).Value = nomeArquivo
            cmd.Parameters.Add("@tipo", SqlDbType.VarChar, 20).Value = tipo
            cmd.Parameters.Add("@evento", SqlDbType.VarChar, 30).Value = evento
            cmd.Parameters.Add("@status", SqlDbType.VarChar, 20).Value = status
            ' Sheet counts below 1 are stored as 1, so 0 or -3 both become 1, which matches the
            ' column default.
            cmd.Parameters.Add("@abas", SqlDbType.Int).Value = Math.Max(1, abas)
            cmd.Parameters.Add("@linhas", SqlDbType.Int).Value = linhas
            cmd.Parameters.Add("@colunas", SqlDbType.Int).Value = colunas
            ' Null, empty or whitespace-only messages are stored as NULL rather than as an empty
            ' string.
            cmd.Parameters.Add("@mensagem", SqlDbType.NVarChar, 2000).Value =
                If(String.IsNullOrWhiteSpace(mensagem), CObj(DBNull.Value), mensagem)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
