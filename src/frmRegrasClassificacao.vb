Imports Microsoft.Data.SqlClient

''' <summary>
''' Rules of automatic classification: each distinct value of an import's column marked "Usar
''' Classificação" is related to an analytic account of the client, and dbo.sp_classificar_planilha
''' applies the saved rules. Built in code in the colours of frmCentralCliente.
''' </summary>
Public Class frmRegrasClassificacao
    Inherits Form

    Private Shared ReadOnly CorAzul As Color = Color.FromArgb(31, 93, 163)
    Private Shared ReadOnly CorFundo As Color = Color.FromArgb(244, 247, 250)
    Private Shared ReadOnly CorTexto As Color = Color.FromArgb(34, 52, 70)

    Friend WithEvents cboCliente As New ComboBox()
    Friend WithEvents cboPlanilha As New ComboBox()
    Friend WithEvents cboColuna As New ComboBox()
    Friend WithEvents btnSalvar As New Button()
    Friend ReadOnly lblMensagem As New Label()
    Friend ReadOnly dgvValores As New DataGridView()
    Private ReadOnly colConta As New DataGridViewComboBoxColumn()

    ''' <summary>The client's analytic accounts by the text the account column shows.</summary>
    Private ReadOnly contas As New Dictionary(Of String, Integer)

    ''' <summary>Read in Load, since the callers set it after the constructor. Above zero it locks the client.</summary>
    Public Property ClienteIdPreSelecionado As Integer

    ''' <summary>Read in Load like ClienteIdPreSelecionado. Above zero that import comes selected.</summary>
    Public Property PlanilhaIdPreSelecionada As Integer

    Public Sub New()
        MontarTela()
    End Sub

    Private Sub MontarTela()
        Text = "Regras de classificação"
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(960, 640)
        MinimumSize = New Size(760, 480)
        BackColor = CorFundo
        Font = New Font("Segoe UI", 10)

        Dim titulo As New Label With {
            .Dock = DockStyle.Top,
            .Height = 40,
            .Text = "Regras automáticas",
            .ForeColor = CorTexto,
            .Font = New Font("Segoe UI Semibold", 17, FontStyle.Bold)
        }

        Dim subtitulo As New Label With {
            .Dock = DockStyle.Top,
            .Height = 30,
            .Text = "Relacione valores recorrentes às contas analíticas.",
            .ForeColor = Color.FromArgb(105, 120, 135)
        }

        Dim filtros As New TableLayoutPanel With {.Dock = DockStyle.Top, .Height = 58, .ColumnCount = 3, .RowCount = 2}
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30))
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45))
        filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))

        Dim campos = {("Cliente", cboCliente), ("Importação", cboPlanilha), ("Coluna", cboColuna)}
        For i = 0 To 2
            filtros.Controls.Add(New Label With {.Text = campos(i).Item1, .ForeColor = CorTexto, .AutoSize = True}, i, 0)
            campos(i).Item2.Dock = DockStyle.Fill
            campos(i).Item2.DropDownStyle = ComboBoxStyle.DropDownList
            filtros.Controls.Add(campos(i).Item2, i, 1)
        Next

        lblMensagem.Dock = DockStyle.Top
        lblMensagem.Height = 34
        lblMensagem.TextAlign = ContentAlignment.MiddleLeft
        lblMensagem.ForeColor = Color.FromArgb(105, 120, 135)

        dgvValores.Dock = DockStyle.Fill
        dgvValores.AllowUserToAddRows = False
        dgvValores.AllowUserToDeleteRows = False
        dgvValores.RowHeadersVisible = False
        dgvValores.BackgroundColor = Color.White
        dgvValores.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Valor", .ReadOnly = True, .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        dgvValores.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Lançamentos", .ReadOnly = True, .Width = 110})
        ' The items are the accounts' texts, since Mono's combo cells show the value, not a
        ' DisplayMember.
        colConta.HeaderText = "Conta analítica"
        colConta.Width = 340
        colConta.FlatStyle = FlatStyle.Flat
        dgvValores.Columns.Add(colConta)

        btnSalvar.Dock = DockStyle.Bottom
        btnSalvar.Height = 46
        btnSalvar.Text = "Salvar regras"
        btnSalvar.FlatStyle = FlatStyle.Flat
        btnSalvar.BackColor = CorAzul
        btnSalvar.ForeColor = Color.White
        btnSalvar.Font = New Font("Segoe UI Semibold", 9.5, FontStyle.Bold)
        btnSalvar.Cursor = Cursors.Hand
        btnSalvar.FlatAppearance.BorderSize = 0

        Dim conteudo As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(30, 22, 30, 22)
        }
        ' Docked controls added later are laid out first: the title on top, the grid filling the rest.
        conteudo.Controls.Add(dgvValores)
        conteudo.Controls.Add(btnSalvar)
        conteudo.Controls.Add(lblMensagem)
        conteudo.Controls.Add(filtros)
        conteudo.Controls.Add(subtitulo)
        conteudo.Controls.Add(titulo)

        Controls.Add(conteudo)
    End Sub

    Private Sub frmRegrasClassificacao_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Preencher(cboCliente, Consultar("SELECT id, razao_social FROM tb_clientes WHERE ativo = 1 ORDER BY razao_social"), "razao_social", "id")
        lblMensagem.Text = "Selecione o cliente, a importação e a coluna."

        ' Setting SelectedValue in code raises no SelectionChangeCommitted, so the dependent lists
        ' are loaded here.
        If ClienteIdPreSelecionado > 0 Then
            cboCliente.SelectedValue = ClienteIdPreSelecionado
            cboCliente.Enabled = False
            CarregarPlanilhasEContas()
        End If

        If PlanilhaIdPreSelecionada > 0 Then
            cboPlanilha.SelectedValue = PlanilhaIdPreSelecionada
            CarregarColunas()
        End If
    End Sub

    ''' <summary>
    ''' Runs the query with the values given as @cliente_id, @planilha_id and @nome_coluna, in that
    ''' order. On an error it says so and returns the table as far as it was filled.
    ''' </summary>
    Private Shared Function Consultar(sql As String, ParamArray valores As Object()) As DataTable
        Dim nomes = {"@cliente_id", "@planilha_id", "@nome_coluna"}
        Dim dt As New DataTable()

        Try
            Using conn = Conexao.Abrir()
                Using cmd As New SqlCommand(sql, conn)
                    For i = 0 To valores.Length - 1
                        cmd.Parameters.AddWithValue(nomes(i), valores(i))
                    Next

                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Erro ao carregar dados: " & ex.Message)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Binds the combo with its members set first, so SelectedValue is never the whole row, and
    ''' leaves nothing selected.
    ''' </summary>
    Private Shared Sub Preencher(cbo As ComboBox, dados As DataTable, texto As String, valor As String)
        cbo.DisplayMember = texto
        cbo.ValueMember = valor
        cbo.DataSource = dados
        cbo.SelectedIndex = -1
    End Sub

    Private Shared Function Selecionado(cbo As ComboBox) As Object
        Return If(cbo.SelectedIndex = -1, Nothing, cbo.SelectedValue)
    End Function

    Private Sub cboCliente_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cboCliente.SelectionChangeCommitted
        CarregarPlanilhasEContas()
    End Sub

    Private Sub cboPlanilha_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cboPlanilha.SelectionChangeCommitted
        CarregarColunas()
    End Sub

    Private Sub cboColuna_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cboColuna.SelectionChangeCommitted
        CarregarValores()
    End Sub

    ''' <summary>
    ''' The client's imports and analytic accounts (active, with no active child, the rule of
    ''' frmClassificacaoManual). The previous client's columns and values are dropped first.
    ''' </summary>
    Private Sub CarregarPlanilhasEContas()
        cboColuna.DataSource = Nothing
        dgvValores.Rows.Clear()

        Dim clienteId = Selecionado(cboCliente)
        If clienteId Is Nothing Then Exit Sub

        Preencher(cboPlanilha, Consultar("
            SELECT
                id,
                nome_arquivo + ' | ' + CAST(total_linhas AS VARCHAR(20)) + ' linhas | ' +
                CONVERT(VARCHAR(10), data_importacao, 103) AS descricao
            FROM tb_planilhas_importadas
            WHERE cliente_id = @cliente_id
            ORDER BY data_importacao DESC
        ", clienteId), "descricao", "id")

        Dim tabela = Consultar("
            SELECT p.id, p.classificacao + ' - ' + p.nome_conta AS descricao
            FROM tb_plano_contas p
            WHERE p.cliente_id = @cliente_id
              AND p.ativa = 1
              AND NOT EXISTS (
                  SELECT 1 FROM tb_plano_contas filho
                  WHERE filho.cliente_id = p.cliente_id AND filho.conta_pai_id = p.id AND filho.ativa = 1)
            ORDER BY p.classificacao, p.codigo_original
        ", clienteId)
        contas.Clear()
        colConta.Items.Clear()
        ' A blank first item lets a value be left with no account, and so with no rule.
        colConta.Items.Add("")
        For Each conta As DataRow In tabela.Rows
            contas(conta("descricao").ToString()) = CInt(conta("id"))
            colConta.Items.Add(conta("descricao").ToString())
        Next
    End Sub

    ''' <summary>The import's columns marked "Usar Classificação" in frmConfigurarColunas.</summary>
    Private Sub CarregarColunas()
        dgvValores.Rows.Clear()

        Dim clienteId = Selecionado(cboCliente)
        Dim planilhaId = Selecionado(cboPlanilha)
        If clienteId Is Nothing OrElse planilhaId Is Nothing Then Exit Sub

        Dim colunas = Consultar("
            SELECT nome_coluna
            FROM tb_planilha_colunas_config
            WHERE cliente_id = @cliente_id
              AND planilha_id = @planilha_id
              AND usar_classificacao = 1
            ORDER BY ordem_exibicao
        ", clienteId, planilhaId)
        Preencher(cboColuna, colunas, "nome_coluna", "nome_coluna")

        lblMensagem.Text = If(colunas.Rows.Count = 0,
            "Nenhuma coluna desta importação está marcada como ""Usar Classificação"" em Configurar Colunas.",
            "Selecione a coluna.")
    End Sub

    ''' <summary>
    ''' The column's distinct values with how many entries carry each, most frequent first, and the
    ''' account of each value's saved rule.
    ''' </summary>
    Private Sub CarregarValores()
        Dim coluna = Selecionado(cboColuna)
        If coluna Is Nothing Then Exit Sub

        Dim valores = Consultar("
            SELECT c.valor_coluna, COUNT(*) AS quantidade, MAX(p.classificacao + ' - ' + p.nome_conta) AS conta
            FROM tb_planilha_campos c
            LEFT JOIN tb_regras_classificacao r
                ON r.cliente_id = @cliente_id
               AND r.planilha_id = c.planilha_id
               AND r.nome_coluna = c.nome_coluna
               AND r.valor_coluna = c.valor_coluna
            LEFT JOIN tb_plano_contas p ON p.id = r.plano_conta_id
            WHERE c.planilha_id = @planilha_id
              AND c.nome_coluna = @nome_coluna
            GROUP BY c.valor_coluna
            ORDER BY COUNT(*) DESC, c.valor_coluna
        ", Selecionado(cboCliente), Selecionado(cboPlanilha), coluna)

        dgvValores.Rows.Clear()
        For Each valor As DataRow In valores.Rows
            ' A rule whose account is no longer analytic shows blank, as the list lacks it.
            Dim conta = valor("conta").ToString()
            dgvValores.Rows.Add(valor("valor_coluna"), valor("quantidade"), If(contas.ContainsKey(conta), conta, ""))
        Next
        lblMensagem.Text = valores.Rows.Count & " valor(es) distinto(s). Escolha a conta analítica de cada valor e salve."
    End Sub

    ''' <summary>
    ''' Replaces the column's rules for the import, in one transaction, by one rule per value that
    ''' has an account.
    ''' </summary>
    Private Sub btnSalvar_Click(sender As Object, e As EventArgs) Handles btnSalvar.Click
        If dgvValores.Rows.Count = 0 Then
            MessageBox.Show("Selecione o cliente, a importação e a coluna.")
            Exit Sub
        End If

        dgvValores.EndEdit()

        Try
            Using conn = Conexao.Abrir()
                conn.Open()

                Using tr = conn.BeginTransaction()
                    Using cmd As New SqlCommand("
                        DELETE FROM tb_regras_classificacao
                        WHERE cliente_id = @cliente_id
                          AND planilha_id = @planilha_id
                          AND nome_coluna = @nome_coluna
                    ", conn, tr)
                        cmd.Parameters.AddWithValue("@cliente_id", Selecionado(cboCliente))
                        cmd.Parameters.AddWithValue("@planilha_id", Selecionado(cboPlanilha))
                        cmd.Parameters.AddWithValue("@nome_coluna", Selecionado(cboColuna))
                        cmd.ExecuteNonQuery()

                        cmd.CommandText = "
                        INSERT INTO tb_regras_classificacao(cliente_id, planilha_id, nome_coluna, valor_coluna, plano_conta_id)
                        VALUES(@cliente_id, @planilha_id, @nome_coluna, @valor_coluna, @plano_conta_id)
                    "
                        cmd.Parameters.Add("@valor_coluna", SqlDbType.NVarChar)
                        cmd.Parameters.Add("@plano_conta_id", SqlDbType.Int)

                        For Each linha As DataGridViewRow In dgvValores.Rows
                            Dim conta = CStr(linha.Cells(2).Value)
                            If String.IsNullOrEmpty(conta) Then Continue For

                            cmd.Parameters("@valor_coluna").Value = linha.Cells(0).Value
                            cmd.Parameters("@plano_conta_id").Value = contas(conta)
                            cmd.ExecuteNonQuery()
                        Next
                    End Using

                    tr.Commit()
                End Using
            End Using

            MessageBox.Show("Regras salvas com sucesso.")
        Catch ex As Exception
            MessageBox.Show("Erro ao salvar regras: " & ex.Message)
        End Try
    End Sub
End Class
