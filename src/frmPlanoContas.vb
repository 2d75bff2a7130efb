Imports Microsoft.Data.SqlClient

''' <summary>
''' The client's chart of accounts: lists, adds, edits and deactivates accounts, and applies the
''' model chart shipped in Modelos\PlanoContasModelo.csv. Built in code in the colours of
''' frmCentralCliente.
''' </summary>
Public Class frmPlanoContas
    Inherits Form

    ''' <summary>
    ''' Same RGB values as the other screens built in code.
    ''' </summary>
    Private Shared ReadOnly CorAzul As Color = Color.FromArgb(31, 93, 163)
    Private Shared ReadOnly CorAzulEscuro As Color = Color.FromArgb(20, 42, 67)
    Private Shared ReadOnly CorFundo As Color = Color.FromArgb(244, 247, 250)

    ''' <summary>
    ''' The DRE groups whose names frmConfigurarDRE's automatic suggestion looks up, in the order of
    ''' the statement, with whether each adds to the result (the receitas) or subtracts from it.
    ''' </summary>
    Private Shared ReadOnly GruposDre As (Nome As String, Soma As Boolean)() = {
        ("Receita Bruta", True), ("Deduções da Receita", False), ("Custos das Vendas - CMV", False),
        ("Despesas Operacionais", False), ("Resultado Financeiro", False),
        ("Outras Receitas Operacionais", True), ("Resultado Não Operacional", False)}

    ''' <summary>
    ''' Links every account of the client to its superior account: the one whose classificação,
    ''' followed by a dot, begins its own, the longest such (3.2.1 rather than 3.2 for 3.2.1.01). It
    ''' runs after every change, so accounts added before their superior are linked too.
    ''' </summary>
    Private Const SqlVincularSuperiores As String = "
        UPDATE tb_plano_contas
        SET conta_pai_id =
        (
            SELECT TOP 1 pai.id
            FROM tb_plano_contas pai
            WHERE pai.cliente_id = tb_plano_contas.cliente_id
              AND tb_plano_contas.classificacao LIKE pai.classificacao + '.%'
            ORDER BY pai.classificacao DESC
        )
        WHERE cliente_id = @cliente_id"

    ''' <summary>Set it before the form loads; any value above zero locks the client choice.</summary>
    Public Property ClienteIdPreSelecionado As Integer

    ''' <summary>Zero means no account is loaded, so Salvar inserts a new one.</summary>
    Private idContaSelecionada As Integer = 0

    ''' <summary>
    ''' DropDownList lets only listed clients be chosen; once CarregarClientes binds it, the items
    ''' are DataRowViews of the active clients.
    ''' </summary>
    Friend ReadOnly cboCliente As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 340, .Margin = New Padding(0, 4, 0, 0)}
    ''' <summary>
    ''' Lists every account of the chosen client, with a hidden id column holding the key that edits
    ''' use.
    ''' </summary>
    Friend ReadOnly dgvContas As New DataGridView()
    Friend ReadOnly txtClassificacao As New TextBox With {.Width = 120}
    Friend ReadOnly txtNome As New TextBox With {.Width = 300}
    Friend ReadOnly txtCodigoOriginal As New TextBox With {.Width = 120}
    Friend ReadOnly btnSalvar As New Button()
    Friend ReadOnly btnNova As New Button()
    Friend ReadOnly btnDesativar As New Button()
    Friend ReadOnly btnUtilizarModelo As New Button()

    Public Sub New()
        MontarTela()
    End Sub

    ''' <summary>
    ''' Docking runs from the last added control back: topo takes the top, edicao the 112-pixel
    ''' bottom strip, and conteudo with the grid fills the space between.
    ''' </summary>
    Private Sub MontarTela()
        Text = "Plano de contas"
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(1000, 640)
        MinimumSize = New Size(900, 480)
        BackColor = CorFundo
        Font = New Font("Segoe UI", 10)

        Dim topo As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .Height = 62,
            .BackColor = CorAzulEscuro,
            .ForeColor = Color.White,
            .Padding = New Padding(20, 14, 20, 0)
        }
        topo.Controls.Add(New Label With {.Text = "Plano de contas", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 16, FontStyle.Bold), .Margin = New Padding(0, 0, 40, 0)})
        topo.Controls.Add(New Label With {.Text = "Cliente:", .AutoSize = True, .Margin = New Padding(0, 7, 6, 0)})
        topo.Controls.Add(cboCliente)
        ' SelectionChangeCommitted is used so that binding the combo and setting SelectedValue in
        ' code neither clear the fields nor reload the accounts.
        AddHandler cboCliente.SelectionChangeCommitted, AddressOf cboCliente_SelectionChangeCommitted

        dgvContas.Dock = DockStyle.Fill
        dgvContas.BackgroundColor = Color.White
        dgvContas.ReadOnly = True
        dgvContas.AllowUserToAddRows = False
        dgvContas.AllowUserToDeleteRows = False
        dgvContas.MultiSelect = False
        dgvContas.RowHeadersVisible = False
        dgvContas.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvContas.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' A double-click on a row is the only way to load an account into the fields and so set
        ' idContaSelecionada.
        AddHandler dgvContas.CellDoubleClick, AddressOf dgvContas_CellDoubleClick

        Dim conteudo As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(20, 16, 20, 8)}
        conteudo.Controls.Add(dgvContas)

        ' Two rows: the fields of the account, then the actions (the flow break after the last
        ' field starts the second row).
        Dim edicao As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .Height = 112,
            .BackColor = Color.White,
            .Padding = New Padding(20, 12, 20, 0)
        }
        ' Each pair is a caption and its box; the 18-pixel right margin spaces one field from the
        ' next caption.
        For Each campo In {("Classificação:", txtClassificacao), ("Nome:", txtNome), ("Código original:", txtCodigoOriginal)}
            edicao.Controls.Add(New Label With {.Text = campo.Item1, .AutoSize = True, .Margin = New Padding(0, 4, 4, 0)})
            campo.Item2.Margin = New Padding(0, 0, 18, 0)
            edicao.Controls.Add(campo.Item2)
        Next
        edicao.SetFlowBreak(txtCodigoOriginal, True)

        ConfigurarBotao(btnSalvar, "Salvar conta", CorAzul, AddressOf btnSalvar_Click)
        ConfigurarBotao(btnNova, "Nova conta", Color.FromArgb(80, 105, 125), AddressOf btnNova_Click)
        ConfigurarBotao(btnDesativar, "Desativar conta", Color.FromArgb(190, 94, 94), AddressOf btnDesativar_Click)
        ConfigurarBotao(btnUtilizarModelo, "Utilizar modelo", Color.FromArgb(209, 132, 52), AddressOf btnUtilizarModelo_Click)
        ' Coming after the flow break, the four buttons form the second row, and ConfigurarBotao's
        ' 14-pixel top margin separates them from the fields.
        edicao.Controls.AddRange({btnSalvar, btnNova, btnDesativar, btnUtilizarModelo})

        Controls.Add(conteudo)
        Controls.Add(edicao)
        Controls.Add(topo)
    End Sub

    ''' <summary>
    ''' This form's own sizes, 160 by 38, leave room for four buttons in a row.
    ''' </summary>
    Private Sub ConfigurarBotao(botao As Button, texto As String, cor As Color, acao As EventHandler)
        botao.Text = texto
        botao.Width = 160
        botao.Height = 38
        botao.Margin = New Padding(0, 14, 10, 0)
        botao.FlatStyle = FlatStyle.Flat
        botao.BackColor = cor
        botao.ForeColor = Color.White
        botao.Font = New Font("Segoe UI Semibold", 9.5, FontStyle.Bold)
        botao.Cursor = Cursors.Hand
        botao.FlatAppearance.BorderSize = 0
        AddHandler botao.Click, acao
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Clients are loaded first so that SelectedValue below can find the preselected id among
        ' them.
        CarregarClientes()

        If ClienteIdPreSelecionado > 0 Then
            ' SelectionChangeCommitted fires only on user changes, so the accounts are loaded here.
            cboCliente.SelectedValue = ClienteIdPreSelecionado
            ' Disabled, the combo cannot be changed, so saves and the model apply to the
            ' preselected client; if that id is not among the active clients nothing gets
            ' selected, ClienteSelecionado returns zero and the grid stays empty.
            cboCliente.Enabled = False
            CarregarContas()
        End If
    End Sub

    ''' <summary>
    ''' DataSource is set before DisplayMember and ValueMember, so during binding SelectedValue
    ''' briefly holds the DataRowView itself, which ClienteSelecionado treats as no client.
    ''' </summary>
    Private Sub CarregarClientes()
        Try
            Dim dt As New DataTable()

            Using conn = Conexao.Abrir()
                Using da As New SqlDataAdapter("SELECT id, razao_social FROM tb_clientes WHERE ativo = 1 ORDER BY razao_social", conn)
                    da.Fill(dt)
                End Using
            End Using

            cboCliente.DataSource = dt
            cboCliente.DisplayMember = "razao_social"
            cboCliente.ValueMember = "id"
            ' Binding selects the first client; -1 clears it, so nothing loads until a client is
            ' chosen or preselected.
            cboCliente.SelectedIndex = -1
        Catch ex As Exception
            MessageBox.Show("Erro ao carregar clientes: " & ex.Message, "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>The chosen client's id, or zero while none is chosen (or the combo is still binding).</summary>
    Private Function ClienteSelecionado() As Integer
        ' Example: with the client of id 7 chosen, SelectedValue is the boxed 7 and the result is
        ' 7.
        If cboCliente.SelectedIndex = -1 OrElse TypeOf cboCliente.SelectedValue Is DataRowView Then Return 0
        Return CInt(cboCliente.SelectedValue)
    End Function

    ''' <summary>
    ''' The fields are cleared first so that an account loaded for the previous client is not
    ''' updated by its id while another client is selected.
    ''' </summary>
    Private Sub cboCliente_SelectionChangeCommitted(sender As Object, e As EventArgs)
        LimparCampos()
        CarregarContas()
    End Sub

    ''' <summary>
    ''' The grid is emptied first, so no client or a failed query leaves it blank; inactive accounts
    ''' are listed too, with 'Não' under Ativa.
    ''' </summary>
    Private Sub CarregarContas()
        dgvContas.DataSource = Nothing
        If ClienteSelecionado() = 0 Then Exit Sub

        Try
            Using conn = Conexao.Abrir()
                ' [Conta superior] is NULL for accounts without a superior, since the LEFT JOIN
                ' gives NULL columns and concatenating with NULL stays NULL.
                Dim sql As String = "
                SELECT
                    c.id,
                    c.classificacao AS [Classificação],
                    c.nome_conta AS [Nome],
                    c.codigo_original AS [Código original],
                    pai.classificacao + ' - ' + pai.nome_conta AS [Conta superior],
                    CASE WHEN c.ativa = 1 THEN 'Sim' ELSE 'Não' END AS [Ativa]
                FROM tb_plano_contas c
                LEFT JOIN tb_plano_contas pai ON pai.id = c.conta_pai_id
                WHERE c.cliente_id = @cliente_id
                ORDER BY c.classificacao
            "

                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@cliente_id", ClienteSelecionado())

                    Dim dt As New DataTable()
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using

                    ' The double-click handler reads the cells by these aliases and the hidden id.
                    dgvContas.DataSource = dt
                    dgvContas.Columns("id").Visible = False
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Erro ao carregar o plano de contas: " & ex.Message, "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resetting idContaSelecionada to zero is what makes the next Salvar insert rather than
    ''' update.
    ''' </summary>
    Private Sub LimparCampos()
        idContaSelecionada = 0
        txtClassificacao.Clear()
        txtNome.Clear()
        txtCodigoOriginal.Clear()
    End Sub

    Private Sub btnNova_Click(sender As Object, e As EventArgs)
        ' Leaves the form ready for an insert, with the cursor on the first field.
        LimparCampos()
        txtClassificacao.Focus()
    End Sub

    Private Sub dgvContas_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' A RowIndex of -1 is the header row, which holds no account.
        If e.RowIndex < 0 Then Exit Sub

        Dim linha As DataGridViewRow = dgvContas.Rows(e.RowIndex)
        idContaSelecionada = Convert.ToInt32(linha.Cells("id").Value)
        txtClassificacao.Text = linha.Cells("Classificação").Value.ToString()
        txtNome.Text = linha.Cells("Nome").Value.ToString()
        ' A NULL código original arrives as DBNull, whose ToString is empty, so the box is simply
        ' cleared.
        txtCodigoOriginal.Text = linha.Cells("Código original").Value.ToString()
    End Sub

    ''' <summary>
    ''' Validates, then sends the insert or update together with SqlVincularSuperiores as one batch,
    ''' so the superior links are recomputed for the whole client after every save.
    ''' </summary>
    Private Sub btnSalvar_Click(sender As Object, e As EventArgs)
        If ClienteSelecionado() = 0 Then
            MessageBox.Show("Selecione o cliente.", "Validação", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Only the código original is optional; it is saved as NULL when empty.
        If String.IsNullOrWhiteSpace(txtClassificacao.Text) OrElse String.IsNullOrWhiteSpace(txtNome.Text) Then
            MessageBox.Show("Informe a classificação e o nome da conta.", "Validação", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Example: after a double-click on account 15 the UPDATE runs for id 15; after Nova conta
        ' or a fresh start the id is 0 and a new row is inserted for the selected client.
        Dim sql As String = If(idContaSelecionada > 0,
            "UPDATE tb_plano_contas SET classificacao = @classificacao, nome_conta = @nome_conta, codigo_original = @codigo_original WHERE id = @id;",
            "INSERT INTO tb_plano_contas (cliente_id, classificacao, nome_conta, codigo_original) VALUES (@cliente_id, @classificacao, @nome_conta, @codigo_original);")

        Try
            Using conn = Conexao.Abrir()
                Using cmd As New SqlCommand(sql & SqlVincularSuperiores, conn)
                    ' All parameters go on the one command whichever statement was chosen: the
                    ' INSERT does not use @id, and the appended link update needs @cliente_id in
                    ' both cases. The UPDATE leaves cliente_id and ativa as they are.
                    cmd.Parameters.AddWithValue("@id", idContaSelecionada)
                    cmd.Parameters.AddWithValue("@cliente_id", ClienteSelecionado())
                    cmd.Parameters.AddWithValue("@classificacao", txtClassificacao.Text.Trim())
                    cmd.Parameters.AddWithValue("@nome_conta", txtNome.Text.Trim())
                    ' Blank or space-only text is saved as NULL; otherwise the trimmed text is
                    ' saved.
                    cmd.Parameters.AddWithValue("@codigo_original", If(txtCodigoOriginal.Text.Trim() = "", CObj(DBNull.Value), txtCodigoOriginal.Text.Trim()))

                    conn.Open()
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            ' The message reads idContaSelecionada before LimparCampos resets it, so it can still
            ' tell an update from an insert.
            MessageBox.Show(If(idContaSelecionada > 0, "Conta atualizada com sucesso.", "Conta cadastrada com sucesso."), "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Information)
            CarregarContas()
            LimparCampos()
        Catch ex As Exception
            ' A classificação the client already has breaks UQ_plano_contas_classificacao and ends here.
            MessageBox.Show("Erro ao salvar conta: " & ex.Message, "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Needs an account loaded by double-click; the confirmation comes before any database call.
    ''' </summary>
    Private Sub btnDesativar_Click(sender As Object, e As EventArgs)
        If idContaSelecionada = 0 Then
            MessageBox.Show("Selecione uma conta na lista para desativar.", "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        If MessageBox.Show("Deseja realmente desativar esta conta?", "Confirmação", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        Try
            ' Accounts are never deleted, because classified entries point to them.
            Using conn = Conexao.Abrir()
                ' The row stays and is listed again with 'Não'; saving it afterwards does not
                ' reactivate it, since the UPDATE in Salvar does not set ativa.
                Using cmd As New SqlCommand("UPDATE tb_plano_contas SET ativa = 0 WHERE id = @id", conn)
                    cmd.Parameters.AddWithValue("@id", idContaSelecionada)
                    conn.Open()
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            MessageBox.Show("Conta desativada com sucesso.", "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Information)
            CarregarContas()
            LimparCampos()
        Catch ex As Exception
            MessageBox.Show("Erro ao desativar conta: " & ex.Message, "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the model chart (lines "classificação;nome" after a header) into the client, skipping
    ''' the classificações it already has, links the superior accounts, and creates the DRE groups
    ''' the client lacks, with ordem 10, 20 ... in the order of GruposDre.
    ''' </summary>
    Private Sub btnUtilizarModelo_Click(sender As Object, e As EventArgs)
        Dim clienteId = ClienteSelecionado()
        If clienteId = 0 Then
            MessageBox.Show("Selecione o cliente.", "Validação", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            ' The model sits in a Modelos folder next to the assembly file, whatever the working
            ' directory.
            Dim arquivo = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(frmPlanoContas).Assembly.Location), "Modelos", "PlanoContasModelo.csv")
            ' Sums the rows actually inserted, so classificações skipped as existing are not
            ' counted.
            Dim incluidas = 0

            Using conn = Conexao.Abrir()
                ' One connection, opened here, serves every insert and the final link update.
                conn.Open()

                ' Skip(1) drops the header and blank lines are ignored. A line without a ';'
                ' throws on partes(1); the Catch shows the error, and accounts inserted before it
                ' remain, as the commands run without a transaction.
                For Each linha In IO.File.ReadAllLines(arquivo).Skip(1).Where(Function(l) l.Trim() <> "")
                    Dim partes = linha.Split(";"c)
                    ' NOT EXISTS makes applying the model again harmless: a classificação the
                    ' client already has keeps its own name.
                    Using cmd As New SqlCommand("INSERT INTO tb_plano_contas (cliente_id, classificacao, nome_conta) SELECT @cliente_id, @classificacao, @nome_conta WHERE NOT EXISTS (SELECT 1 FROM tb_plano_contas WHERE cliente_id = @cliente_id AND classificacao = @classificacao)", conn)
                        cmd.Parameters.AddWithValue("@cliente_id", clienteId)
                        cmd.Parameters.AddWithValue("@classificacao", partes(0).Trim())
                        cmd.Parameters.AddWithValue("@nome_conta", partes(1).Trim())
                        ' ExecuteNonQuery returns 1 for an inserted row and 0 when NOT EXISTS
                        ' skipped it; a 50-line model over a client that already has 12 of its
                        ' classificações gives 38.
                        incluidas += cmd.ExecuteNonQuery()
                    End Using
                Next

                ' ordem is (i + 1) × 10, so Receita Bruta gets 10 and the seventh group 70; a
                ' group whose name the client already has keeps its ordem and soma.
                For i = 0 To GruposDre.Length - 1
                    Using cmd As New SqlCommand("INSERT INTO tb_dre_grupos (cliente_id, nome_grupo, ordem, soma_no_resultado, ativo) SELECT @cliente_id, @nome_grupo, @ordem, @soma, 1 WHERE NOT EXISTS (SELECT 1 FROM tb_dre_grupos WHERE cliente_id = @cliente_id AND nome_grupo = @nome_grupo)", conn)
                        cmd.Parameters.AddWithValue("@cliente_id", clienteId)
                        cmd.Parameters.AddWithValue("@nome_grupo", GruposDre(i).Nome)
                        cmd.Parameters.AddWithValue("@ordem", (i + 1) * 10)
                        cmd.Parameters.AddWithValue("@soma", GruposDre(i).Soma)
                        cmd.ExecuteNonQuery()
                    End Using
                Next

                ' Linking runs once after all inserts, so every model account already exists when
                ' its superior is looked up; inactive accounts can be superiors too, as the update
                ' does not filter on ativa.
                Using cmd As New SqlCommand(SqlVincularSuperiores, conn)
                    cmd.Parameters.AddWithValue("@cliente_id", clienteId)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            ' The count covers accounts only; the DRE groups created are not reported.
            MessageBox.Show("Modelo aplicado: " & incluidas & " conta(s) incluída(s).", "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Information)
            CarregarContas()
        Catch ex As Exception
            ' On failure the grid is not reloaded, so accounts inserted before the error show only
            ' on the next load.
            MessageBox.Show("Erro ao aplicar o modelo: " & ex.Message, "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
