Imports System.Reflection

''' <summary>The screens that consult and configure a client's imports, on data imported through ImportacaoTabelaService.</summary>
Public Class TelasTestes

    ''' <summary>
    ''' Reads a private instance field by name through reflection and casts it to T. If the name is
    ''' misspelled, GetField returns Nothing and the GetValue call throws a NullReferenceException.
    ''' </summary>
    Private Shared Function Campo(Of T)(alvo As Object, nome As String) As T
        Return CType(alvo.GetType().GetField(nome, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(alvo), T)
    End Function

    ''' <summary>Right-clicks the header of the column; acao fills frmFiltroColuna, which is then applied.</summary>
    Private Shared Sub Filtrar(d As Dialogos, tela As frmDadosImportados, coluna As String, acao As Action(Of frmFiltroColuna))
        ' The callback is set up before the header click that opens frmFiltroColuna. It fills the
        ' form and then presses its accept button, so the filter is applied without a user.
        d.AoAbrir(Of frmFiltroColuna)(Sub(f)
                                          acao(f)
                                          f.AcceptButton.PerformClick()
                                      End Sub)
        Dim grade = Campo(Of DataGridView)(tela, "dgvDados")
        ' Row index -1 addresses the column header, and the mouse event carries the right button,
        ' as a right-click on the header would.
        Chamar(tela, "CabecalhoClicado", grade, New DataGridViewCellMouseEventArgs(grade.Columns(coluna).Index, -1, 0, 0, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0)))
    End Sub

    ''' <summary>
    ''' Turns on advanced mode and picks the operator by its display text. The bounds go to the date
    ''' pickers when v1 is a Date and to the text boxes otherwise, so v2 must be of the same kind;
    ''' an empty string leaves the second box blank.
    ''' </summary>
    Private Shared Sub Avancado(f As frmFiltroColuna, operador As String, v1 As Object, v2 As Object)
        Campo(Of CheckBox)(f, "chkAvancado").Checked = True
        Campo(Of ComboBox)(f, "cboOperador").SelectedItem = operador
        If TypeOf v1 Is Date Then
            Campo(Of DateTimePicker)(f, "dtpValor1").Value = v1
            Campo(Of DateTimePicker)(f, "dtpValor2").Value = v2
        Else
            Campo(Of TextBox)(f, "txtValor1").Text = v1
            Campo(Of TextBox)(f, "txtValor2").Text = v2
        End If
    End Sub

    ''' <summary>Keeps a file of this size as the preserved original of the import, as the importers do.</summary>
    Private Shared Sub Original(clienteId As Integer, planilhaId As Integer, tamanho As Integer)
        ' The temporary file is deleted once it is registered, so later checks rely on what
        ' RegistrarArquivo recorded, such as the size.
        Dim arquivo = IO.Path.GetTempFileName()
        ' VB array bounds are upper indices, so this writes exactly tamanho zero bytes; for
        ' example, 10 gives New Byte(9).
        IO.File.WriteAllBytes(arquivo, New Byte(tamanho - 1) {})
        Using conn = Conexao.Abrir()
            conn.Open()
            ArquivoBrutoImportacao.GarantirEstrutura(conn, Nothing)
            ' Nothing is passed for the transaction, so both calls run on the bare open
            ' connection.
            ArquivoBrutoImportacao.RegistrarArquivo(conn, Nothing, clienteId, planilhaId, arquivo, "EXCEL")
        End Using
        IO.File.Delete(arquivo)
    End Sub

    <Fact>
    Public Sub ConsultaImportacaoComPesquisaEFiltrosDeColuna()
        Dim cli = NovoCliente()
        ' The headers include " Valor " padded with spaces and a second "data" that differs only
        ' in case. The grid shows them as "Valor" and "data (2)".
        NovaImportacao(cli.Id, Tabela({"Data", " Valor ", "data", "Descrição"},
            New Object() {"2024-03-05", "R$ 1.234,56", "x", "Aluguel março"},
            New Object() {"2024-04-10", "R$ 99,90", "y", "Energia"},
            New Object() {"2024-05-20", "R$ 1.500,00", "z", "Aluguel maio"}))

        Using d As New Dialogos(), tela = Abrir(New frmDadosImportados(cli.Id, cli.Nome))
            Dim grade = Campo(Of DataGridView)(tela, "dgvDados")
            ' Returns the "Nº Linha" value of each row left in the grid, that is, the rows that
            ' survive the search and the filters.
            Dim linhas = Function() grade.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CInt(r.Cells("Nº Linha").Value)).ToArray()
            Campo(Of ComboBox)(tela, "cboImportacao").SelectedIndex = 0
            ' The load handler is called directly after the selection is set.
            Chamar(tela, "ImportacaoAlterada", Nothing, EventArgs.Empty)
            Dim primeira = grade.Rows(0).Cells
            Assert.Equal({"2024-03-05", "R$ 1.234,56", "x", "Aluguel março"}, {"Data", "Valor", "data (2)", "Descrição"}.Select(Function(c) CStr(primeira(c).Value)))

            ' "MAIO" matches "Aluguel maio" despite the case difference, so only row 3 remains;
            ' clearing the box restores all rows.
            Campo(Of TextBox)(tela, "txtPesquisa").Text = "MAIO"
            Assert.Equal({3}, linhas())
            Campo(Of TextBox)(tela, "txtPesquisa").Text = ""

            ' Energia is unchecked first. With the finder set to "maio", item 0 is "Aluguel maio",
            ' which is then unchecked. Clearing the finder leaves only "Aluguel março" checked, so
            ' row 1 survives.
            Filtrar(d, tela, "Descrição", Sub(f)
                                              Dim lista = Campo(Of CheckedListBox)(f, "lista")
                                              lista.SetItemChecked(lista.Items.IndexOf("Energia"), False)
                                              Campo(Of TextBox)(f, "txtLocalizar").Text = "maio"
                                              lista.SetItemChecked(0, False)
                                              Campo(Of TextBox)(f, "txtLocalizar").Text = ""
                                          End Sub)
            Assert.Equal({1}, linhas())
            ' A column with an active filter gets "▼ " in front of its header text.
            Assert.Equal("▼ Descrição", grade.Columns("Descrição").HeaderText)

            Clicar(tela, "LimparTodosFiltros")
            ' The bounds are read in Brazilian number format, and the "R$" prefix is optional. The
            ' range 1000 to 1400 keeps 1234,56 (row 1) and drops 99,90 and 1500,00.
            Filtrar(d, tela, "Valor", Sub(f) Avancado(f, "Entre", "R$ 1.000,00", "1.400,00"))
            Assert.Equal({1}, linhas())
            Clicar(tela, "LimparTodosFiltros")
            ' VB date literals are month/day. The range 1 April to 20 May 2024 keeps 10 April and
            ' 20 May, so the end date is inclusive.
            Filtrar(d, tela, "Data", Sub(f) Avancado(f, "Entre", #4/1/2024#, #5/20/2024#))
            Assert.Equal({2, 3}, linhas())
            ' This filter adds to the date filter on another column. Of rows 2 and 3, only
            ' "Aluguel maio" begins with "aluguel" when case is ignored.
            Filtrar(d, tela, "Descrição", Sub(f) Avancado(f, "Começa com", "aluguel", ""))
            Assert.Equal({3}, linhas())
            Clicar(tela, "LimparTodosFiltros")
            Assert.Equal({1, 2, 3}, linhas())
            ' Every step of this test, including the filters, must pass without raising a message.
            Assert.Empty(d.Mensagens)
        End Using
    End Sub

    <Fact>
    Public Sub FiltroAvancadoRecusaValoresInvalidos()
        ' Opens a fresh filter form over the given values and applies an advanced filter. It
        ' returns the last message when FiltroAvancado stays Nothing, and otherwise the two parsed
        ' bounds.
        Dim aplicar = Function(valores As String(), operador As String, v1 As Object, v2 As Object) As Object
                          Using d As New Dialogos(), f = Abrir(New frmFiltroColuna("C", valores.ToList(), Nothing, Nothing))
                              Avancado(f, operador, v1, v2)
                              Clicar(f, "AplicarClicado")
                              Return If(f.FiltroAvancado Is Nothing, d.UltimaMensagem, New Object() {f.FiltroAvancado.Valor1, f.FiltroAvancado.Valor2})
                          End Using
                      End Function
        ' Numeric values make the filter numeric. The single "Luz" makes it a text filter and
        ' "2024-03-05" a date filter, as the message prefixes show.
        Dim numeros = {"R$ 1.234,56", "10"}

        ' A value of only blanks is treated as no text.
        Assert.Equal("Filtro de texto: Informe o texto que deseja filtrar.", aplicar({"Luz"}, "Contém", " ", ""))
        Assert.Equal("Filtro numérico: Informe um primeiro valor numérico válido.", aplicar(numeros, "Entre", "abc", "1"))
        Assert.Equal("Filtro numérico: Informe um segundo valor numérico válido.", aplicar(numeros, "Entre", "1", "x"))
        ' Without a decimal comma, "1.300" is read as a value below 1234,56 and is rejected;
        ' "1.300,00" in the next check is read as 1300.
        Assert.Equal("Filtro numérico: O primeiro valor deve ser menor ou igual ao segundo.", aplicar(numeros, "Entre", "R$ 1.234,56", "1.300"))
        ' Accepted bounds are Decimal, so 1234.56D and 1300D must match exactly.
        Assert.Equal(New Object() {1234.56D, 1300D}, DirectCast(aplicar(numeros, "Entre", "R$ 1.234,56", "1.300,00"), Object()))
        ' The later date comes first here (1 May, then 1 April), so the order check rejects it.
        Assert.Equal("Filtro de data: A primeira data deve ser anterior ou igual à segunda data.", aplicar({"2024-03-05"}, "Entre", #5/1/2024#, #4/1/2024#))
    End Sub

    <Fact>
    Public Sub FiltroMostradoComoDialogoFicaAbertoComAsEscolhasAposValorRecusado()
        ' Here the form is shown as a real dialog, and Modal runs the callback while it is open.
        Using d As New Dialogos(), f As New frmFiltroColuna("C", {"10", "20", "30"}.ToList(), Nothing, Nothing)
            Modal(d, f, Sub(tela)
                            Dim fechou = False
                            AddHandler tela.FormClosing, Sub() fechou = True
                            Campo(Of CheckedListBox)(tela, "lista").SetItemChecked(0, False)
                            Avancado(tela, "Maior que", "abc", "")
                            ' After the rejected "abc", the form must stay open and keep the
                            ' unchecked item and the operator.
                            tela.AcceptButton.PerformClick()
                            Assert.Equal("Filtro numérico: Informe um primeiro valor numérico válido.", d.UltimaMensagem)
                            Assert.False(fechou)

                            Campo(Of TextBox)(tela, "txtValor1").Text = "15"
                            ' With 15 valid, the accept closes the dialog with OK. Item "10" stays
                            ' unchecked, so only 20 and 30 are selected.
                            tela.AcceptButton.PerformClick()
                        End Sub)
            Assert.Equal(DialogResult.OK, f.DialogResult)
            ' The values are sorted before comparing, so the order of ValoresSelecionados is not
            ' part of the test.
            Assert.Equal({"20", "30"}, f.ValoresSelecionados.OrderBy(Function(v) v))
            Assert.Equal(15D, f.FiltroAvancado.Valor1)
        End Using
    End Sub

    <Fact>
    Public Sub ExcluiImportacaoEOQueDelaDependeNumaTransacao()
        Dim cli = NovoCliente()
        ' Two imports are made and only the first gets dependents and is deleted. The second keeps
        ' the combo at one item afterwards.
        Dim id = NovaImportacao(cli.Id, Tabela({"A"}, New Object() {"1"}))
        NovaImportacao(cli.Id, Tabela({"A"}, New Object() {"2"}))
        Original(cli.Id, id, 10)
        Dim conta = Escalar("INSERT INTO tb_plano_contas(cliente_id, classificacao, nome_conta) VALUES(@p0, '1', 'Caixa'); SELECT CAST(SCOPE_IDENTITY() AS int);", cli.Id)
        Escalar("INSERT INTO tb_regras_classificacao(cliente_id, planilha_id, nome_coluna, valor_coluna, plano_conta_id) VALUES(@p0, @p1, 'A', '1', @p2)", cli.Id, id, conta)
        Escalar("INSERT INTO tb_planilha_colunas_config(cliente_id, planilha_id, nome_coluna) VALUES(@p0, @p1, 'A')", cli.Id, id)
        ' A row of another client that still points at the import makes the last DELETE fail.
        Escalar("INSERT INTO tb_lancamentos_classificados(cliente_id, planilha_id, numero_linha) VALUES(@p0, @p1, 1)", NovoCliente().Id, id)
        ' Sums every row that depends on the import, plus 10 for each EXCLUSAO history event. A
        ' result of 8 means all rows are still there and no event was logged; 10 means no rows are
        ' left and one event was logged.
        Dim restantes = Function() CInt(Escalar("SELECT (SELECT COUNT(*) FROM tb_importacao_arquivos_brutos WHERE planilha_id=@p0) + (SELECT COUNT(*) FROM tb_regras_classificacao WHERE planilha_id=@p0) + " &
            "(SELECT COUNT(*) FROM tb_planilha_colunas_config WHERE planilha_id=@p0) + (SELECT COUNT(*) FROM tb_lancamentos_classificados WHERE planilha_id=@p0) + (SELECT COUNT(*) FROM tb_planilha_campos WHERE planilha_id=@p0) + " &
            "(SELECT COUNT(*) FROM tb_planilha_linhas WHERE planilha_id=@p0) + (SELECT COUNT(*) FROM tb_planilhas_importadas WHERE id=@p0) + 10 * (SELECT COUNT(*) FROM tb_importacao_historico WHERE planilha_id=@p0 AND evento='EXCLUSAO')", id))

        Using d As New Dialogos(), tela = Abrir(New frmDadosImportados(cli.Id, cli.Nome))
            Campo(Of ComboBox)(tela, "cboImportacao").SelectedValue = id
            Chamar(tela, "ImportacaoAlterada", Nothing, EventArgs.Empty)
            Clicar(tela, "ExcluirImportacao")
            ' The failed DELETE cancels the whole deletion, and no earlier step stays applied.
            Assert.StartsWith("Erro na exclusão: A exclusão foi cancelada", d.UltimaMensagem)
            Assert.Equal(8, restantes())

            ' Only the other client's row is removed; the import's own dependents remain for the
            ' deletion to clear.
            Escalar("DELETE FROM tb_lancamentos_classificados WHERE planilha_id=@p0 AND cliente_id<>@p1", id, cli.Id)
            Clicar(tela, "ExcluirImportacao")
            Assert.Equal("Exclusão concluída: Importação e dados relacionados excluídos com sucesso.", d.UltimaMensagem)
            Assert.Equal(10, restantes())
            ' After a successful deletion the combo is reloaded, so only the second import is
            ' left.
            Assert.Equal(1, Campo(Of ComboBox)(tela, "cboImportacao").Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ConfiguraColunasComUmValorEUmaData()
        Dim cli = NovoCliente()
        ' Some cells are empty on purpose. The grid shows two samples per column taken from
        ' non-empty cells, such as "10,00|20,00" for Valor, skipping the blank third row.
        NovaImportacao(cli.Id, Tabela({"Valor", "Data", "Histórico", "Valor Total"},
            New Object() {"10,00", "", "Aluguel", "10"},
            New Object() {"20,00", "2024-03-05", "Luz", "20"},
            New Object() {"", "2024-04-10", "", "30"}))

        Using d As New Dialogos(), tela = Abrir(New frmConfigurarColunas With {.ClienteIdPreSelecionado = cli.Id})
            Dim grade = tela.dgvColunas
            ' Joins every cell of each grid row with "|", so each assertion checks the whole row.
            Dim linhas = Function() grade.Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) c.Value))).ToArray()
            tela.cboPlanilha.SelectedIndex = 0
            tela.btnCarregarColunas.PerformClick()
            ' Before any configuration, each column is Texto with no function, ordered
            ' alphabetically with ordem 1 to 4.
            Assert.Equal({"Data|Data|Texto|Nenhuma|True|False|False|1|True|2024-03-05|2024-04-10",
                          "Histórico|Histórico|Texto|Nenhuma|True|False|False|2|True|Aluguel|Luz",
                          "Valor|Valor|Texto|Nenhuma|True|False|False|3|True|10,00|20,00",
                          "Valor Total|Valor Total|Texto|Nenhuma|True|False|False|4|True|10|20"}, linhas())

            tela.sugerirConfig.PerformClick()
            ' The suggestion gives the Valor function to both "Valor" and "Valor Total", so saving
            ' fails the exactly-one check.
            tela.btnSalvarConfiguracao.PerformClick()
            Assert.Equal("Configuração das colunas: Defina exatamente uma coluna com a função Valor.", d.UltimaMensagem)
            grade.Rows(3).Cells("colFuncaoCampo").Value = "Nenhuma"
            ' Clearing "Valor Total" leaves one Valor column. Clearing "Data" leaves none with the
            ' Data function, which makes the second check fire.
            grade.Rows(0).Cells("colFuncaoCampo").Value = "Nenhuma"
            tela.btnSalvarConfiguracao.PerformClick()
            Assert.Equal("Configuração das colunas: Defina exatamente uma coluna com a função Data.", d.UltimaMensagem)
            grade.Rows(0).Cells("colFuncaoCampo").Value = "Data"
            grade.Rows(1).Cells("colNomeExibicao").Value = "Hist"
            ' Ordem 0 puts "Valor" ahead of "Data" (1) when the grid is reloaded.
            grade.Rows(2).Cells("colOrdem").Value = "0"
            tela.btnSalvarConfiguracao.PerformClick()
            Assert.Equal("Configurar colunas: Configuração das colunas salva com sucesso.", d.UltimaMensagem)

            tela.btnCarregarColunas.PerformClick()
            ' On reload each column type follows its function. "Valor Total" keeps the Número type
            ' from the suggestion but no function, and "Histórico" keeps the display name "Hist".
            Assert.Equal({"Valor|Valor|Número|Valor|True|False|False|0|True|10,00|20,00",
                          "Data|Data|Data|Data|True|False|True|1|True|2024-03-05|2024-04-10",
                          "Histórico|Hist|Texto|Descrição|True|True|False|2|True|Aluguel|Luz",
                          "Valor Total|Valor Total|Número|Nenhuma|True|False|False|4|True|10|20"}, linhas())
        End Using
    End Sub

    <Fact>
    Public Sub HistoricoCompletaImportacoesAntigasEMostraOriginais()
        Dim cli = NovoCliente()
        NovaImportacao(cli.Id, Tabela({"A"}, New Object() {"1"}))
        ' Its history rows are removed and it gets an .ofx name. Opening the history must then add
        ' an IMPORTACAO event marked EXISTENTE with type OFX.
        Dim antiga = NovaImportacao(cli.Id, Tabela({"A", "B"}, New Object() {"1", "2"}, New Object() {"3", "4"}))
        Escalar("DELETE FROM tb_importacao_historico WHERE planilha_id=@p0; UPDATE tb_planilhas_importadas SET nome_arquivo='extrato.ofx' WHERE id=@p0", antiga)
        ' 1572864 bytes is 1.5 × 1048576, shown as "1.50" MB.
        Original(cli.Id, antiga, 1572864)

        ' The screen opens twice. The second time there must still be 2 rows and "2 evento(s)", so
        ' the added event is not added again.
        For vez = 1 To 2
            Using d As New Dialogos(), tela = Abrir(New frmHistoricoImportacoes(cli.Id, cli.Nome))
                Dim grade = Campo(Of DataGridView)(tela, "grid")
                Assert.Equal(2, grade.Rows.Count)
                Dim linha = grade.Rows.Cast(Of DataGridViewRow)().Single(Function(r) r.Cells("Arquivo").Value = "extrato.ofx")
                ' InvariantCulture keeps the decimal point in "1.50" whatever culture the test
                ' runs under.
                Assert.Equal({"IMPORTACAO", "EXISTENTE", "OFX", "2", "2", "1", "1.50"},
                             {"Evento", "Situação", "Tipo", "Linhas", "Colunas", "Originais preservados", "Tamanho MB"}.Select(Function(c) Convert.ToString(linha.Cells(c).Value, Globalization.CultureInfo.InvariantCulture)))
                Assert.Equal("2 evento(s) registrado(s)", Campo(Of Label)(tela, "lblResumo").Text)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub CentralDeRelatoriosMostraIndicadoresDoPeriodo()
        Dim cli = NovoCliente()
        Dim atual = NovaImportacao(cli.Id, Tabela({"A"}, New Object() {"1"}, New Object() {"2"}, New Object() {"3"}))
        Dim antiga = NovaImportacao(cli.Id, Tabela({"A"}, New Object() {"4"}))
        ' Backdating this import leaves it outside the starting period, so the first figures count
        ' one import with three rows.
        Escalar("UPDATE tb_planilhas_importadas SET data_importacao='2020-02-10' WHERE id=@p0", antiga)
        Dim conta = Escalar("INSERT INTO tb_plano_contas(cliente_id, classificacao, nome_conta) VALUES(@p0, '1', 'Caixa'); SELECT CAST(SCOPE_IDENTITY() AS int);", cli.Id)
        ' Row 1 is classified, so the first figures show 1 classified and 2 pending.
        Escalar("UPDATE tb_lancamentos_classificados SET status_classificacao='CLASSIFICADO', plano_conta_id=@p1 WHERE planilha_id=@p0 AND numero_linha=1", atual, conta)

        Using d As New Dialogos(), tela = Abrir(New frmCentralRelatorios(cli.Id, cli.Nome))
            Dim indicadores = Function() String.Join(" ", {"lblImportacoes", "lblLinhas", "lblClassificados", "lblPendentes", "lblPlano", "lblDre"}.Select(Function(n) Campo(Of Label)(tela, n).Text))
            Dim grade = Campo(Of DataGridView)(tela, "dgvImportacoes")
            ' In order: 1 import, 3 rows, 1 classified, 2 pending, 1 plan account, 0 DRE.
            Assert.Equal("1 3 1 2 1 0", indicadores())
            Assert.Equal({"3", "1", "1", "2"}, {"Linhas", "Colunas", "Classificados", "Pendentes"}.Select(Function(c) grade.Rows(0).Cells(c).Value.ToString()))

            Campo(Of DateTimePicker)(tela, "dtpInicial").Value = #1/1/2020#
            Chamar(tela, "CarregarResumo")
            ' From 1 January 2020 both imports count: 2 imports, 4 rows, 1 classified and 3
            ' pending.
            Assert.Equal("2 4 1 3 1 0", indicadores())
            Assert.Equal(2, grade.Rows.Count)

            ' A start date a month after today is later than the end date, so the summary is
            ' rejected and the grid keeps its 2 rows.
            Campo(Of DateTimePicker)(tela, "dtpInicial").Value = Today.AddMonths(1)
            Chamar(tela, "CarregarResumo")
            Assert.Equal("Período inválido: A data inicial deve ser anterior ou igual à data final.", d.UltimaMensagem)
            Assert.Equal(2, grade.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub EstruturaDaDreSugereEGuardaGrupos()
        Dim cli = NovoCliente()
        Dim ids As New Dictionary(Of String, Object)
        For Each c In {"3", "3.1", "3.1.1", "3.1.1.01", "3.1.1.02", "3.1.2.01", "3.2.1.01", "3.2.3.01", "3.9.01"}
            Dim pai = {"3.1.1", "3.1", "3"}.FirstOrDefault(Function(p) c.StartsWith(p & "."))
            ids(c) = Escalar("INSERT INTO tb_plano_contas(cliente_id, classificacao, nome_conta, conta_pai_id) VALUES(@p0, @p1, @p1, @p2); SELECT CAST(SCOPE_IDENTITY() AS int);", cli.Id, c, If(pai Is Nothing, DBNull.Value, ids(pai)))
        Next
        Dim receita = Escalar("INSERT INTO tb_dre_grupos(cliente_id, nome_grupo) VALUES(@p0, 'Receita Bruta'); SELECT CAST(SCOPE_IDENTITY() AS int);", cli.Id)
        Dim despesas = Escalar("INSERT INTO tb_dre_grupos(cliente_id, nome_grupo) VALUES(@p0, 'Despesas Operacionais'); SELECT CAST(SCOPE_IDENTITY() AS int);", cli.Id)

        Using d As New Dialogos(), tela = Abrir(New frmConfigurarDRE(cli.Id, cli.Nome))
            Dim linha = Function(c As String) tela.dgvContasDRE.Rows.Cast(Of DataGridViewRow)().Single(Function(r) r.Cells("colClassificacao").Value = c)
            Dim estado = Function(c As String) String.Join("|", {"colTipoConta", "colGrupoDRE", "colOrdem", "colExibirDetalhe", "colAtivo", "colSituacao"}.Select(Function(n) linha(c).Cells(n).Value))
            ' Accounts with children are SUPERIOR and ORGANIZADORA with no group; leaves start as
            ' ANALÍTICA and PENDENTE.
            Assert.Equal("SUPERIOR|-- Não definido --|0|True|True|ORGANIZADORA", estado("3.1.1"))
            Assert.Equal("ANALÍTICA|-- Não definido --|0|True|True|PENDENTE", estado("3.1.1.01"))

            tela.btnClassificarAutomaticamente.PerformClick()
            Assert.StartsWith("Classificação concluída: 4 conta(s)", d.UltimaMensagem)
            Assert.Equal("SUPERIOR|-- Não definido --|0|True|True|ORGANIZADORA", estado("3.1.1"))
            Assert.Equal("ANALÍTICA|Receita Bruta|10|True|True|CONFIGURADA", estado("3.1.1.01"))
            Assert.Equal("ANALÍTICA|Receita Bruta|20|True|True|CONFIGURADA", estado("3.1.1.02"))
            Assert.Equal("ANALÍTICA|Despesas Operacionais|10|True|True|CONFIGURADA", estado("3.2.1.01"))
            Assert.Equal("ANALÍTICA|Despesas Operacionais|20|True|True|CONFIGURADA", estado("3.2.3.01"))
            Assert.Equal("ANALÍTICA|-- Não definido --|0|True|True|PENDENTE", estado("3.1.2.01"))

            ' A group is chosen as the combo cell hands it over under Mono: by the text the user picks.
            linha("3.9.01").Cells("colGrupoDRE").Value = "Despesas Operacionais"
            linha("3.9.01").Cells("colOrdem").Value = "5"
            linha("3.9.01").Cells("colExibirDetalhe").Value = False
            linha("3.1.1.02").Cells("colGrupoDRE").Value = "Despesas Operacionais"
            linha("3.1.1.02").Cells("colAtivo").Value = False
            tela.btnSalvar.PerformClick()
            Assert.Equal($"Configuração salva: 5 conta(s) configurada(s).{vbLf}1 conta(s) permanecem pendentes.", d.UltimaMensagem.Replace(vbCr, ""))
            Assert.Equal("ANALÍTICA|Despesas Operacionais|5|False|True|CONFIGURADA", estado("3.9.01"))
            Assert.Equal("ANALÍTICA|Despesas Operacionais|20|True|False|CONFIGURADA", estado("3.1.1.02"))
            ' The stored group id is checked too, so the save is confirmed by the data and not
            ' only by the grid text.
            Assert.Equal(despesas, Escalar("SELECT dre_grupo_id FROM tb_dre_configuracao_contas WHERE plano_conta_id = @p0", ids("3.1.1.02")))
        End Using
    End Sub

End Class
