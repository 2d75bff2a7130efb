''' <summary>
''' Tests DRE generation for a chosen client and month range, using data inserted straight into the
''' tables. The setup creates one import, two groups in display order, three accounts of which only
''' two have a group, and seven entries that differ by period, account and status. The worked totals
''' show which entries count. A second test checks that a reversed month range is refused and leaves
''' the grid empty.
''' </summary>
Public Class DreTestes

    ''' <summary>
    ''' Appends a SCOPE_IDENTITY select, so the SQL passed in must be a single INSERT that creates
    ''' one identity row.
    ''' </summary>
    Private Shared Function Id(sql As String, ParamArray valores As Object()) As Integer
        Return CInt(Escalar(sql & "; SELECT CAST(SCOPE_IDENTITY() AS int);", valores))
    End Function

    ''' <summary>
    ''' Sets the client and the month range before the form is opened, so the screen starts on them.
    ''' The call is qualified because this class's own Abrir hides the shared one by name.
    ''' </summary>
    Private Shared Function Abrir(clienteId As Integer, inicial As Date, final As Date) As frmDRE
        Dim tela As New frmDRE() With {.ClienteIdPreSelecionado = clienteId}
        tela.DataInicialPreSelecionada = inicial
        tela.DataFinalPreSelecionada = final
        Return Apoio.Abrir(tela)
    End Function

    <Fact>
    Public Sub SomaOsClassificadosDoPeriodoPorMesGrupoEContaComTotalEResultado()
        Dim c = NovoCliente().Id
        ' The values mix formats: "R$ 1.000,50" with a thousands dot and decimal comma, plain
        ' integers, and "-300.25" with a decimal point.
        Dim p = NovaImportacao(c, Tabela({"DT", "VLR"},
            {"2024-01-10", "R$ 1.000,50"}, {"2024-02-05", "2000"}, {"2024-01-20", "-300.25"},
            {"2024-02-15", "-100"}, {"2024-03-01", "500"}, {"2024-01-12", "999"}, {"2024-01-13", "777"}))
        Escalar("INSERT INTO tb_planilha_colunas_config(cliente_id, planilha_id, nome_coluna, funcao_campo) VALUES(@p0, @p1, 'DT', 'DATA'), (@p0, @p1, 'VLR', 'VALOR')", c, p)
        ' ordem 1 places Receitas before Despesas in the grid.
        Dim despesas = Id("INSERT INTO tb_dre_grupos(cliente_id, nome_grupo, ordem, soma_no_resultado) VALUES(@p0, 'Despesas', 2, 0)", c)
        Dim receitas = Id("INSERT INTO tb_dre_grupos(cliente_id, nome_grupo, ordem, soma_no_resultado) VALUES(@p0, 'Receitas', 1, 1)", c)
        Dim contas As New List(Of Integer)
        ' Account 3.3 is given no DRE group below, so its entry never reaches the statement.
        For Each cl In {"3.1", "3.2", "3.3"}
            contas.Add(Id("INSERT INTO tb_plano_contas(cliente_id, classificacao, nome_conta) VALUES(@p0, @p1, @p2)", c, cl, "Conta " & cl))
        Next
        ' exibir_detalhe = 1 only for 3.1, so only Receitas shows an account line under it.
        Escalar("INSERT INTO tb_dre_configuracao_contas(cliente_id, plano_conta_id, dre_grupo_id, exibir_detalhe) VALUES(@p0, @p1, @p2, 1), (@p0, @p3, @p4, 0)", c, contas(0), receitas, contas(1), despesas)
        ' Each pair is (numero_linha, index into contas). Row 5 falls in March, outside the range;
        ' row 6 goes to 3.3, which has no group; row 7 is written as PENDENTE.
        For Each l In {({1, 0}), ({2, 0}), ({3, 1}), ({4, 1}), ({5, 0}), ({6, 2}), ({7, 0})}
            Escalar("INSERT INTO tb_lancamentos_classificados(cliente_id, planilha_id, numero_linha, plano_conta_id, status_classificacao) VALUES(@p0, @p1, @p2, @p3, @p4)",
                    c, p, l(0), contas(l(1)), If(l(0) = 7, "PENDENTE", "CLASSIFICADO"))
        Next

        Using d As New Dialogos(), tela = Abrir(c, #1/1/2024#, #2/1/2024#)
            tela.btnGerar.PerformClick()
            ' One column per month from 01/2024 to 02/2024, plus Total.
            Assert.Equal({"Demonstrativo", "01/2024", "02/2024", "Total"}, tela.dgvDre.Columns.Cast(Of DataGridViewColumn)().Select(Function(col) col.HeaderText))
            Dim linhas = tela.dgvDre.Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join(" ", r.Cells.Cast(Of DataGridViewCell)().Select(Function(x) Convert.ToString(x.Value, Globalization.CultureInfo.InvariantCulture).Trim())))
            ' Worked example: Jan 1000.50 − 300.25 = 700.25 and Feb 2000 − 100 = 1900, which gives
            ' a total of 2600.25.
            Assert.Equal({"Receitas 1000.50 2000 3000.50", "3.1 - Conta 3.1 1000.50 2000 3000.50",
                          "Despesas -300.25 -100 -400.25", "Resultado 700.25 1900 2600.25"}, linhas)
            ' A successful generation shows no message box.
            Assert.Empty(d.Mensagens)
        End Using
    End Sub

    <Fact>
    Public Sub RecusaPeriodoComOsMesesInvertidos()
        Using d As New Dialogos(), tela = Abrir(NovoCliente().Id, #3/1/2024#, #1/1/2024#)
            tela.btnGerar.PerformClick()
            Assert.Contains("O mês final deve ser igual ou posterior ao mês inicial.", d.UltimaMensagem)
            Assert.Equal(0, tela.dgvDre.Rows.Count)
        End Using
    End Sub

End Class
