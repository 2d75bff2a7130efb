' Builds a client hub window entirely in code: a dark left menu switches one shared content panel
' between three stages, and each stage fills it with numbered cards whose buttons open a modal
' screen for this client. The constructor checks the id, lays out the window once, then shows the
' data stage. Each stage method rewrites the two header labels, disposes the previous cards and
' adds its own. lblSecao, lblDescricao and pnlConteudo are configured and docked by MontarTela
' rather than created in it, and every stage method reuses those same instances.
Partial Public Class frmCentralCliente
    ''' <summary>
    ''' Handed to every screen a card opens, either through its constructor or through
    ''' ClienteIdPreSelecionado; the constructor guarantees it is greater than zero.
    ''' </summary>
    Private ReadOnly clienteId As Integer
    ''' <summary>
    ''' Shown in the title bar and the header title and passed to several screens; it is not
    ''' validated, and Nothing interpolates as an empty string in the title.
    ''' </summary>
    Private ReadOnly nomeCliente As String

    ''' <summary>
    ''' Shared palette: CorAzulEscuro is both the menu and menu-button background so only the hover
    ''' colour shows, and CorFundo is used by the form, section header and content panel so they
    ''' read as one surface.
    ''' </summary>
    Private Shared ReadOnly CorAzul As Color = Color.FromArgb(31, 93, 163)
    Private Shared ReadOnly CorAzulEscuro As Color = Color.FromArgb(20, 42, 67)
    Private Shared ReadOnly CorFundo As Color = Color.FromArgb(244, 247, 250)
    Private Shared ReadOnly CorTexto As Color = Color.FromArgb(34, 52, 70)

    Public Sub New(idCliente As Integer, cliente As String)
        ' Rejects zero and negative ids before any control is built; New frmCentralCliente(0, "X")
        ' throws ArgumentOutOfRangeException naming idCliente.
        If idCliente <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(idCliente))
        End If

        clienteId = idCliente
        nomeCliente = cliente
        ' Fields are assigned first because MontarTela reads nomeCliente; MostrarDados ignores its
        ' arguments, so calling it with Nothing opens the window on the data stage.
        MontarTela()
        MostrarDados(Nothing, EventArgs.Empty)
    End Sub

    Private Sub MontarTela()
        Text = $"GestorAnalytics • {nomeCliente}"
        StartPosition = FormStartPosition.CenterParent
        WindowState = FormWindowState.Maximized
        ' At this width the content area is roughly 1180 − 250 = 930 pixels, less 44 of padding,
        ' which fits two 350-pixel card slots (330 plus 10 margin each side) per row, so the rest
        ' wrap.
        MinimumSize = New Size(1180, 720)
        BackColor = CorFundo
        Font = New Font("Segoe UI", 10)

        Dim menu As New Panel With {
            .Dock = DockStyle.Left,
            .Width = 250,
            .BackColor = CorAzulEscuro,
            .Padding = New Padding(16)
        }

        Dim logo As New Label With {
            .Dock = DockStyle.Top,
            .Height = 105,
            .Text = "GESTOR" & Environment.NewLine & "ANALYTICS",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 18, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        Dim statusMenu As New Label With {
            .Dock = DockStyle.Bottom,
            .Height = 55,
            .Text = "Ambiente seguro • SQL Server",
            .ForeColor = Color.FromArgb(155, 180, 202),
            .Font = New Font("Segoe UI", 8),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' Three 54-pixel buttons with 10-pixel bottom margins take 192 pixels below the 18-pixel
        ' top padding, so the list fits without wrapping or scrolling.
        Dim navegacao As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 18, 0, 0)
        }

        With navegacao.Controls
            ' Each menu button's Click handler is the stage method itself, so the button arrives
            ' as sender and is ignored.
            .Add(CriarBotaoMenu("▣  Dados e importações", AddressOf MostrarDados))
            .Add(CriarBotaoMenu("✓  Tratamento e classificação", AddressOf MostrarClassificacao))
            .Add(CriarBotaoMenu("▥  Resultados e relatórios", AddressOf MostrarResultados))
        End With

        ' WinForms docks from the last-added control to the first, so logo (Top) and statusMenu
        ' (Bottom) claim their edges before navegacao fills what is left.
        menu.Controls.Add(navegacao)
        menu.Controls.Add(statusMenu)
        menu.Controls.Add(logo)

        Dim topo As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 118,
            .BackColor = Color.White,
            .Padding = New Padding(30, 18, 25, 10)
        }

        Dim titulo As New Label With {
            .Dock = DockStyle.Top,
            .Height = 36,
            .Text = nomeCliente,
            .ForeColor = CorTexto,
            .Font = New Font("Segoe UI Semibold", 20, FontStyle.Bold)
        }

        Dim subtitulo As New Label With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .Text = "Central de gestão, tratamento e análise financeira",
            .ForeColor = Color.FromArgb(105, 120, 135),
            .Font = New Font("Segoe UI", 10)
        }

        Dim statusCliente As New Label With {
            .Dock = DockStyle.Right,
            .Width = 190,
            .Text = "● Cliente selecionado",
            .ForeColor = Color.FromArgb(34, 139, 94),
            .Font = New Font("Segoe UI Semibold", 9),
            .TextAlign = ContentAlignment.TopRight
        }

        ' Added in reverse of layout priority: titulo docks first across the full width, subtitulo
        ' goes below it, and statusCliente takes the right side of the remaining height.
        topo.Controls.Add(statusCliente)
        topo.Controls.Add(subtitulo)
        topo.Controls.Add(titulo)

        Dim cabecalhoSecao As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 100,
            .BackColor = CorFundo,
            .Padding = New Padding(32, 20, 20, 8)
        }

        ' Only the look is set here; each stage method writes the text.
        lblSecao.Dock = DockStyle.Top
        lblSecao.Height = 38
        lblSecao.Font = New Font("Segoe UI Semibold", 17, FontStyle.Bold)
        lblSecao.ForeColor = CorTexto

        lblDescricao.Dock = DockStyle.Top
        lblDescricao.Height = 28
        lblDescricao.ForeColor = Color.FromArgb(105, 120, 135)

        cabecalhoSecao.Controls.Add(lblDescricao)
        cabecalhoSecao.Controls.Add(lblSecao)

        ' Cards flow left to right, wrap to new rows, and a scrollbar appears when the rows
        ' outgrow the visible height.
        pnlConteudo.Dock = DockStyle.Fill
        pnlConteudo.AutoScroll = True
        pnlConteudo.WrapContents = True
        pnlConteudo.FlowDirection = FlowDirection.LeftToRight
        pnlConteudo.BackColor = CorFundo
        pnlConteudo.Padding = New Padding(22, 8, 22, 22)

        Dim areaConteudo As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = CorFundo
        }
        ' Fill control added first and topo last, so topo takes the top edge, cabecalhoSecao sits
        ' under it and pnlConteudo fills the rest.
        areaConteudo.Controls.Add(pnlConteudo)
        areaConteudo.Controls.Add(cabecalhoSecao)
        areaConteudo.Controls.Add(topo)

        ' menu is added last so it docks first and takes the full-height left strip; areaConteudo
        ' fills the remainder beside it.
        Controls.Add(areaConteudo)
        Controls.Add(menu)
    End Sub

    ''' <summary>
    ''' Width 216 fits inside the 250-pixel menu after its 16-pixel padding on both sides (250 − 32
    ''' = 218).
    ''' </summary>
    Private Function CriarBotaoMenu(texto As String, acao As EventHandler) As Button
        Dim botao As New Button With {
            .Text = texto,
            .Width = 216,
            .Height = 54,
            .Margin = New Padding(0, 0, 0, 10),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = CorAzulEscuro,
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(10, 0, 0, 0),
            .Font = New Font("Segoe UI Semibold", 9.5, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }

        botao.FlatAppearance.BorderSize = 0
        botao.FlatAppearance.MouseOverBackColor = Color.FromArgb(35, 68, 100)
        AddHandler botao.Click, acao
        Return botao
    End Function

    ''' <summary>
    ''' Disposes the stage's cards, which also takes them off the panel, so that no window handles
    ''' of a stage left behind are kept.
    ''' </summary>
    Private Sub DescartarCards()
        ' Always index 0, since each Dispose shrinks the collection and the next card slides to
        ' the front; an already empty panel skips the loop, and disposing a card disposes its
        ' child button too.
        Do While pnlConteudo.Controls.Count > 0
            pnlConteudo.Controls(0).Dispose()
        Loop
    End Sub

    ''' <summary>
    ''' Cards are added in display order; the ETAPA numbers continue across stages, 01–05 here,
    ''' 06–08 and 09–11 in the other two.
    ''' </summary>
    Private Sub MostrarDados(sender As Object, e As EventArgs)
        lblSecao.Text = "Dados e importações"
        lblDescricao.Text = "Importe, confira, filtre e administre os dados originais do cliente."
        DescartarCards()

        ' Each card's button runs one Abrir method, which opens its screen modally for this
        ' client.
        pnlConteudo.Controls.Add(CriarCard("01", "Importar dados", "Excel, XML e OFX com conferência de integridade.", "Nova importação", AddressOf AbrirImportacao, Color.FromArgb(42, 124, 196)))
        pnlConteudo.Controls.Add(CriarCard("02", "Conectar ao banco", "Importe tabelas de outro sistema por uma conexão ODBC somente leitura.", "Configurar conexão", AddressOf AbrirImportacaoOdbc, Color.FromArgb(0, 128, 128)))
        pnlConteudo.Controls.Add(CriarCard("03", "Consultar dados", "Visualização completa, filtros inteligentes e exclusão segura.", "Abrir central de dados", AddressOf AbrirDadosImportados, Color.FromArgb(51, 150, 118)))
        pnlConteudo.Controls.Add(CriarCard("04", "Mapear colunas", "Defina data, valor, descrição e demais funções dos campos.", "Configurar colunas", AddressOf AbrirConfigurarColunas, Color.FromArgb(113, 92, 170)))
        pnlConteudo.Controls.Add(CriarCard("05", "Histórico e auditoria", "Acompanhe importações, integridade, falhas e exclusões.", "Abrir histórico", AddressOf AbrirHistorico, Color.FromArgb(80, 105, 125)))
    End Sub

    ''' <summary>
    ''' Same pattern as MostrarDados: header text first, old cards disposed, then this stage's three
    ''' cards.
    ''' </summary>
    Private Sub MostrarClassificacao(sender As Object, e As EventArgs)
        lblSecao.Text = "Tratamento e classificação"
        lblDescricao.Text = "Converta os dados brutos em informações contábeis confiáveis."
        DescartarCards()

        pnlConteudo.Controls.Add(CriarCard("06", "Plano de contas", "Cadastre ou utilize um modelo para o cliente.", "Gerenciar plano", AddressOf AbrirPlanoContas, Color.FromArgb(209, 132, 52)))
        pnlConteudo.Controls.Add(CriarCard("07", "Regras automáticas", "Relacione valores recorrentes às contas analíticas.", "Configurar regras", AddressOf AbrirRegras, Color.FromArgb(190, 94, 94)))
        pnlConteudo.Controls.Add(CriarCard("08", "Classificar lançamentos", "Automático e manual em uma única área de trabalho.", "Abrir classificação", AddressOf AbrirCentralClassificacao, Color.FromArgb(48, 137, 155)))
    End Sub

    ''' <summary>
    ''' Card 09 reuses CorAzul as its accent; the other cards here pass literal colours.
    ''' </summary>
    Private Sub MostrarResultados(sender As Object, e As EventArgs)
        lblSecao.Text = "Resultados e relatórios"
        lblDescricao.Text = "Transforme lançamentos classificados em visão gerencial."
        DescartarCards()

        pnlConteudo.Controls.Add(CriarCard("09", "Central de relatórios", "Indicadores, importações, classificação e acesso aos resultados do cliente.", "Abrir central", AddressOf AbrirCentralRelatorios, CorAzul))
        pnlConteudo.Controls.Add(CriarCard("10", "Estrutura da DRE", "Relacione as contas aos grupos do demonstrativo.", "Configurar DRE", AddressOf AbrirConfigurarDre, Color.FromArgb(88, 112, 176)))
        pnlConteudo.Controls.Add(CriarCard("11", "DRE Gerencial", "Resultados mensais, totais e detalhamento por conta.", "Gerar DRE", AddressOf AbrirDre, Color.FromArgb(41, 137, 99)))
    End Sub

    ''' <summary>
    ''' destaque colours the top bar, the stage label and the button so each card carries one
    ''' accent.
    ''' </summary>
    Private Function CriarCard(numero As String, titulo As String, descricao As String, textoBotao As String, acao As EventHandler, destaque As Color) As Panel
        Dim card As New Panel With {
            .Width = 330,
            .Height = 210,
            .Margin = New Padding(10),
            .BackColor = Color.White,
            .Padding = New Padding(22),
            .BorderStyle = BorderStyle.FixedSingle
        }

        Dim barra As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 5,
            .BackColor = destaque
        }

        ' numero is appended verbatim, so "07" reads "ETAPA 07"; callers pass zero-padded strings.
        Dim etapa As New Label With {
            .Dock = DockStyle.Top,
            .Height = 30,
            .Text = "ETAPA " & numero,
            .ForeColor = destaque,
            .Font = New Font("Segoe UI Semibold", 8, FontStyle.Bold)
        }

        Dim lbl As New Label With {
            .Dock = DockStyle.Top,
            .Height = 38,
            .Text = titulo,
            .ForeColor = CorTexto,
            .Font = New Font("Segoe UI Semibold", 14, FontStyle.Bold)
        }

        ' Fill leaves the description whatever height remains: roughly 210 − 44 padding − 73 for
        ' bar, stage and title − 38 for the button, about 55 pixels, so long text is clipped.
        Dim desc As New Label With {
            .Dock = DockStyle.Fill,
            .Text = descricao,
            .ForeColor = Color.FromArgb(100, 115, 130),
            .Font = New Font("Segoe UI", 9.5),
            .Padding = New Padding(0, 5, 0, 5)
        }

        Dim btn As New Button With {
            .Dock = DockStyle.Bottom,
            .Height = 38,
            .Text = textoBotao,
            .BackColor = destaque,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }

        btn.FlatAppearance.BorderSize = 0
        AddHandler btn.Click, acao

        ' Reverse docking order: barra docks first at the very top, then etapa, then lbl, btn
        ' takes the bottom, and desc, added first, fills the middle.
        card.Controls.Add(desc)
        card.Controls.Add(btn)
        card.Controls.Add(lbl)
        card.Controls.Add(etapa)
        card.Controls.Add(barra)
        Return card
    End Function

    ''' <summary>
    ''' Using disposes the modal screen once ShowDialog returns; passing Me makes this window its
    ''' owner.
    ''' </summary>
    Private Sub AbrirImportacao(sender As Object, e As EventArgs)
        Using tela As New frmImportarDados With {.ClienteIdPreSelecionado = clienteId}
            tela.ShowDialog(Me)
        End Using
    End Sub
    Private Sub AbrirDadosImportados(sender As Object, e As EventArgs)
        ' Screens created this way take the id and name through the constructor; the others only
        ' receive the id via ClienteIdPreSelecionado.
        Using tela As New frmDadosImportados(clienteId, nomeCliente)
            tela.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirImportacaoOdbc(sender As Object, e As EventArgs)
        Using tela As New frmImportarOdbc(clienteId, nomeCliente)
            tela.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirHistorico(sender As Object, e As EventArgs)
        Using tela As New frmHistoricoImportacoes(clienteId, nomeCliente)
            tela.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirConfigurarColunas(sender As Object, e As EventArgs)
        ' Same pattern as AbrirImportacao: only the id is preset, and the call blocks until the
        ' screen closes.
        Using tela As New frmConfigurarColunas With {.ClienteIdPreSelecionado = clienteId}
            tela.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirPlanoContas(sender As Object, e As EventArgs)
        Using tela As New frmPlanoContas With {.ClienteIdPreSelecionado = clienteId}
            tela.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirRegras(sender As Object, e As EventArgs)
        Using tela As New frmRegrasClassificacao With {.ClienteIdPreSelecionado = clienteId}
            tela.ShowDialog(Me)
        End Using
    End Sub
    Private Sub AbrirCentralClassificacao(sender As Object, e As EventArgs)
        ' Opened from card 08 in the classification stage, with both id and name.
        Using tela As New frmCentralClassificacao(clienteId, nomeCliente)
            tela.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirConfigurarDre(sender As Object, e As EventArgs)
        Using tela As New frmConfigurarDRE(clienteId, nomeCliente)
            tela.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirCentralRelatorios(sender As Object, e As EventArgs)
        Using tela As New frmCentralRelatorios(clienteId, nomeCliente)
            tela.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirDre(sender As Object, e As EventArgs)
        ' Opened from card 11; like the other property-based screens it gets only the client id.
        Using tela As New frmDRE With {.ClienteIdPreSelecionado = clienteId}
            tela.ShowDialog(Me)
        End Using
    End Sub
End Class
