' Lets a user assign pending entries from an imported spreadsheet to an account in a client's
' chart of accounts. On load the client list is filled. Committing a client fills the spreadsheet
' list and the list of leaf accounts. The Carregar Pendentes button pivots each pending entry's
' stored field values into one grid row. Classifying updates the selected rows in a single
' transaction and then reloads the grid. Every read of a combo's SelectedValue is first checked
' for a DataRowView, because binding can still be incomplete at that point.
Imports Microsoft.Data.SqlClient

Public Class frmClassificacaoManual
    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ClienteIdPreSelecionado As Integer

    Private Sub frmClassificacaoManual_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ConfigurarTela()
        CarregarClientes()

        ' Zero or a negative value means no preselection, and the user picks the client manually.
        If ClienteIdPreSelecionado > 0 Then
            cboCliente.SelectedValue = ClienteIdPreSelecionado
            cboCliente.Enabled = False

            ' SelectionChangeCommitted is raised only by user interaction, not by setting
            ' SelectedValue in code, so the dependent lists must be loaded explicitly here.
            CarregarPlanilhasDoCliente()
            CarregarContasAnaliticas()

            lblResumoManual.Text = "Selecione a planilha."
        End If
    End Sub

    Private Sub ConfigurarTela()
        ' Grid columns come from the query aliases, such as Linha and Despesa; the id column that
        ' the update needs is hidden after loading.
        dgvPendentes.AutoGenerateColumns = True
        dgvPendentes.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        dgvPendentes.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Full-row multi-select makes SelectedRows the set of entries that the classify button
        ' updates.
        dgvPendentes.MultiSelect = True
        dgvPendentes.ReadOnly = True

        lblResumoManual.Text = "Selecione o cliente e a planilha."
    End Sub


    Private Sub CarregarClientes()

        Try
            Using cn As SqlConnection = Conexao.Abrir()
                Dim sql As String = "
                    SELECT id, razao_social
                    FROM tb_clientes
                    WHERE ativo = 1
                    ORDER BY razao_social
                "

                Dim da As New SqlDataAdapter(sql, cn)
                Dim dt As New DataTable()
                da.Fill(dt)

                cboCliente.DataSource = dt
                cboCliente.DisplayMember = "razao_social"
                cboCliente.ValueMember = "id"
                ' Starts with no client chosen, so the user's first pick raises
                ' SelectionChangeCommitted and loads the dependent lists.
                cboCliente.SelectedIndex = -1
            End Using
        Catch ex As Exception
            MessageBox.Show("Erro ao carregar clientes: " & ex.Message)
        End Try

    End Sub

    Private Sub cboCliente_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cboCliente.SelectionChangeCommitted

        ' Clears everything tied to the previous client first, so its spreadsheets, accounts or
        ' rows cannot stay visible if a reload fails.
        cboPlanilha.DataSource = Nothing
        cboContaPlano.DataSource = Nothing
        dgvPendentes.DataSource = Nothing

        lblResumoManual.Text = "Selecione a planilha."

        CarregarPlanilhasDoCliente()
        CarregarContasAnaliticas()

    End Sub

    Private Sub CarregarPlanilhasDoCliente()

        ' While DataSource is set before ValueMember, SelectedValue briefly returns the bound
        ' DataRowView, which CInt cannot convert; the check skips that case.
        If cboCliente.SelectedIndex = -1 _
       OrElse TypeOf cboCliente.SelectedValue Is DataRowView Then Exit Sub

        Try
            Using cn As SqlConnection = Conexao.Abrir()
                ' Builds a label from the file name, the row total and the import date in style
                ' 103 (dd/mm/yyyy), such as "name | 250 linhas | dd/mm/yyyy". The newest import is
                ' listed first. In SQL Server, a NULL in any concatenated part makes the whole
                ' label NULL.
                Dim sql As String = "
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

                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@cliente_id", CInt(cboCliente.SelectedValue))

                    Dim dt As New DataTable()
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using

                    cboPlanilha.DataSource = dt
                    cboPlanilha.DisplayMember = "descricao"
                    cboPlanilha.ValueMember = "id"
                    cboPlanilha.SelectedIndex = -1
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Erro ao carregar planilhas: " & ex.Message)
        End Try

    End Sub

    Private Sub CarregarContasAnaliticas()

        If cboCliente.SelectedIndex = -1 _
       OrElse TypeOf cboCliente.SelectedValue Is DataRowView Then Exit Sub

        Try
            Using cn As SqlConnection = Conexao.Abrir()
                ' Lists only leaf accounts: active accounts of the client that have no active
                ' child pointing at them through conta_pai_id. If account 1 has an active child
                ' 1.1, account 1 is excluded and 1.1 is listed. If that child is deactivated,
                ' account 1 becomes selectable again.
                Dim sql As String = "
                SELECT
                    p.id,
                    p.classificacao + ' - ' + p.nome_conta AS descricao
                FROM tb_plano_contas p
                WHERE p.cliente_id = @cliente_id
                  AND p.ativa = 1
                  AND NOT EXISTS
                  (
                      SELECT 1
                      FROM tb_plano_contas filho
                      WHERE filho.cliente_id = p.cliente_id
                        AND filho.conta_pai_id = p.id
                        AND filho.ativa = 1
                  )
                ORDER BY p.classificacao, p.codigo_original
            "

                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@cliente_id", CInt(cboCliente.SelectedValue))

                    Dim dt As New DataTable()
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using

                    cboContaPlano.DataSource = dt
                    cboContaPlano.DisplayMember = "descricao"
                    cboContaPlano.ValueMember = "id"
                    cboContaPlano.SelectedIndex = -1
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Erro ao carregar contas do plano: " & ex.Message)
        End Try

    End Sub

    Private Sub cboPlanilha_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cboPlanilha.SelectionChangeCommitted

        ' Changing the spreadsheet drops the loaded rows, so rows from the previous spreadsheet
        ' cannot be classified. The account combo keeps its choice.
        dgvPendentes.DataSource = Nothing

        If cboPlanilha.SelectedIndex = -1 _
       OrElse TypeOf cboPlanilha.SelectedValue Is DataRowView Then

            lblResumoManual.Text = "Selecione a planilha."
            Exit Sub
        End If

        lblResumoManual.Text = "Planilha selecionada. Clique em Carregar Pendentes."

    End Sub

    Private Sub btnCarregarPendentes_Click(sender As Object, e As EventArgs) Handles btnCarregarPendentes.Click

        ' Nullable ids let a single check cover both "nothing chosen" and "binding not ready".
        Dim clienteId As Integer? = ClienteSelecionadoId()
        Dim planilhaId As Integer? = PlanilhaSelecionadaId()

        If Not clienteId.HasValue OrElse Not planilhaId.HasValue Then
            MessageBox.Show("Selecione o cliente e a planilha.")
            Exit Sub
        End If

        Try
            Using cn As SqlConnection = Conexao.Abrir()
                cn.Open()

                Dim sql As String = "
                SELECT TOP 1000
                    l.id AS lancamento_classificado_id,
                    l.numero_linha AS [Linha],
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
                GROUP BY l.id, l.numero_linha
                ORDER BY l.numero_linha
            "

                Using cmd As New SqlCommand(sql, cn)
                    ' A timeout of zero makes the command wait without limit for the pivot query.
                    cmd.CommandTimeout = 0
                    cmd.Parameters.AddWithValue("@cliente_id", clienteId.Value)
                    cmd.Parameters.AddWithValue("@planilha_id", planilhaId.Value)

                    Dim dt As New DataTable()
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using

                    dgvPendentes.DataSource = dt
                End Using
            End Using

            ' The id column stays in the grid, where the update reads it by name, but it is not
            ' shown.
            If dgvPendentes.Columns.Contains("lancamento_classificado_id") Then
                dgvPendentes.Columns("lancamento_classificado_id").Visible = False
            End If

            ' The count is formatted with thousands separators; the query caps it at 1000.
            lblResumoManual.Text = "Pendentes carregados: " & dgvPendentes.Rows.Count.ToString("N0") & " | Selecione as linhas e escolha uma conta analítica."

        Catch ex As Exception
            MessageBox.Show("Erro ao carregar pendentes: " & ex.Message)
        End Try

    End Sub

    Private Sub btnClassificarSelecionados_Click(sender As Object, e As EventArgs) Handles btnClassificarSelecionados.Click

        If dgvPendentes.SelectedRows.Count = 0 Then
            MessageBox.Show("Selecione pelo menos uma linha para classificar.")
            Exit Sub
        End If

        If cboContaPlano.SelectedIndex = -1 _
       OrElse TypeOf cboContaPlano.SelectedValue Is DataRowView Then

            MessageBox.Show("Selecione a conta do plano.")
            Exit Sub
        End If

        ' The account is read once, so every selected row receives the same account.
        Dim contaPlanoId As Integer = CInt(cboContaPlano.SelectedValue)

        If MessageBox.Show(
       "Classificar " & dgvPendentes.SelectedRows.Count & " lançamento(s) na conta selecionada?",
       "Confirmar classificação manual",
       MessageBoxButtons.YesNo,
       MessageBoxIcon.Question
   ) <> DialogResult.Yes Then

            Exit Sub
        End If

        Try
            Using cn As SqlConnection = Conexao.Abrir()
                cn.Open()

                ' All updates commit together. If any ExecuteNonQuery throws, Commit is never
                ' reached, and disposing the uncommitted transaction rolls every row back.
                Using transacao As SqlTransaction = cn.BeginTransaction()

                    Dim sql As String = "
                    UPDATE tb_lancamentos_classificados
                    SET
                        plano_conta_id = @plano_conta_id,
                        status_classificacao = 'CLASSIFICADO',
                        origem_classificacao = 'MANUAL',
                        data_classificacao = GETDATE()
                    WHERE id = @id
                "

                    Using cmd As New SqlCommand(sql, cn, transacao)
                        ' The two parameters are created once and only their values change for
                        ' each row.
                        cmd.Parameters.Add("@plano_conta_id", SqlDbType.Int)
                        cmd.Parameters.Add("@id", SqlDbType.Int)

                        For Each linha As DataGridViewRow In dgvPendentes.SelectedRows

                            ' Skips the grid's placeholder row for new entries, which has no id.
                            If linha.IsNewRow Then
                                Continue For
                            End If

                            ' The id comes from the hidden lancamento_classificado_id column.
                            Dim id As Integer = CInt(linha.Cells("lancamento_classificado_id").Value)

                            cmd.Parameters("@plano_conta_id").Value = contaPlanoId
                            cmd.Parameters("@id").Value = id

                            ' The update matches on id alone; an id that no longer exists updates
                            ' nothing and raises no error.
                            cmd.ExecuteNonQuery()

                        Next
                    End Using

                    transacao.Commit()

                End Using
            End Using

            ' SelectedRows is read after the commit but before the reload, so the message reports
            ' the number of rows just updated.
            MessageBox.Show(
            dgvPendentes.SelectedRows.Count & " lançamento(s) classificados com sucesso.",
            "Classificação manual",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information
        )

            ' Reloading drops the rows now marked CLASSIFICADO, because the query selects only
            ' PENDENTE entries.
            btnCarregarPendentes.PerformClick()

        Catch ex As Exception
            MessageBox.Show("Erro ao classificar lançamentos: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing when no client is chosen or binding is incomplete; otherwise returns the
    ''' bound id.
    ''' </summary>
    Private Function ClienteSelecionadoId() As Integer?

        If cboCliente.SelectedIndex = -1 _
       OrElse TypeOf cboCliente.SelectedValue Is DataRowView Then

            Return Nothing
        End If

        Return CInt(cboCliente.SelectedValue)

    End Function

    ''' <summary>
    ''' Follows the same rules as ClienteSelecionadoId, applied to the spreadsheet combo.
    ''' </summary>
    Private Function PlanilhaSelecionadaId() As Integer?

        If cboPlanilha.SelectedIndex = -1 _
       OrElse TypeOf cboPlanilha.SelectedValue Is DataRowView Then

            Return Nothing
        End If

        Return CInt(cboPlanilha.SelectedValue)

    End Function

    ''' <summary>
    ''' TopLevelControl walks up the parent chain to the outermost form. When this form is shown on
    ''' its own, that outermost form is this form.
    ''' </summary>
    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        ' Hosted in frmCentralClassificacao, the window this form stands in is the central.
        CType(TopLevelControl, Form).Close()
    End Sub

End Class
