' Builds a maximized report hub for one client, with a header, a month-range filter, six count
' cards, a grid of the period's imports and a bar of buttons that open other screens. The
' constructor lays out every control and defers the first database load to the Shown event. The
' Atualizar button reruns that same load, and so does closing three of the child dialogs.
' CarregarResumo turns the two month pickers into a half-open date range, runs a counts query and
' a per-file grid query on one connection, then writes the results into the card labels and the
' grid. The client id given to the constructor filters every query and is handed to each child
' screen.
Imports Microsoft.Data.SqlClient

Partial Public Class frmCentralRelatorios

    Private ReadOnly clienteId As Integer
    Private ReadOnly nomeCliente As String

    Private Shared ReadOnly CorAzulEscuro As Color = Color.FromArgb(20, 42, 67)
    Private Shared ReadOnly CorAzul As Color = Color.FromArgb(31, 93, 163)
    Private Shared ReadOnly CorFundo As Color = Color.FromArgb(244, 247, 250)

    ''' <summary>
    ''' The layout is built at once, but no data is read here, so the cards show "—" until the first
    ''' load finishes.
    ''' </summary>
    Public Sub New(idCliente As Integer, cliente As String)
        clienteId = idCliente
        nomeCliente = cliente
        MontarTela()
        ' Loading on Shown runs the first query after the form is first displayed, so any error
        ' box appears over the visible window.
        AddHandler Shown, Sub() CarregarResumo()
    End Sub

    Private Sub MontarTela()
        Me.Text = "Central de relatórios • " & nomeCliente
        Me.WindowState = FormWindowState.Maximized
        Me.MinimumSize = New Size(1200, 720)
        Me.BackColor = CorFundo
        Me.Font = New Font("Segoe UI", 10.0F)

        Dim header As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 112,
            .BackColor = CorAzulEscuro,
            .Padding = New Padding(28, 18, 24, 12)
        }

        Dim titulo As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 38,
            .Text = nomeCliente & " — Central de relatórios",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 19.0F, FontStyle.Bold)
        }

        Dim subtitulo As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .Text = "Visão consolidada das importações, classificações e resultados gerenciais.",
            .ForeColor = Color.FromArgb(190, 211, 230)
        }

        ' Dock=Top controls are docked in reverse order of addition, so the label added last
        ' (titulo) ends up above subtitulo.
        header.Controls.Add(subtitulo)
        header.Controls.Add(titulo)

        ' The columns hold a label (92), a picker (150), a label (78), a picker (150), Atualizar
        ' (130) and the DRE button (210). The last, percent-sized column stays empty and absorbs
        ' the leftover width.
        Dim filtro As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 76,
            .ColumnCount = 7,
            .Padding = New Padding(28, 14, 28, 10),
            .BackColor = Color.White
        }
        filtro.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        filtro.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        filtro.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 78))
        filtro.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        filtro.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        filtro.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210))
        filtro.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        ' The pickers show only month and year; the day part is discarded later, because
        ' CarregarResumo and AbrirDre rebuild each value on day 1.
        dtpInicial.Format = DateTimePickerFormat.Custom
        dtpInicial.CustomFormat = "MM/yyyy"
        dtpInicial.ShowUpDown = True
        dtpInicial.Dock = DockStyle.Fill
        dtpFinal.Format = DateTimePickerFormat.Custom
        dtpFinal.CustomFormat = "MM/yyyy"
        dtpFinal.ShowUpDown = True
        dtpFinal.Dock = DockStyle.Fill
        ' The default range runs from January of the current year through the current month;
        ' opened in month 5, it shows 01 to 05 of that year.
        dtpInicial.Value = New Date(Today.Year, 1, 1)
        dtpFinal.Value = New Date(Today.Year, Today.Month, 1)

        Dim btnAtualizar As New Button() With {
            .Text = "Atualizar", .Dock = DockStyle.Fill, .BackColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand
        }
        Dim btnDre As New Button() With {
            .Text = "Gerar DRE do período", .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(41, 137, 99), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand,
            .Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
        }
        btnAtualizar.FlatAppearance.BorderColor = Color.FromArgb(190, 202, 214)
        btnDre.FlatAppearance.BorderSize = 0

        AddHandler btnAtualizar.Click, Sub() CarregarResumo()
        ' Unlike the bottom-bar buttons, this one never reloads the summary after its dialog
        ' closes.
        AddHandler btnDre.Click, AddressOf AbrirDre

        filtro.Controls.Add(CriarRotulo("Data inicial:"), 0, 0)
        filtro.Controls.Add(dtpInicial, 1, 0)
        filtro.Controls.Add(CriarRotulo("Data final:"), 2, 0)
        filtro.Controls.Add(dtpFinal, 3, 0)
        filtro.Controls.Add(btnAtualizar, 4, 0)
        filtro.Controls.Add(btnDre, 5, 0)

        ' WrapContents=False with AutoScroll makes the six cards scroll sideways on a narrow
        ' window instead of wrapping onto a second row.
        Dim kpis As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top, .Height = 156, .Padding = New Padding(20, 18, 20, 10),
            .BackColor = CorFundo, .WrapContents = False, .AutoScroll = True
        }
        With kpis
            ' Each card adopts the label passed to it; CarregarResumo later writes its count into
            ' that same label, so the card and the query result are linked only through these
            ' fields.
            .Controls.Add(CriarIndicador("IMPORTAÇÕES", lblImportacoes, CorAzul))
            .Controls.Add(CriarIndicador("LINHAS IMPORTADAS", lblLinhas, Color.FromArgb(48, 137, 155)))
            .Controls.Add(CriarIndicador("CLASSIFICADOS", lblClassificados, Color.FromArgb(41, 137, 99)))
            .Controls.Add(CriarIndicador("PENDENTES", lblPendentes, Color.FromArgb(209, 132, 52)))
            .Controls.Add(CriarIndicador("CONTAS ATIVAS", lblPlano, Color.FromArgb(113, 92, 170)))
            .Controls.Add(CriarIndicador("CONTAS NA DRE", lblDre, Color.FromArgb(88, 112, 176)))
        End With

        Dim acoes As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom, .Height = 78, .Padding = New Padding(22, 14, 22, 10),
            .BackColor = Color.White, .WrapContents = False, .AutoScroll = True
        }
        With acoes
            .Controls.Add(CriarBotao("Consultar dados", AddressOf AbrirDados, CorAzul))
            .Controls.Add(CriarBotao("Classificar lançamentos", AddressOf AbrirClassificacao, Color.FromArgb(48, 137, 155)))
            .Controls.Add(CriarBotao("Estrutura da DRE", AddressOf AbrirEstruturaDre, Color.FromArgb(113, 92, 170)))
            .Controls.Add(CriarBotao("Histórico e auditoria", AddressOf AbrirHistorico, Color.FromArgb(80, 105, 125)))
            .Controls.Add(CriarBotao("Conectar ao Power BI", AddressOf AbrirPowerBI, Color.FromArgb(176, 125, 0)))
        End With

        Dim painelTabela As New Panel() With {
            .Dock = DockStyle.Fill, .Padding = New Padding(28, 12, 28, 16), .BackColor = CorFundo
        }
        Dim tituloTabela As New Panel() With {
            .Dock = DockStyle.Top, .Height = 64, .BackColor = Color.White, .Padding = New Padding(16, 8, 16, 4)
        }
        Dim lblTituloTabela As New Label() With {
            .Dock = DockStyle.Top, .Height = 27, .Text = "Importações do período", .ForeColor = CorAzulEscuro,
            .Font = New Font("Segoe UI Semibold", 13.0F, FontStyle.Bold)
        }
        ' Filled by CarregarResumo with the row count and the month range just loaded.
        lblSituacao.Dock = DockStyle.Top
        lblSituacao.Height = 24
        lblSituacao.ForeColor = Color.FromArgb(100, 115, 130)
        tituloTabela.Controls.Add(lblSituacao)
        tituloTabela.Controls.Add(lblTituloTabela)

        ConfigurarGrade()
        ' The Fill grid is added before its title panel, so the title docks at the top and the
        ' grid takes the remaining space.
        painelTabela.Controls.Add(dgvImportacoes)
        painelTabela.Controls.Add(tituloTabela)

        ' painelTabela (Fill) is added first so that it is docked last, taking whatever space the
        ' bottom bar and the three top bands leave; header, added last, sits topmost.
        Me.Controls.Add(painelTabela)
        Me.Controls.Add(acoes)
        Me.Controls.Add(kpis)
        Me.Controls.Add(filtro)
        Me.Controls.Add(header)
    End Sub

    ''' <summary>
    ''' Headers get custom colours only because EnableHeadersVisualStyles is False; with visual
    ''' styles on, the system theme would override the header BackColor.
    ''' </summary>
    Private Sub ConfigurarGrade()
        With dgvImportacoes
            .Dock = DockStyle.Fill
            .ReadOnly = True
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .RowHeadersVisible = False
            .BackgroundColor = Color.White
            .BorderStyle = BorderStyle.None
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .EnableHeadersVisualStyles = False
            .ColumnHeadersDefaultCellStyle.BackColor = CorAzulEscuro
            .ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            .ColumnHeadersHeight = 38
            .RowTemplate.Height = 31
        End With
    End Sub

    Private Function CriarRotulo(texto As String) As Label
        Return New Label() With {
            .Text = texto, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(70, 85, 100)
        }
    End Function

    ''' <summary>
    ''' Builds a fixed 205x112 card: a 4-pixel colour bar, a small title, and the given value label
    ''' restyled in the same colour.
    ''' </summary>
    Private Function CriarIndicador(titulo As String, valor As Label, cor As Color) As Panel
        Dim painel As New Panel() With {.Width = 205, .Height = 112, .Margin = New Padding(8), .BackColor = Color.White, .Padding = New Padding(16)}
        Dim barra As New Panel() With {.Dock = DockStyle.Top, .Height = 4, .BackColor = cor}
        Dim lblTitulo As New Label() With {
            .Dock = DockStyle.Top, .Height = 32, .Text = titulo, .ForeColor = Color.FromArgb(105, 120, 135),
            .Font = New Font("Segoe UI Semibold", 8.0F, FontStyle.Bold)
        }
        valor.Dock = DockStyle.Fill
        valor.Text = "—"
        valor.ForeColor = cor
        valor.Font = New Font("Segoe UI Semibold", 18.0F, FontStyle.Bold)
        valor.TextAlign = ContentAlignment.MiddleLeft
        ' The Fill label goes in first so it is docked last; barra, added last, docks topmost with
        ' the title just under it.
        painel.Controls.Add(valor)
        painel.Controls.Add(lblTitulo)
        painel.Controls.Add(barra)
        Return painel
    End Function

    ''' <summary>
    ''' The handler is attached here, so each bottom-bar button runs exactly the method passed in
    ''' acao.
    ''' </summary>
    Private Function CriarBotao(texto As String, acao As EventHandler, cor As Color) As Button
        Dim btn As New Button() With {
            .Text = texto, .Width = 215, .Height = 43, .Margin = New Padding(6),
            .BackColor = cor, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
        }
        btn.FlatAppearance.BorderSize = 0
        AddHandler btn.Click, acao
        Return btn
    End Function

    Private Sub CarregarResumo()
        ' Both bounds are snapped to day 1 and fim moves one month past the final month. With
        ' months 3 and 5 of one year, inicio is day 1 of month 3 and fim is day 1 of month 6, so
        ' "< @fim" keeps every time of day in month 5.
        Dim inicio = New Date(dtpInicial.Value.Year, dtpInicial.Value.Month, 1)
        Dim fim = New Date(dtpFinal.Value.Year, dtpFinal.Value.Month, 1).AddMonths(1)
        ' Equal months pass, because fim is always a month later. Only a final month earlier than
        ' the initial one is rejected: initial 5 and final 4 give inicio = fim = day 1 of month 5.
        ' Nothing reloads then, and the old figures stay.
        If inicio >= fim Then
            MessageBox.Show("A data inicial deve ser anterior ou igual à data final.", "Período inválido", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The Finally block restores this cursor on success, on error and on the early exit inside
        ' the Try.
        Me.Cursor = Cursors.WaitCursor
        Try
            Using conn = Conexao.Abrir()
                ' Both commands below run on this one opened connection, which is disposed at the
                ' matching End Using.
                conn.Open()

                ' Returns a single row of six counts. Classified and pending entries are tied to
                ' the period through their sheet's import date, found by joining to
                ' tb_planilhas_importadas. The two account counts ignore the period entirely.
                ' ISNULL makes the line total 0 instead of NULL when no sheet falls in the range.
                Using cmd As New SqlCommand(
                    "SELECT " &
                    "(SELECT COUNT(*) FROM dbo.tb_planilhas_importadas WHERE cliente_id=@cliente AND data_importacao>=@inicio AND data_importacao<@fim) importacoes, " &
                    "(SELECT ISNULL(SUM(total_linhas),0) FROM dbo.tb_planilhas_importadas WHERE cliente_id=@cliente AND data_importacao>=@inicio AND data_importacao<@fim) linhas, " &
                    "(SELECT COUNT(*) FROM dbo.tb_lancamentos_classificados l INNER JOIN dbo.tb_planilhas_importadas p ON p.id=l.planilha_id WHERE l.cliente_id=@cliente AND p.data_importacao>=@inicio AND p.data_importacao<@fim AND l.status_classificacao='CLASSIFICADO') classificados, " &
                    "(SELECT COUNT(*) FROM dbo.tb_lancamentos_classificados l INNER JOIN dbo.tb_planilhas_importadas p ON p.id=l.planilha_id WHERE l.cliente_id=@cliente AND p.data_importacao>=@inicio AND p.data_importacao<@fim AND l.status_classificacao='PENDENTE') pendentes, " &
                    "(SELECT COUNT(*) FROM dbo.tb_plano_contas WHERE cliente_id=@cliente AND ativa=1) contas, " &
                    "(SELECT COUNT(*) FROM dbo.tb_dre_configuracao_contas WHERE cliente_id=@cliente AND ativo=1) contas_dre;", conn)
                    ' Parameters belong to one command, so the same three values are added again
                    ' for the grid query.
                    AdicionarParametros(cmd, inicio, fim)

                    Using reader = cmd.ExecuteReader()
                        ' A row is expected every time, since each subquery yields a value; if
                        ' Read returned False, the cards would keep their previous text.
                        If reader.Read() Then
                            lblImportacoes.Text = Convert.ToInt32(reader("importacoes")).ToString("N0")
                            lblLinhas.Text = Convert.ToInt64(reader("linhas")).ToString("N0")
                            lblClassificados.Text = Convert.ToInt32(reader("classificados")).ToString("N0")
                            lblPendentes.Text = Convert.ToInt32(reader("pendentes")).ToString("N0")
                            lblPlano.Text = Convert.ToInt32(reader("contas")).ToString("N0")
                            lblDre.Text = Convert.ToInt32(reader("contas_dre")).ToString("N0")
                        End If
                    End Using
                End Using

                Dim tabela As New DataTable()
                ' Lists each sheet of the period, newest first, with classified and pending counts
                ' taken per sheet through correlated subqueries on planilha_id.
                Using cmd As New SqlCommand(
                    "SELECT data_importacao AS [Data], nome_arquivo AS [Arquivo], total_linhas AS [Linhas], " &
                    "total_colunas AS [Colunas], " &
                    "(SELECT COUNT(*) FROM dbo.tb_lancamentos_classificados l WHERE l.planilha_id=p.id AND l.status_classificacao='CLASSIFICADO') AS [Classificados], " &
                    "(SELECT COUNT(*) FROM dbo.tb_lancamentos_classificados l WHERE l.planilha_id=p.id AND l.status_classificacao='PENDENTE') AS [Pendentes] " &
                    "FROM dbo.tb_planilhas_importadas p " &
                    "WHERE cliente_id=@cliente AND data_importacao>=@inicio AND data_importacao<@fim " &
                    "ORDER BY data_importacao DESC;", conn)
                    AdicionarParametros(cmd, inicio, fim)
                    Using adapter As New SqlDataAdapter(cmd)
                        adapter.Fill(tabela)
                    End Using
                End Using

                ' Assigning a new DataTable regenerates the columns, so the Data format has to be
                ' reapplied on every load; the Contains check skips it if no such column exists.
                dgvImportacoes.DataSource = tabela
                If dgvImportacoes.Columns.Contains("Data") Then
                    dgvImportacoes.Columns("Data").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
                End If
                ' The end month comes from dtpFinal, not fim, because fim is already the following
                ' month; a range of 03 to 05 reads "entre 03/yyyy e 05/yyyy", not 06.
                lblSituacao.Text = tabela.Rows.Count.ToString("N0") & " importação(ões) entre " & inicio.ToString("MM/yyyy") & " e " & dtpFinal.Value.ToString("MM/yyyy") & "."
            End Using
        Catch ex As Exception
            ' Whatever was already written stays on screen, so if the grid query fails the cards
            ' may show new counts next to an old grid.
            MessageBox.Show("Não foi possível carregar a central de relatórios." & Environment.NewLine & ex.Message, "Central de relatórios", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Typed parameters keep the client id and dates out of the SQL text; DateTime2 passes the
    ''' midnight bounds built by CarregarResumo unchanged.
    ''' </summary>
    Private Sub AdicionarParametros(cmd As SqlCommand, inicio As Date, fim As Date)
        cmd.Parameters.Add("@cliente", SqlDbType.Int).Value = clienteId
        cmd.Parameters.Add("@inicio", SqlDbType.DateTime2).Value = inicio
        cmd.Parameters.Add("@fim", SqlDbType.DateTime2).Value = fim
    End Sub

    ''' <summary>
    ''' The DRE screen receives day 1 of the final month, not the exclusive next-month bound that
    ''' CarregarResumo uses. The dialog is modal and disposed on return, and the summary is not
    ''' reloaded afterwards.
    ''' </summary>
    Private Sub AbrirDre(sender As Object, e As EventArgs)
        Using telaDre As New frmDRE() With {.ClienteIdPreSelecionado = clienteId}
            telaDre.DataInicialPreSelecionada = New Date(dtpInicial.Value.Year, dtpInicial.Value.Month, 1)
            telaDre.DataFinalPreSelecionada = New Date(dtpFinal.Value.Year, dtpFinal.Value.Month, 1)
            telaDre.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirDados(sender As Object, e As EventArgs)
        Using tela As New frmDadosImportados(clienteId, nomeCliente)
            tela.ShowDialog(Me)
        End Using
        ' Reloading after the modal dialog closes makes the cards and grid reflect the database as
        ' it stands once the user returns.
        CarregarResumo()
    End Sub

    Private Sub AbrirClassificacao(sender As Object, e As EventArgs)
        Using tela As New frmCentralClassificacao(clienteId, nomeCliente)
            tela.ShowDialog(Me)
        End Using
        CarregarResumo()
    End Sub

    Private Sub AbrirEstruturaDre(sender As Object, e As EventArgs)
        Using tela As New frmConfigurarDRE(clienteId, nomeCliente)
            tela.ShowDialog(Me)
        End Using
        CarregarResumo()
    End Sub

    ''' <summary>
    ''' Like AbrirPowerBI, this opens a modal dialog for the same client but never reloads the
    ''' summary when it closes.
    ''' </summary>
    Private Sub AbrirHistorico(sender As Object, e As EventArgs)
        Using tela As New frmHistoricoImportacoes(clienteId, nomeCliente)
            tela.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirPowerBI(sender As Object, e As EventArgs)
        Using tela As New frmIntegracaoPowerBI(clienteId, nomeCliente)
            tela.ShowDialog(Me)
        End Using
    End Sub
End Class
