Imports Microsoft.Data.SqlClient

''' <summary>
''' Gives what Power BI's SQL Server connector asks for to read the client's classified entries:
''' server, database and a T-SQL query, each with a copy button, and previews the rows that the same
''' query returns. Built in code in the colours of frmCentralRelatorios.
''' </summary>
Public Class frmIntegracaoPowerBI
    Inherits Form

    ''' <summary>
    ''' Same RGB values as the other screens built in code, so the header, buttons and grid headers
    ''' match them.
    ''' </summary>
    Private Shared ReadOnly CorAzulEscuro As Color = Color.FromArgb(20, 42, 67)
    Private Shared ReadOnly CorAzul As Color = Color.FromArgb(31, 93, 163)
    Private Shared ReadOnly CorFundo As Color = Color.FromArgb(244, 247, 250)

    ''' <summary>
    ''' The entries of client @cliente_id classified into an account, one row each. Date and amount
    ''' are the entry's fields in the columns mapped DATA and VALOR for its import, as imported
    ''' (text). The DRE group comes from the account's active DRE setting, NULL when it has none.
    ''' </summary>
    Private Const Consulta As String = "SELECT
    d.valor_coluna AS [Data],
    v.valor_coluna AS [Valor],
    p.classificacao AS [Classificação],
    p.nome_conta AS [Conta],
    g.nome_grupo AS [Grupo DRE],
    i.nome_arquivo AS [Arquivo]
FROM dbo.tb_lancamentos_classificados l
INNER JOIN dbo.tb_plano_contas p ON p.id = l.plano_conta_id
INNER JOIN dbo.tb_planilhas_importadas i ON i.id = l.planilha_id
LEFT JOIN dbo.tb_dre_configuracao_contas dc ON dc.plano_conta_id = p.id AND dc.cliente_id = l.cliente_id AND dc.ativo = 1
LEFT JOIN dbo.tb_dre_grupos g ON g.id = dc.dre_grupo_id
LEFT JOIN dbo.tb_planilha_colunas_config cd ON cd.planilha_id = l.planilha_id AND cd.funcao_campo = 'DATA'
LEFT JOIN dbo.tb_planilha_campos d ON d.planilha_id = l.planilha_id AND d.numero_linha = l.numero_linha AND d.nome_coluna = cd.nome_coluna
LEFT JOIN dbo.tb_planilha_colunas_config cv ON cv.planilha_id = l.planilha_id AND cv.funcao_campo = 'VALOR'
LEFT JOIN dbo.tb_planilha_campos v ON v.planilha_id = l.planilha_id AND v.numero_linha = l.numero_linha AND v.nome_coluna = cv.nome_coluna
WHERE l.cliente_id = @cliente_id
  AND l.status_classificacao = 'CLASSIFICADO'
ORDER BY l.planilha_id, l.numero_linha;"

    ''' <summary>
    ''' One id drives both the DECLARE written into the query text and the parameter of the preview,
    ''' so the copied query and the preview cover the same client.
    ''' </summary>
    Private ReadOnly clienteId As Integer

    Friend ReadOnly txtServidor As New TextBox()
    Friend ReadOnly txtBanco As New TextBox()
    Friend ReadOnly txtConsulta As New TextBox()
    Friend ReadOnly dgvPrevia As New DataGridView()
    Friend ReadOnly lblSituacao As New Label()

    ''' <summary>
    ''' Everything is built here; the preview rows are only fetched in OnLoad.
    ''' </summary>
    Public Sub New(idCliente As Integer, cliente As String)
        clienteId = idCliente
        Text = "Conectar ao Power BI • " & cliente
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1200, 720)
        BackColor = CorFundo
        Font = New Font("Segoe UI", 10.0F)

        Dim header As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 112,
            .BackColor = CorAzulEscuro,
            .Padding = New Padding(28, 18, 24, 12)
        }

        Dim titulo As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 38,
            .Text = cliente & " — Conectar ao Power BI",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 19.0F, FontStyle.Bold)
        }

        Dim subtitulo As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .Text = "No Power BI Desktop: Obter dados › SQL Server. Informe o servidor e o banco e cole a consulta em Opções avançadas › Instrução SQL.",
            .ForeColor = Color.FromArgb(190, 211, 230)
        }

        ' subtitulo goes in before titulo, so titulo, docked first, sits at the top of the header.
        header.Controls.Add(subtitulo)
        header.Controls.Add(titulo)

        ' A 3 by 3 grid: 140-pixel labels, value boxes taking the remaining width and 120-pixel
        ' copy buttons; the two 42-pixel rows hold server and database, and the query box gets the
        ' rest, 330 less 24 of vertical padding less 84, so 222 pixels.
        Dim dados As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 330,
            .ColumnCount = 3,
            .RowCount = 3,
            .Padding = New Padding(28, 14, 28, 10),
            .BackColor = Color.White
        }
        dados.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140))
        dados.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        dados.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        dados.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        dados.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        dados.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Server and database come from the application settings, not from the open connection.
        txtServidor.Text = My.Settings.ServidorBanco
        txtBanco.Text = My.Settings.NomeBanco
        ' Power BI takes no parameters here, so the id is declared at the top of the same query that
        ' the preview runs with a parameter.
        txtConsulta.Text = ("DECLARE @cliente_id INT = " & clienteId & ";" & vbLf & Consulta).Replace(vbLf, vbCrLf)
        ' No wrapping and both scrollbars keep each SQL line on one screen line; Copiar takes
        ' Text, so the layout does not change what is copied.
        txtConsulta.Multiline = True
        txtConsulta.ScrollBars = ScrollBars.Both
        txtConsulta.WordWrap = False
        txtConsulta.Font = New Font("Consolas", 9.5F)

        ' Rows 0 to 2 match the three RowStyles above, with the query last so it gets the
        ' stretching row.
        AdicionarValor(dados, "Servidor", txtServidor, 0)
        AdicionarValor(dados, "Banco de dados", txtBanco, 1)
        AdicionarValor(dados, "Consulta SQL", txtConsulta, 2)

        Dim painelTabela As New Panel() With {
            .Dock = DockStyle.Fill, .Padding = New Padding(28, 12, 28, 16), .BackColor = CorFundo
        }
        Dim tituloTabela As New Panel() With {
            .Dock = DockStyle.Top, .Height = 64, .BackColor = Color.White, .Padding = New Padding(16, 8, 16, 4)
        }
        Dim lblTituloTabela As New Label() With {
            .Dock = DockStyle.Top, .Height = 27, .Text = "Prévia dos dados que o Power BI receberá", .ForeColor = CorAzulEscuro,
            .Font = New Font("Segoe UI Semibold", 13.0F, FontStyle.Bold)
        }
        ' Left empty until CarregarPrevia puts the row count here.
        lblSituacao.Dock = DockStyle.Top
        lblSituacao.Height = 24
        lblSituacao.ForeColor = Color.FromArgb(100, 115, 130)
        ' lblSituacao goes in before the title label, so the title docks at the top and the count
        ' sits under it.
        tituloTabela.Controls.Add(lblSituacao)
        tituloTabela.Controls.Add(lblTituloTabela)

        ' Read-only and without added or deleted rows, since the grid only shows what the query
        ' returns.
        With dgvPrevia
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
        painelTabela.Controls.Add(dgvPrevia)
        painelTabela.Controls.Add(tituloTabela)

        ' Added bottom to top: header, added last, docks at the top first, dados goes under it,
        ' and the preview panel fills the rest.
        Controls.Add(painelTabela)
        Controls.Add(dados)
        Controls.Add(header)
    End Sub

    ''' <summary>Puts the label, the read-only value and its copy button in the given row.</summary>
    Private Sub AdicionarValor(tabela As TableLayoutPanel, rotulo As String, caixa As TextBox, linha As Integer)
        tabela.Controls.Add(New Label() With {
            .Text = rotulo, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(70, 85, 100)
        }, 0, linha)

        ' Read-only still lets the user select and copy by hand; the Copiar button is the other
        ' way out.
        caixa.ReadOnly = True
        caixa.BackColor = Color.White
        caixa.Dock = DockStyle.Fill
        tabela.Controls.Add(caixa, 1, linha)

        Dim copiar As New Button() With {
            .Text = "Copiar", .Dock = DockStyle.Top, .Height = 34, .BackColor = CorAzul, .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
        }
        copiar.FlatAppearance.BorderSize = 0
        ' The lambda captures this call's caixa, so each Copiar button copies the current text of
        ' its own row's box.
        AddHandler copiar.Click, Sub() Clipboard.SetText(caixa.Text)
        tabela.Controls.Add(copiar, 2, linha)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        CarregarPrevia()
    End Sub

    Private Sub CarregarPrevia()
        Try
            Dim tabela As New DataTable()

            Using conn = Conexao.Abrir()
                Using cmd As New SqlCommand(Consulta, conn)
                    ' Typed Int to match the INT in the DECLARE line of the displayed query.
                    cmd.Parameters.Add("@cliente_id", SqlDbType.Int).Value = clienteId
                    Using adapter As New SqlDataAdapter(cmd)
                        adapter.Fill(tabela)
                    End Using
                End Using
            End Using

            dgvPrevia.DataSource = tabela
            ' "N0" groups thousands by the current culture, e.g. 1234 rows show as "1.234" under
            ' pt-BR or "1,234" under en-US.
            lblSituacao.Text = tabela.Rows.Count.ToString("N0") & " lançamento(s) classificado(s)."
        Catch ex As Exception
            ' On failure the grid gets no data source and lblSituacao stays empty.
            MessageBox.Show("Não foi possível carregar a prévia: " & ex.Message, "Conectar ao Power BI", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
