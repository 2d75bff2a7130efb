Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Data.SqlClient

''' <summary>
''' Only shared members, with a private constructor, so the class is never instantiated and callers
''' use it by its class name.
''' </summary>
Public NotInheritable Class ArquivoBrutoImportacao

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates the raw-file table and its planilha_id index only when the table does not exist yet,
    ''' so calling it before every import is harmless. It runs inside the caller's transaction, so
    ''' the schema change commits or rolls back with the rest of the work.
    ''' </summary>
    Public Shared Sub GarantirEstrutura(conn As SqlConnection, transacao As SqlTransaction)
        Dim sql =
        "
        IF OBJECT_ID('dbo.tb_importacao_arquivos_brutos','U') IS NULL
        BEGIN
            CREATE TABLE dbo.tb_importacao_arquivos_brutos(
                id BIGINT IDENTITY(1,1) PRIMARY KEY,
                cliente_id INT NOT NULL,
                planilha_id INT NOT NULL,
                nome_arquivo NVARCHAR(500) NOT NULL,
                tipo_arquivo VARCHAR(20) NOT NULL,
                tamanho_bytes BIGINT NOT NULL,
                hash_sha256 CHAR(64) NOT NULL,
                conteudo VARBINARY(MAX) NOT NULL,
                data_cadastro DATETIME2 NOT NULL DEFAULT SYSDATETIME(),
                CONSTRAINT UQ_importacao_arquivo_bruto UNIQUE(planilha_id, hash_sha256)
            );
            CREATE INDEX IX_importacao_arquivos_brutos_planilha
            ON dbo.tb_importacao_arquivos_brutos(planilha_id);
        END"
        Using cmd As New SqlCommand(sql, conn, transacao)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Sub RegistrarArquivo(conn As SqlConnection, transacao As SqlTransaction,
                                clienteId As Integer, planilhaId As Integer,
                                caminho As String, tipo As String)
        ' The whole file is read into memory once, and the same bytes are hashed, measured and
        ' stored, so hash and size always describe the stored content.
        Dim bytes = File.ReadAllBytes(caminho)
        Dim hash As String
        Using sha = SHA256.Create()
            ' BitConverter gives pairs such as "AB-CD-…"; removing the dashes and lowercasing
            ' turns the 32-byte digest into exactly 64 lowercase hex characters, matching
            ' CHAR(64).
            hash = BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", "").ToLowerInvariant()
        End Using
        ' The UNIQUE(planilha_id, hash_sha256) constraint rejects identical content for the same
        ' planilha. The resulting SqlException is not caught here, so it reaches the caller, which
        ' owns the transaction.
        Using cmd As New SqlCommand("INSERT INTO dbo.tb_importacao_arquivos_brutos(cliente_id,planilha_id,nome_arquivo,tipo_arquivo,tamanho_bytes,hash_sha256,conteudo) VALUES(@cliente,@planilha,@nome,@tipo,@tamanho,@hash,@conteudo)", conn, transacao)
            cmd.CommandTimeout = 30
            cmd.Parameters.Add("@cliente", SqlDbType.Int).Value = clienteId
            cmd.Parameters.Add("@planilha", SqlDbType.Int).Value = planilhaId
            ' Only the file name is stored; the directory part of caminho is dropped.
            cmd.Parameters.Add("@nome", SqlDbType.NVarChar, 500).Value = Path.GetFileName(caminho)
            cmd.Parameters.Add("@tipo", SqlDbType.VarChar, 20).Value = tipo
            cmd.Parameters.Add("@tamanho", SqlDbType.BigInt).Value = CLng(bytes.Length)
            cmd.Parameters.Add("@hash", SqlDbType.Char, 64).Value = hash
            ' Size -1 maps the parameter to VARBINARY(MAX), so files of any length fit the
            ' conteudo column.
            cmd.Parameters.Add("@conteudo", SqlDbType.VarBinary, -1).Value = bytes
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
