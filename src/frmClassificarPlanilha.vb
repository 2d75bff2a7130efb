' Lets the user pick an active client and one of that client's imported spreadsheets, then show,
' run and inspect the classification of its lines. Loading the client combo fills the spreadsheet
' combo, and both selections feed every button through two helpers that return Nothing until a
' real id is chosen. Summary counts, the classification stored procedure and the pending-line
' listing all read or write the same classified-entries table for the chosen client and
' spreadsheet pair. After the procedure runs or the rules dialog closes, the summary is reloaded
' so the label reflects the new statuses.
Imports Microsoft.Data.SqlClient

Public Class frmClassificarPlanilha

    ''' <summary>
    ''' Hidden from the property grid and kept out of designer serialization, so it is set only in
    ''' code before the form loads; the default 0 means no client is locked in.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ClienteIdPreSelecionado As Integer

    Private Sub frmClassificarPlanilha_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ConfigurarGrid()
        CarregarClientes()

        lblResumo.Text = "Selecione o cliente e a planilha."

        ' The client combo must already be filled by CarregarClientes for SelectedValue to find
        ' the id. Setting it in code does not raise SelectionChangeCommitted, so the spreadsheet
        ' list is loaded explicitly here.
        If ClienteIdPreSelecionado > 0 Then
            cboCliente.SelectedValue = ClienteIdPreSelecionado
            cboCliente.Enabled = False
            CarregarPlanilhasDoCliente()
            lblResumo.Text = "Selecione a planilha."
        End If
    End Sub

    Private Sub ConfigurarGrid()
        dgvResultado.AutoGenerateColumns = True
        dgvResultado.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        dgvResultado.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvResultado.MultiSelect = False
        dgvResultado.ReadOnly = True
    End Sub

    Private Sub CarregarClientes()
        Try
            ' The same DataTable is both the combo's data source and the source of the ids that
            ' the other handlers read back through SelectedValue.
            Using con = Conexao.Abrir
                Dim sql = "
                    SELECT id, razao_social
                    FROM tb_clientes
                    WHERE ativo = 1
                    ORDER BY razao_social
                "

                Dim da As New SqlDataAdapter(sql, con)
                Dim dt As New DataTable
                da.Fill(dt)

                ' DataSource is bound before ValueMember, and the later DataRowView checks cover
                ' SelectedValue returning the whole row in between. Index -1 leaves no client
                ' chosen.
                cboCliente.DataSource = dt
                cboCliente.DisplayMember = "razao_social"
                cboCliente.ValueMember = "id"
                cboCliente.SelectedIndex = -1
            End Using
        Catch ex As Exception
            MessageBox.Show("Erro ao carregar clientes: " & ex.Message)
        End Try
    End Sub

    Private Sub cboCliente_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cboCliente.SelectionChangeCommitted
        ' Clears the previous client's spreadsheets and grid first, so nothing stale remains if
        ' the reload fails or finds no spreadsheets.
        cboPlanilha.DataSource = Nothing
        dgvResultado.DataSource = Nothing
        lblResumo.Text = "Selecione a planilha."
        CarregarPlanilhasDoCliente()
    End Sub

    Private Sub CarregarPlanilhasDoCliente()
        If cboCliente.SelectedIndex = -1 Then Exit Sub
        ' While binding is incomplete, SelectedValue can be a DataRowView rather than the id, and
        ' CInt on it would throw.
        If TypeOf cboCliente.SelectedValue Is DataRowView Then Exit Sub

        Try
            Using con = Conexao.Abrir
                ' Each entry reads as file name, line count and import date. Style 103 formats the
                ' date as dd/mm/yyyy, and the newest import is listed first.
                Dim sql = "
                SELECT
                    id,
                    nome_arquivo +
                    ' | ' +
                    CAST(total_linhas AS VARCHAR(20)) +
                    ' linhas | ' +
                    CONVERT(VARCHAR(10), data_importacao, 103) AS descricao
                FROM tb_planilhas_importadas
                WHERE cliente_id = @cliente_id
                ORDER BY data_importacao DESC
            "

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@cliente_id", CInt(cboCliente.SelectedValue))

                    Dim da As New SqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)

                    cboPlanilha.DataSource = dt
                    cboPlanilha.DisplayMember = "descricao"
                    cboPlanilha.ValueMember = "id"
                    ' Nothing is preselected, so the user has to commit a spreadsheet choice
                    ' before any button sees an id.
                    cboPlanilha.SelectedIndex = -1
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Erro ao carregar planilhas: " & ex.Message)
        End Try
    End Sub

    Private Sub cboPlanilha_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cboPlanilha.SelectionChangeCommitted
        dgvResultado.DataSource = Nothing

        ' This only resets the grid and the label text. The ids are read again when a button is
        ' clicked.
        If cboPlanilha.SelectedIndex = -1 OrElse TypeOf cboPlanilha.SelectedValue Is DataRowView Then
            lblResumo.Text = "Selecione a planilha."
            Exit Sub
        End If

        lblResumo.Text = "Planilha selecionada. Clique em Carregar Resumo ou Executar Classificação."
    End Sub

    ''' <summary>
    ''' Nothing covers both an empty selection and an unfinished binding. Every button handler
    ''' checks HasValue before using the id.
    ''' </summary>
    Private Function ClienteSelecionadoId() As Integer?
        If cboCliente.SelectedIndex = -1 OrElse TypeOf cboCliente.SelectedValue Is DataRowView Then
            Return Nothing
        End If

        Return CInt(cboCliente.SelectedValue)
    End Function

    Private Function PlanilhaSelecionadaId() As Integer?
        If cboPlanilha.SelectedIndex = -1 OrElse TypeOf cboPlanilha.SelectedValue Is DataRowView Then
            Return Nothing
        End If

        Return CInt(cboPlanilha.SelectedValue)
    End Function

    Private Sub btnCarregarResumo_Click(sender As Object, e As EventArgs) Handles btnCarregarResumo.Click
        Dim clienteId = ClienteSelecionadoId()
        Dim planilhaId = PlanilhaSelecionadaId()

        If Not clienteId.HasValue Then
            MessageBox.Show("Selecione o cliente.")
            Exit Sub
        End If

        If Not planilhaId.HasValue Then
            MessageBox.Show("Selecione a planilha.")
            Exit Sub
        End If

        CarregarResumo(clienteId.Value, planilhaId.Value)
    End Sub

    ''' <summary>
    ''' COUNT always returns one row, even for a spreadsheet with no classified entries. SUM over no
    ''' rows gives NULL, which is mapped to 0. For example, 10 lines with 7 CLASSIFICADO and 2
    ''' PENDENTE show Total 10, Classificados 7 and Pendentes 2. Lines with any other status are
    ''' counted only in the total.
    ''' </summary>
    Private Sub CarregarResumo(clienteId As Integer, planilhaId As Integer)
        Try
            Using con = Conexao.Abrir
                con.Open()

                Dim sql = "
                SELECT
                    COUNT(*) AS total,
                    SUM(CASE WHEN status_classificacao = 'CLASSIFICADO' THEN 1 ELSE 0 END) AS classificados,
                    SUM(CASE WHEN status_classificacao = 'PENDENTE' THEN 1 ELSE 0 END) AS pendentes
                FROM tb_lancamentos_classificados
                WHERE cliente_id = @cliente_id
                  AND planilha_id = @planilha_id
            "

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@cliente_id", clienteId)
                    cmd.Parameters.AddWithValue("@planilha_id", planilhaId)

                    Using dr = cmd.ExecuteReader()
                        If dr.Read() Then
                            Dim total = If(IsDBNull(dr("total")), 0, CInt(dr("total")))
                            Dim classificados = If(IsDBNull(dr("classificados")), 0, CInt(dr("classificados")))
                            Dim pendentes = If(IsDBNull(dr("pendentes")), 0, CInt(dr("pendentes")))

                            ' N0 adds the current culture's thousands separator and drops
                            ' decimals.
                            lblResumo.Text =
                            "Total: " & total.ToString("N0") &
                            "  |  Classificados: " & classificados.ToString("N0") &
                            "  |  Pendentes: " & pendentes.ToString("N0")
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Erro ao carregar resumo: " & ex.Message)
        End Try
    End Sub

    Private Sub btnExecutarClassificacao_Click(sender As Object, e As EventArgs) Handles btnExecutarClassificacao.Click
        Dim clienteId = ClienteSelecionadoId()
        Dim planilhaId = PlanilhaSelecionadaId()

        If Not clienteId.HasValue Then
            MessageBox.Show("Selecione o cliente.")
            Exit Sub
        End If

        If Not planilhaId.HasValue Then
            MessageBox.Show("Selecione a planilha.")
            Exit Sub
        End If

        Try
            Using con = Conexao.Abrir
                con.Open()

                Using cmd As New SqlCommand("dbo.sp_classificar_planilha", con)
                    cmd.CommandType = CommandType.StoredProcedure
                    ' A timeout of 0 makes the command wait with no limit. The UI thread is
                    ' blocked until the procedure returns.
                    cmd.CommandTimeout = 0
                    cmd.Parameters.AddWithValue("@cliente_id", clienteId.Value)
                    cmd.Parameters.AddWithValue("@planilha_id", planilhaId.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            ' This is reached only when ExecuteNonQuery does not throw. The summary reload that
            ' follows catches and reports its own errors.
            MessageBox.Show("Classificação executada com sucesso.")
            CarregarResumo(clienteId.Value, planilhaId.Value)

        Catch ex As Exception
            MessageBox.Show("Erro ao executar classificação: " & ex.Message)
        End Try
    End Sub

    Private Sub btnVerPendentes_Click(sender As Object, e As EventArgs) Handles btnVerPendentes.Click
        Dim clienteId = ClienteSelecionadoId()
        Dim planilhaId = PlanilhaSelecionadaId()

        If Not clienteId.HasValue OrElse Not planilhaId.HasValue Then
            MessageBox.Show("Selecione o cliente e a planilha.")
            Exit Sub
        End If

        CarregarPendentes(clienteId.Value, planilhaId.Value)
    End Sub

    Private Sub CarregarPendentes(clienteId As Integer, planilhaId As Integer)
        Try
            Using con = Conexao.Abrir
                con.Open()

                ' Field values are stored one row per cell, keyed by spreadsheet and line number.
                ' MAX(CASE ...) grouped by line pivots five named columns into one grid row per
                ' pending line, and a line lacking a column shows NULL there. The inner join drops
                ' pending lines that have no stored fields. TOP 1000 with the ORDER BY keeps the
                ' lowest line numbers.
                Dim sql = "
                SELECT TOP 1000
                    l.numero_linha AS [Linha],
                    l.status_classificacao AS [Status],
                    MAX(CASE WHEN c.nome_coluna = 'DESPESA'
                        THEN c.valor_coluna END) AS [Despesa],
                    MAX(CASE WHEN c.nome_coluna = 'GRUPO DE DESPESA'
                        THEN c.valor_coluna END) AS [Grupo de Despesa],
                    MAX(CASE WHEN c.nome_coluna = 'FORNECEDOR / DESPESAS'
                        THEN c.valor_coluna END) AS [Fornecedor],
                    MAX(CASE WHEN c.nome_coluna = 'VALOR'
                        THEN c.valor_coluna END) AS [Valor],
                    MAX(CASE WHEN c.nome_coluna = 'EMISSÃO'
                        THEN c.valor_coluna END) AS [Emissão]
                FROM tb_lancamentos_classificados l
                INNER JOIN tb_planilha_campos c
                    ON c.planilha_id = l.planilha_id
                   AND c.numero_linha = l.numero_linha
                WHERE l.cliente_id = @cliente_id
                  AND l.planilha_id = @planilha_id
                  AND l.status_classificacao = 'PENDENTE'
                GROUP BY
                    l.numero_linha,
                    l.status_classificacao
                ORDER BY l.numero_linha
            "

                Using cmd As New SqlCommand(sql, con)
                    cmd.CommandTimeout = 0
                    cmd.Parameters.AddWithValue("@cliente_id", clienteId)
                    cmd.Parameters.AddWithValue("@planilha_id", planilhaId)

                    Dim dt As New DataTable

                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using

                    ' Because AutoGenerateColumns is on, the grid takes its column headers from
                    ' the SQL aliases.
                    dgvResultado.DataSource = dt
                    lblResumo.Text = "Pendentes exibidos: " &
                                    dgvResultado.Rows.Count.ToString("N0") &
                                    " | Use Regras de Classificação para vincular os valores às contas analíticas."
                End Using
            End Using

            dgvResultado.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            ' Reaching 1000 rows means the TOP limit may have cut the list. Exactly 1000 pending
            ' lines also triggers this notice.
            If dgvResultado.Rows.Count >= 1000 Then
                MessageBox.Show("Foram exibidos os primeiros 1.000 pendentes. A classificação completa continua disponível nas regras.", "Pendências", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("Erro ao carregar pendentes: " & ex.Message)
        End Try
    End Sub

    Private Sub btnAbrirRegras_Click(sender As Object, e As EventArgs) Handles btnAbrirRegras.Click
        Dim clienteId = ClienteSelecionadoId()
        Dim planilhaId = PlanilhaSelecionadaId()

        If Not clienteId.HasValue OrElse Not planilhaId.HasValue Then
            MessageBox.Show("Selecione o cliente e a planilha.")
            Exit Sub
        End If

        ' A form shown with ShowDialog is not disposed when it closes, so Using disposes it.
        Using frm As New frmRegrasClassificacao() With {
        .ClienteIdPreSelecionado = clienteId.Value,
        .PlanilhaIdPreSelecionada = planilhaId.Value
    }

            ' The form waits here until the rules dialog closes.
            frm.ShowDialog()
        End Using

        ' The counts are refreshed whatever result the dialog returns, because rules may have been
        ' saved while it was open.
        CarregarResumo(clienteId.Value, planilhaId.Value)
    End Sub

    ''' <summary>
    ''' TopLevelControl of a form shown on its own is that form itself, so the same call closes this
    ''' form when it is not hosted.
    ''' </summary>
    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        ' Hosted in frmCentralClassificacao, the window this form stands in is the central.
        CType(TopLevelControl, Form).Close()
    End Sub
End Class
