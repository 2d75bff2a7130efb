' Shows the import history and audit trail of one client in a read-only grid. The constructor
' stores the client id and name, builds the layout, then loads data. Each load (at start and on
' every Atualizar click) makes sure the history and raw-file tables exist. It then backfills
' history rows for older imported sheets and fills the grid with events joined to counts and sizes
' of their preserved original files. A label under the grid shows how many events were loaded.
Imports Microsoft.Data.SqlClient

Partial Public Class frmHistoricoImportacoes

    Private ReadOnly clienteId As Integer
    Private ReadOnly nomeCliente As String

    ''' <summary>
    ''' The fields must be set before MontarTela because the title and header use nomeCliente. The
    ''' layout must exist before CarregarHistorico, which writes into grid and lblResumo.
    ''' </summary>
    Public Sub New(idCliente As Integer, cliente As String)
        clienteId = idCliente
        nomeCliente = cliente
        MontarTela()
        CarregarHistorico()
    End Sub

    Private Sub MontarTela()
        Text = "Histórico de importações • " & nomeCliente
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1100, 650)

        Dim topo As New Panel() With {.Dock = DockStyle.Top, .Height = 95, .BackColor = Color.FromArgb(20, 42, 67), .Padding = New Padding(22)}
        topo.Controls.Add(New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "Histórico e auditoria" & Environment.NewLine & nomeCliente,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        })
        Dim btnAtualizar As New Button() With {.Text = "Atualizar", .Dock = DockStyle.Right, .Width = 120, .BackColor = Color.White, .FlatStyle = FlatStyle.Flat}
        ' Each click reruns the whole load, including the backfill insert.
        AddHandler btnAtualizar.Click, Sub() CarregarHistorico()
        topo.Controls.Add(btnAtualizar)

        grid.Dock = DockStyle.Fill
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        grid.BackgroundColor = Color.White
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect

        lblResumo.Dock = DockStyle.Bottom
        lblResumo.Height = 38
        lblResumo.Padding = New Padding(12, 9, 0, 0)

        ' WinForms docks controls starting from the last one added. So topo takes the top,
        ' lblResumo takes the bottom, and grid, added first, fills the space left between them.
        Controls.Add(grid)
        Controls.Add(lblResumo)
        Controls.Add(topo)
    End Sub

    Private Sub CarregarHistorico()
        Try
            Using con = Conexao.Abrir()
                con.Open()
                ' Both structures are ensured before the backfill and the query, since those
                ' statements read and write these tables.
                HistoricoImportacao.GarantirEstrutura(con, Nothing)
                ArquivoBrutoImportacao.GarantirEstrutura(con, Nothing)
                ' This adds one EXISTENTE row for each of this client's sheets that has no
                ' IMPORTACAO event yet. NOT EXISTS keeps repeated loads from creating duplicates.
                ' The type is guessed from the name, and XML is tested first, so "XML_extrato.ofx"
                ' becomes XML, "extrato.ofx" becomes OFX, and anything else becomes EXCEL.
                Dim sqlRetro = "
                    INSERT INTO dbo.tb_importacao_historico
                    (cliente_id,planilha_id,nome_arquivo,tipo_arquivo,evento,status,total_abas,total_linhas,total_colunas,mensagem,data_evento)
                    SELECT p.cliente_id,p.id,p.nome_arquivo,
                           CASE WHEN UPPER(p.nome_arquivo) LIKE '%XML%' THEN 'XML'
                                WHEN UPPER(p.nome_arquivo) LIKE '%.OFX%' THEN 'OFX' ELSE 'EXCEL' END,
                           'IMPORTACAO','EXISTENTE',1,p.total_linhas,p.total_colunas,
                           'Importação anterior à implantação da auditoria.',p.data_importacao
                    FROM dbo.tb_planilhas_importadas p
                    WHERE p.cliente_id=@cliente
                      AND NOT EXISTS(SELECT 1 FROM dbo.tb_importacao_historico h WHERE h.planilha_id=p.id AND h.evento='IMPORTACAO');"
                Using cmdRetro As New SqlCommand(sqlRetro, con)
                    cmdRetro.Parameters.Add("@cliente", SqlDbType.Int).Value = clienteId
                    cmdRetro.ExecuteNonQuery()
                End Using

                ' OUTER APPLY keeps events that have no raw files, and ISNULL turns their count
                ' and size into 0. Bytes are divided by 1048576.0, so 3145728 bytes shows as 3.00
                ' MB. The newest events come first.
                Dim sql = "
                    SELECT h.data_evento AS [Data/Hora], h.evento AS [Evento], h.status AS [Situação],
                           h.tipo_arquivo AS [Tipo], h.nome_arquivo AS [Arquivo], h.total_abas AS [Abas/Arquivos],
                           h.total_linhas AS [Linhas], h.total_colunas AS [Colunas],
                           ISNULL(b.quantidade,0) AS [Originais preservados],
                           CAST(ISNULL(b.bytes_total,0) / 1048576.0 AS DECIMAL(18,2)) AS [Tamanho MB],
                           h.mensagem AS [Detalhes]
                    FROM dbo.tb_importacao_historico h
                    OUTER APPLY(
                        SELECT COUNT(*) quantidade, SUM(tamanho_bytes) bytes_total
                        FROM dbo.tb_importacao_arquivos_brutos a WHERE a.planilha_id=h.planilha_id
                    ) b
                    WHERE h.cliente_id=@cliente ORDER BY h.data_evento DESC"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.Add("@cliente", SqlDbType.Int).Value = clienteId
                    Dim tabela As New DataTable()
                    Using adaptador As New SqlDataAdapter(cmd)
                        adaptador.Fill(tabela)
                    End Using
                    ' Setting a new DataTable rebuilds the columns from the SQL aliases.
                    grid.DataSource = tabela
                    lblResumo.Text = tabela.Rows.Count.ToString("N0") & " evento(s) registrado(s)"
                End Using
            End Using
        Catch ex As Exception
            ' On any error only a message is shown, and the grid keeps whatever it showed before.
            MessageBox.Show("Erro ao carregar histórico: " & ex.Message)
        End Try
    End Sub
End Class
