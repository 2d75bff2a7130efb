' Lets the user assign each active account in one client's chart of accounts to a DRE group,
' stored in SQL Server tables. On load the form builds the grid columns, which also reads the
' client's active groups into _grupos. It then queries the accounts with their current
' configuration and binds them. _grupos must be filled first, because both the load and the save
' translate between group ids and the group names that the combo column holds. Saving upserts one
' configuration row for each account that has a group, inside one transaction, and the automatic
' suggestion inserts configurations for unconfigured leaf accounts by classification prefix; both
' actions reload the grid afterwards.
Imports Microsoft.Data.SqlClient
Imports System.Data

Public Class frmConfigurarDRE

    ''' <summary>
    ''' Client that every query filters by; Load closes the form when it is zero or less, which is
    ''' what the parameterless constructor leaves it at.
    ''' </summary>
    Private ReadOnly _clienteId As Integer
    Private ReadOnly _nomeCliente As String
    Private _carregando As Boolean = False
    ''' <summary>
    ''' Holds the client's active DRE groups plus a leading placeholder row with a null id. It is
    ''' filled by ConfigurarGrid and searched by Grupo in both directions: id to name when loading,
    ''' and name to id when saving.
    ''' </summary>
    Private _grupos As DataTable

    ''' <summary>
    ''' Leaves _clienteId at 0, so the form shows the warning and closes as soon as it loads.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(clienteId As Integer, nomeCliente As String)
        InitializeComponent()

        _clienteId = clienteId
        _nomeCliente = nomeCliente
    End Sub

    Private Sub frmConfigurarDRE_Load(sender As Object, e As EventArgs) _
    Handles MyBase.Load

        If _clienteId <= 0 Then
            MessageBox.Show("Nenhuma empresa foi selecionada.", "Configuração da DRE", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' The Return after Close is still needed, so that the grid setup and queries below do
            ' not run for an invalid client.
            Close()
            Return
        End If

        lblCliente.Text = _nomeCliente

        ConfigurarVisualExplicativo()
        ' ConfigurarGrid must run before CarregarContas, because it loads _grupos, which
        ' CarregarContas reads to put a group name on each account.
        ConfigurarGrid()
        CarregarContas()

    End Sub

    Private Sub ConfigurarVisualExplicativo()

        Text = "Relacionar Plano de Contas à DRE"

        ' Cabeçalho
        Panel1.Height = 190

        ' Replaces the plain name set in Load with the name followed by a suffix.
        lblCliente.Text = _nomeCliente & "  •  Estrutura da DRE"
        lblCliente.BackColor = Color.FromArgb(20, 42, 67)
        lblCliente.ForeColor = Color.White

        ' Botões
        btnSalvar.Text = "Salvar relacionamentos"
        btnClassificarAutomaticamente.Text = "Sugerir automaticamente"
        btnFechar.Text = "Fechar"

        ' Texto explicativo
        Dim lblExplicacao As New Label() With {
        .Dock = DockStyle.Bottom,
        .Height = 62,
        .Padding = New Padding(14, 8, 14, 6),
        .BackColor = Color.FromArgb(232, 241, 248),
        .ForeColor = Color.FromArgb(35, 55, 75),
        .Font = New Font("Segoe UI", 9.5F),
        .Text =
            "Esta tela define em qual grupo da DRE cada conta analítica será apresentada. " &
            "Contas superiores apenas organizam o plano e não precisam receber grupo. " &
            "Use 'Sugerir automaticamente', revise as contas analíticas e salve."
    }

        ' The label is added at runtime on each load; Panel1's height was raised to 190 above to
        ' make room for its 62 pixels.
        Panel1.Controls.Add(lblExplicacao)
        lblExplicacao.BringToFront()

    End Sub

    Private Sub ConfigurarGrid()

        ' Columns are declared by hand and bound through DataPropertyName to the aliases returned
        ' by CarregarContas's query, so renaming an alias there breaks the binding here.
        dgvContasDRE.AutoGenerateColumns = False
        dgvContasDRE.Columns.Clear()

        dgvContasDRE.ReadOnly = False
        dgvContasDRE.AllowUserToAddRows = False
        dgvContasDRE.AllowUserToDeleteRows = False
        dgvContasDRE.MultiSelect = False
        dgvContasDRE.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvContasDRE.RowHeadersVisible = False
        dgvContasDRE.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells

        ' Hidden columns still carry values: the save reads colPlanoContaId from each row to know
        ' which account it writes.
        Dim colPlanoContaId As New DataGridViewTextBoxColumn()
        colPlanoContaId.Name = "colPlanoContaId"
        colPlanoContaId.DataPropertyName = "plano_conta_id"
        colPlanoContaId.Visible = False
        dgvContasDRE.Columns.Add(colPlanoContaId)

        Dim colConfiguracaoId As New DataGridViewTextBoxColumn()
        colConfiguracaoId.Name = "colConfiguracaoId"
        colConfiguracaoId.DataPropertyName = "configuracao_id"
        colConfiguracaoId.Visible = False
        dgvContasDRE.Columns.Add(colConfiguracaoId)

        Dim colClassificacao As New DataGridViewTextBoxColumn()
        colClassificacao.Name = "colClassificacao"
        colClassificacao.HeaderText = "Classificação"
        colClassificacao.DataPropertyName = "classificacao"
        colClassificacao.ReadOnly = True
        colClassificacao.Width = 140
        dgvContasDRE.Columns.Add(colClassificacao)

        Dim colNomeConta As New DataGridViewTextBoxColumn()
        colNomeConta.Name = "colNomeConta"
        colNomeConta.HeaderText = "Plano de conta"
        colNomeConta.DataPropertyName = "nome_conta"
        colNomeConta.ReadOnly = True
        colNomeConta.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        dgvContasDRE.Columns.Add(colNomeConta)

        Dim colTipoConta As New DataGridViewTextBoxColumn()
        colTipoConta.Name = "colTipoConta"
        colTipoConta.HeaderText = "Tipo da conta"
        colTipoConta.DataPropertyName = "tipo_conta"
        colTipoConta.ReadOnly = True
        colTipoConta.Width = 105
        dgvContasDRE.Columns.Add(colTipoConta)

        ' Hidden, but the save reads it to count analytic accounts that are left without a group.
        Dim colRecebeLancamento As New DataGridViewCheckBoxColumn()
        colRecebeLancamento.Name = "colRecebeLancamento"
        colRecebeLancamento.DataPropertyName = "recebe_lancamento"
        colRecebeLancamento.Visible = False
        dgvContasDRE.Columns.Add(colRecebeLancamento)

        Dim colGrupoDRE As New DataGridViewComboBoxColumn()
        colGrupoDRE.Name = "colGrupoDRE"
        colGrupoDRE.HeaderText = "Grupo da DRE"
        ' The items are the groups' names, since Mono's combo cells show and hand back the value,
        ' not a DisplayMember: CarregarContas gives each account its group's name and the save
        ' takes the name back to its id.
        colGrupoDRE.DataPropertyName = "nome_grupo_dre"
        ' The combo's items come from the same _grupos table, so the first item is the placeholder
        ' '-- Não definido --', followed by the active groups ordered by ordem and then name.
        _grupos = ObterGruposDRE()
        For Each grupo As DataRow In _grupos.Rows
            colGrupoDRE.Items.Add(grupo("nome_grupo"))
        Next
        colGrupoDRE.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
        colGrupoDRE.FlatStyle = FlatStyle.Flat
        colGrupoDRE.Width = 220
        dgvContasDRE.Columns.Add(colGrupoDRE)

        ' The save parses this column as an integer and falls back to 0 when the text is not a
        ' whole number.
        Dim colOrdem As New DataGridViewTextBoxColumn()
        colOrdem.Name = "colOrdem"
        colOrdem.HeaderText = "Ordem"
        colOrdem.DataPropertyName = "ordem"
        colOrdem.Width = 70
        dgvContasDRE.Columns.Add(colOrdem)

        Dim colExibirDetalhe As New DataGridViewCheckBoxColumn()
        colExibirDetalhe.Name = "colExibirDetalhe"
        colExibirDetalhe.HeaderText = "Detalhar"
        colExibirDetalhe.DataPropertyName = "exibir_detalhe"
        colExibirDetalhe.Width = 75
        dgvContasDRE.Columns.Add(colExibirDetalhe)

        ' Bound to configuracao_ativa, which the query reports as 1 when no configuration exists
        ' yet.
        Dim colAtivo As New DataGridViewCheckBoxColumn()
        colAtivo.Name = "colAtivo"
        colAtivo.HeaderText = "Ativa"
        colAtivo.DataPropertyName = "configuracao_ativa"
        colAtivo.Width = 65
        dgvContasDRE.Columns.Add(colAtivo)

        ' ColorirSituacoes reads this column to choose each row's colours.
        Dim colSituacao As New DataGridViewTextBoxColumn()
        colSituacao.Name = "colSituacao"
        colSituacao.HeaderText = "Situação"
        colSituacao.DataPropertyName = "situacao"
        colSituacao.ReadOnly = True
        colSituacao.Width = 110
        dgvContasDRE.Columns.Add(colSituacao)

    End Sub

    ''' <summary>
    ''' Builds the group list used by the combo column and by Grupo. The placeholder row goes first
    ''' with a null id, so an account with no group maps to it, and picking it in the grid yields a
    ''' null id.
    ''' </summary>
    Private Function ObterGruposDRE() As DataTable

        Dim dt As New DataTable()

        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nome_grupo", GetType(String))

        dt.Rows.Add(DBNull.Value, "-- Não definido --")

        Using conn As SqlConnection = Conexao.Abrir()
            conn.Open()

            ' Only this client's active groups are read; an account whose saved group is inactive
            ' finds no matching row here when names are resolved.
            Using cmd As New SqlCommand("SELECT id, nome_grupo FROM dbo.tb_dre_grupos WHERE cliente_id = @cliente_id   AND ativo = 1 ORDER BY ordem, nome_grupo;", conn)

                cmd.Parameters.Add("@cliente_id",
                               SqlDbType.Int).Value = _clienteId

                Using dr As SqlDataReader = cmd.ExecuteReader()

                    While dr.Read()

                        dt.Rows.Add(
                        Convert.ToInt32(dr("id")),
                        dr("nome_grupo").ToString()
                    )

                    End While

                End Using

            End Using

        End Using

        Return dt

    End Function

    ''' <summary>The row of _grupos whose campo equals valor, or Nothing.</summary>
    Private Function Grupo(campo As String, valor As Object) As DataRow
        ' Object.Equals compares boxed values by value, and DBNull.Value equals itself, so a null
        ' dre_grupo_id matches the placeholder row; names match only when they are exactly equal,
        ' case included.
        Return _grupos.Rows.Cast(Of DataRow)().FirstOrDefault(Function(g) Equals(g(campo), valor))
    End Function

    Private Sub CarregarContas()

        ' Set for the whole load and cleared in Finally, even when the query fails.
        _carregando = True

        Try

            Dim dt As New DataTable()

            Using conn As SqlConnection = Conexao.Abrir()
                conn.Open()

                ' An account is 'SUPERIOR' when it has at least one active child for the same
                ' client; otherwise it is 'ANALÍTICA' with recebe_lancamento 1. The LEFT JOIN
                ' keeps accounts with no configuration: for them ordem defaults to 0, both flags
                ' default to 1, and situacao is ORGANIZADORA for a superior account or PENDENTE
                ' for an analytic one. Any account with a configuration row is CONFIGURADA,
                ' superior ones included.
                Using cmd As New SqlCommand("SELECT     pc.id AS plano_conta_id,     cfg.id AS configuracao_id,     pc.classificacao,     pc.nome_conta,     CAST(CASE WHEN EXISTS         (SELECT 1 FROM dbo.tb_plano_contas filho          WHERE filho.cliente_id = pc.cliente_id            AND filho.conta_pai_id = pc.id AND filho.ativa = 1)         THEN 0 ELSE 1 END AS BIT) AS recebe_lancamento,     CASE WHEN EXISTS         (SELECT 1 FROM dbo.tb_plano_contas filho          WHERE filho.cliente_id = pc.cliente_id            AND filho.conta_pai_id = pc.id AND filho.ativa = 1)         THEN 'SUPERIOR' ELSE 'ANALÍTICA' END AS tipo_conta,     cfg.dre_grupo_id,     ISNULL(cfg.ordem, 0) AS ordem,     CAST(ISNULL(cfg.exibir_detalhe, 1) AS BIT)         AS exibir_detalhe,     CAST(ISNULL(cfg.ativo, 1) AS BIT)         AS configuracao_ativa,     CASE         WHEN cfg.id IS NULL AND EXISTS             (SELECT 1 FROM dbo.tb_plano_contas filho              WHERE filho.cliente_id = pc.cliente_id                AND filho.conta_pai_id = pc.id AND filho.ativa = 1)             THEN 'ORGANIZADORA'         WHEN cfg.id IS NULL THEN 'PENDENTE'         ELSE 'CONFIGURADA'     END AS situacao FROM dbo.tb_plano_contas pc LEFT JOIN dbo.tb_dre_configuracao_contas cfg     ON cfg.cliente_id = pc.cliente_id    AND cfg.plano_conta_id = pc.id WHERE pc.cliente_id = @cliente_id   AND pc.ativa = 1 ORDER BY pc.classificacao, pc.nome_conta;", conn)

                    cmd.Parameters.Add("@cliente_id",
                                       SqlDbType.Int).Value = _clienteId

                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using

                End Using

            End Using

            ' Adds the column that the combo binds to. Each account's dre_grupo_id is turned into
            ' its group name through _grupos, so a null id shows the placeholder text.
            dt.Columns.Add("nome_grupo_dre", GetType(String))
            For Each conta As DataRow In dt.Rows
                conta("nome_grupo_dre") = Grupo("id", conta("dre_grupo_id"))?("nome_grupo")
            Next

            ' Rebinding replaces every grid row, so edits not yet saved are lost on each reload.
            dgvContasDRE.DataSource = dt

            ' Runs after binding, because the styles are set on the grid rows that binding has
            ' just created.
            ColorirSituacoes()

        Catch ex As Exception

            MessageBox.Show("Não foi possível carregar as contas da DRE." & Environment.NewLine & Environment.NewLine & ex.Message, "Configuração da DRE", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Finally

            _carregando = False

        End Try

    End Sub

    ''' <summary>
    ''' Styles each row by situacao: pale yellow for PENDENTE, grey with darker grey text for
    ''' ORGANIZADORA, and white for the rest.
    ''' </summary>
    Private Sub ColorirSituacoes()

        For Each row As DataGridViewRow In dgvContasDRE.Rows

            Dim situacao As String =
            Convert.ToString(row.Cells("colSituacao").Value)

            If situacao = "PENDENTE" Then
                row.DefaultCellStyle.BackColor =
                Color.FromArgb(255, 248, 220)

            ElseIf situacao = "ORGANIZADORA" Then
                row.DefaultCellStyle.BackColor =
                Color.FromArgb(235, 238, 241)
                row.DefaultCellStyle.ForeColor =
                Color.FromArgb(95, 105, 115)

            Else
                row.DefaultCellStyle.BackColor =
                Color.White

            End If

        Next

    End Sub

    Private Sub btnSalvar_Click(sender As Object,
                            e As EventArgs) _
                            Handles btnSalvar.Click

        ' Commits a cell still being edited, so the loop below reads its latest value.
        dgvContasDRE.EndEdit()

        Dim salvas As Integer = 0
        Dim pendentes As Integer = 0

        Try

            ' All upserts share one transaction. An exception on any row rolls back every row
            ' written before it, and the outer Catch then shows the message without reloading the
            ' grid.
            Using conn As SqlConnection = Conexao.Abrir()
                conn.Open()

                Using transacao As SqlTransaction =
                conn.BeginTransaction()

                    Try

                        ' Every row with a group is written, changed or not, so salvas counts all
                        ' configured rows in the grid rather than only the edited ones.
                        For Each row As DataGridViewRow In dgvContasDRE.Rows

                            If row.IsNewRow Then
                                Continue For
                            End If

                            ' A name that is not an active group keeps the id already saved.
                            Dim grupoValor As Object =
                            If(Grupo("nome_grupo", row.Cells("colGrupoDRE").Value)?("id"),
                               DirectCast(row.DataBoundItem, DataRowView)("dre_grupo_id"))

                            ' Reached when the placeholder is picked (its id is DBNull), or when
                            ' no name matches and the account had no saved group. The row is
                            ' skipped, so picking the placeholder leaves an existing stored
                            ' configuration as it is.
                            If grupoValor Is Nothing OrElse
                           grupoValor Is DBNull.Value Then

                                ' Only analytic accounts count as pending; superior accounts
                                ' without a group are skipped without being counted.
                                If Convert.ToBoolean(row.Cells(
                                    "colRecebeLancamento").Value) Then
                                    pendentes += 1
                                End If

                                Continue For
                            End If

                            Dim planoContaId As Integer =
                            Convert.ToInt32(
                                row.Cells("colPlanoContaId").Value
                            )

                            Dim grupoId As Integer =
                            Convert.ToInt32(grupoValor)

                            Dim ordem As Integer = 0

                            ' TryParse leaves ordem at 0 when the cell does not hold a whole
                            ' number, so 'abc' or '1.5' is saved as 0.
                            Integer.TryParse(
                            Convert.ToString(
                                row.Cells("colOrdem").Value
                            ),
                            ordem
                        )

                            ' A null cell counts as True, matching the defaults the load query
                            ' gives an unconfigured account.
                            Dim exibirDetalhe As Boolean =
                            ObterBooleano(
                                row.Cells("colExibirDetalhe").Value,
                                True
                            )

                            Dim ativo As Boolean =
                            ObterBooleano(
                                row.Cells("colAtivo").Value,
                                True
                            )

                            SalvarConta(
                                conn,
                                transacao,
                                planoContaId,
                                grupoId,
                                ordem,
                                exibirDetalhe,
                                ativo
                            )

                            salvas += 1

                        Next

                        transacao.Commit()

                    Catch

                        ' Throw passes the error on to the outer Catch after the rollback, so the
                        ' user sees the message.
                        transacao.Rollback()
                        Throw

                    End Try

                End Using

            End Using

            ' Reloading refreshes situacao and configuracao_id for the rows just written.
            CarregarContas()

            MessageBox.Show(salvas.ToString() &
                        " conta(s) configurada(s)." &
                        Environment.NewLine &
                        pendentes.ToString() &
                        " conta(s) permanecem pendentes.",
                        "Configuração salva",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)

        Catch ex As Exception

            MessageBox.Show("Não foi possível salvar a configuração." &
                        Environment.NewLine &
                        Environment.NewLine &
                        ex.Message,
                        "Configuração da DRE",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)

        End Try

    End Sub

    Private Sub SalvarConta(conn As SqlConnection,
                        transacao As SqlTransaction,
                        planoContaId As Integer,
                        grupoId As Integer,
                        ordem As Integer,
                        exibirDetalhe As Boolean,
                        ativo As Boolean)

        Using cmd As New SqlCommand("UPDATE dbo.tb_dre_configuracao_contas SET dre_grupo_id = @dre_grupo_id,     ordem = @ordem,     exibir_detalhe = @exibir_detalhe,     ativo = @ativo WHERE cliente_id = @cliente_id   AND plano_conta_id = @plano_conta_id; IF @@ROWCOUNT = 0 BEGIN     INSERT INTO dbo.tb_dre_configuracao_contas     (         cliente_id,         plano_conta_id,         dre_grupo_id,         ordem,         exibir_detalhe,         ativo     )     VALUES     (         @cliente_id,         @plano_conta_id,         @dre_grupo_id,         @ordem,         @exibir_detalhe,         @ativo     ); END;", conn, transacao)

            cmd.Parameters.Add("@cliente_id",
                           SqlDbType.Int).Value = _clienteId

            cmd.Parameters.Add("@plano_conta_id",
                           SqlDbType.Int).Value = planoContaId

            cmd.Parameters.Add("@dre_grupo_id",
                           SqlDbType.Int).Value = grupoId

            cmd.Parameters.Add("@ordem",
                           SqlDbType.Int).Value = ordem

            cmd.Parameters.Add("@exibir_detalhe",
                           SqlDbType.Bit).Value = exibirDetalhe

            cmd.Parameters.Add("@ativo",
                           SqlDbType.Bit).Value = ativo

            cmd.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Returns valorPadrao for Nothing or DBNull; any other value goes through Convert.ToBoolean,
    ''' which throws for text other than True or False.
    ''' </summary>
    Private Function ObterBooleano(valor As Object,
                               valorPadrao As Boolean) _
                               As Boolean

        If valor Is Nothing OrElse
       valor Is DBNull.Value Then
            Return valorPadrao
        End If

        Return Convert.ToBoolean(valor)

    End Function

    Private Sub dgvContasDRE_CurrentCellDirtyStateChanged(sender As Object,
                                                      e As EventArgs) Handles dgvContasDRE.CurrentCellDirtyStateChanged
        ' Commits checkbox and combo edits immediately rather than when the cell loses focus, so
        ' the value reaches the bound DataTable right after it is picked.
        If dgvContasDRE.IsCurrentCellDirty Then
            dgvContasDRE.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Private Sub dgvContasDRE_DataError(sender As Object,
                                   e As DataGridViewDataErrorEventArgs) _
                                   Handles dgvContasDRE.DataError
        ' Stops the grid from throwing for a value it cannot show or convert, such as a combo
        ' value missing from its items list; the error is swallowed with no message.
        e.ThrowException = False
    End Sub

    Private Sub btnFechar_Click(sender As Object, e As EventArgs) Handles btnFechar.Click
        Close()
    End Sub

    Private Sub btnClassificarAutomaticamente_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClassificarAutomaticamente.Click

        Dim resposta As DialogResult =
        MessageBox.Show(
            "O sistema classificará automaticamente as contas ainda pendentes de acordo com a estrutura do plano de contas." &
            Environment.NewLine &
            Environment.NewLine &
            "As configurações já salvas não serão alteradas." &
            Environment.NewLine &
            Environment.NewLine &
            "Deseja continuar?",
            "Classificação automática da DRE",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question
        )

        ' Any answer other than Yes, including closing the box, cancels the action.
        If resposta <> DialogResult.Yes Then
            Return
        End If

        Try

            Dim classificadas As Integer = 0

            Using conn As SqlConnection = Conexao.Abrir()
                conn.Open()

                Using cmd As New SqlCommand("INSERT INTO dbo.tb_dre_configuracao_contas (     cliente_id,     plano_conta_id,     dre_grupo_id,     ordem,     exibir_detalhe,     ativo ) SELECT     pc.cliente_id,     pc.id,     grupo.id,     ROW_NUMBER() OVER     (         PARTITION BY grupo.id         ORDER BY pc.classificacao, pc.nome_conta     ) * 10,     1,     1 FROM dbo.tb_plano_contas pc CROSS APPLY (     SELECT CASE         WHEN pc.classificacao LIKE '3.1.1%'             THEN 'Receita Bruta'         WHEN pc.classificacao LIKE '3.1.2%'             THEN 'Deduções da Receita'         WHEN pc.classificacao LIKE '3.1.3%'           OR pc.classificacao LIKE '3.1.4%'           OR pc.classificacao LIKE '3.1.5%'           OR pc.classificacao LIKE '3.1.6%'           OR pc.classificacao LIKE '3.1.7%'             THEN 'Custos das Vendas - CMV'         WHEN pc.classificacao LIKE '3.2.1%'             THEN 'Despesas Operacionais'         WHEN pc.classificacao LIKE '3.2.2%'             THEN 'Resultado Financeiro'         WHEN pc.classificacao LIKE '3.2.3%'             THEN 'Despesas Operacionais'         WHEN pc.classificacao LIKE '3.2.4%'           OR pc.classificacao LIKE '3.2.5%'             THEN 'Outras Receitas Operacionais'         WHEN pc.classificacao LIKE '3.3%'             THEN 'Resultado Não Operacional'         ELSE NULL     END AS nome_grupo ) classificacao_dre INNER JOIN dbo.tb_dre_grupos grupo     ON grupo.cliente_id = pc.cliente_id    AND grupo.nome_grupo = classificacao_dre.nome_grupo    AND grupo.ativo = 1 WHERE pc.cliente_id = @cliente_id   AND pc.ativa = 1   AND NOT EXISTS       (SELECT 1 FROM dbo.tb_plano_contas filho        WHERE filho.cliente_id = pc.cliente_id          AND filho.conta_pai_id = pc.id AND filho.ativa = 1)   AND classificacao_dre.nome_grupo IS NOT NULL   AND NOT EXISTS (     SELECT 1     FROM dbo.tb_dre_configuracao_contas existente     WHERE existente.cliente_id = pc.cliente_id       AND existente.plano_conta_id = pc.id );", conn)

                    cmd.Parameters.Add("@cliente_id",
                                   SqlDbType.Int).Value = _clienteId

                    ' ExecuteNonQuery returns the number of rows inserted, which is the count
                    ' shown below.
                    classificadas = cmd.ExecuteNonQuery()

                End Using

            End Using

            ' Reloads so the new rows show as CONFIGURADA; any unsaved edits in the grid are
            ' discarded.
            CarregarContas()

            MessageBox.Show(
            classificadas.ToString() &
            " conta(s) foram classificadas automaticamente." &
            Environment.NewLine &
            Environment.NewLine &
            "As contas não reconhecidas continuam como PENDENTE para que você possa revisá-las.",
            "Classificação concluída",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information
        )

        Catch ex As Exception

            MessageBox.Show("Não foi possível realizar a classificação automática." & Environment.NewLine & Environment.NewLine & ex.Message, "Configuração da DRE", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

End Class
