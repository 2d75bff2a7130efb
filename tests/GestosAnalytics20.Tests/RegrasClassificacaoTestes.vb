''' <summary>
''' Covers the screen that keeps one classification rule per value of a marked column, and the run
''' that applies stored rules to an import's entries. Rows are inserted with parameterized SQL
''' through Escalar, the forms are driven by calling their handlers by name, and results are read
''' back from the tables. The first test saves a rule from frmRegrasClassificacao and then removes
''' it by clearing the cell. The second inserts rules directly, then checks on
''' frmClassificarPlanilha that matching ignores case and that a second run keeps a row classified
''' by hand.
''' </summary>
Public Class RegrasClassificacaoTestes

    ''' <summary>
    ''' Inserts a plan-of-accounts row whose classification is also its name and returns the new
    ''' identity. A pai of Nothing becomes DBNull, so the account has no parent; passing another
    ''' Conta result as pai builds a hierarchy.
    ''' </summary>
    Private Shared Function Conta(clienteId As Integer, classificacao As String, Optional pai As Object = Nothing) As Integer
        Return CInt(Escalar("INSERT INTO tb_plano_contas(cliente_id, classificacao, nome_conta, conta_pai_id) VALUES(@p0, @p1, @p1, @p2); SELECT CAST(SCOPE_IDENTITY() AS int);",
                            clienteId, classificacao, If(pai, DBNull.Value)))
    End Function

    <Fact>
    Public Sub TelaSalvaUmaRegraPorValorComContaDaColunaMarcada()
        Dim c = NovoCliente()
        ' Account "3" is a parent and "3.1" its child; the account combo later lists only "3.1".
        Dim analitica = Conta(c.Id, "3.1", Conta(c.Id, "3"))
        ' The first array is the header. ALFA occurs twice and BETA once, which gives the counts 2
        ' and 1 shown in the grid, with ALFA sorted first.
        Dim planilhaId = NovaImportacao(c.Id, Tabela({"FORNECEDOR"}, {"BETA"}, {"ALFA"}, {"ALFA"}))

        Using d As New Dialogos(), tela = Abrir(New frmRegrasClassificacao With {.ClienteIdPreSelecionado = c.Id, .PlanilhaIdPreSelecionada = planilhaId})
            Assert.False(tela.cboCliente.Enabled)
            ' No column is marked usar_classificacao yet, so the screen reports that there is
            ' none.
            Assert.StartsWith("Nenhuma coluna", tela.lblMensagem.Text)

            ' The column is marked straight in the table, then the sheet selection is committed
            ' again so the screen rereads its columns.
            Escalar("INSERT INTO tb_planilha_colunas_config(cliente_id, planilha_id, nome_coluna, usar_classificacao) VALUES(@p0, @p1, 'FORNECEDOR', 1)", c.Id, planilhaId)
            Clicar(tela, "cboPlanilha_SelectionChangeCommitted")
            tela.cboColuna.SelectedIndex = 0
            Clicar(tela, "cboColuna_SelectionChangeCommitted")

            ' The account column offers an empty entry, meaning no rule, plus one "classificacao -
            ' nome" item for each offered account.
            Assert.Equal({"", "3.1 - 3.1"}, DirectCast(tela.dgvValores.Columns(2), DataGridViewComboBoxColumn).Items.Cast(Of String)())
            Dim linhas = tela.dgvValores.Rows
            Assert.Equal({"ALFA", "2", "BETA", "1"}, {linhas(0).Cells(0).Value, linhas(0).Cells(1).Value, linhas(1).Cells(0).Value, linhas(1).Cells(1).Value}.Select(Function(v) CStr(v)))

            ' Only ALFA gets an account and BETA stays blank, so saving must create exactly one
            ' rule.
            linhas(0).Cells(2).Value = "3.1 - 3.1"
            Clicar(tela, "btnSalvar_Click")
            Assert.EndsWith("Regras salvas com sucesso.", d.UltimaMensagem)
            Const Regras = "SELECT COUNT(*) FROM tb_regras_classificacao WHERE planilha_id = @p0 AND valor_coluna = @p1 AND plano_conta_id = @p2"
            Assert.Equal({1, 0}, {Escalar(Regras, planilhaId, "ALFA", analitica), Escalar(Regras, planilhaId, "BETA", analitica)}.Select(Function(n) CInt(n)))

            ' Reloaded, the value shows its rule's account; cleared and saved, the rule is gone.
            Clicar(tela, "cboColuna_SelectionChangeCommitted")
            ' Committing the column again reloads the grid from the database, so this shows the
            ' stored rule.
            Assert.Equal("3.1 - 3.1", tela.dgvValores.Rows(0).Cells(2).Value)
            tela.dgvValores.Rows(0).Cells(2).Value = ""

            Clicar(tela, "btnSalvar_Click")
            ' With its two conditions replaced by 1 = 1, the query counts every rule of the sheet,
            ' so zero means clearing the cell deleted the rule.
            Assert.Equal(0, CInt(Escalar(Regras.Replace("valor_coluna = @p1 AND plano_conta_id = @p2", "1 = 1"), planilhaId)))
        End Using
    End Sub

    <Fact>
    Public Sub RegrasClassificamAsPendentesSemDistinguirMaiusculasNemTocarNaClassificacaoManual()
        Dim c = NovoCliente()
        Dim c1 = Conta(c.Id, "4.1")
        Dim c2 = Conta(c.Id, "4.2")
        ' Entries are numbered 1 to 4 in this order: ALFA, ALFA, BETA, GAMA.
        Dim planilhaId = NovaImportacao(c.Id, Tabela({"FORNECEDOR", "Valor"}, {"ALFA", "10"}, {"ALFA", "20"}, {"BETA", "30"}, {"GAMA", "40"}))
        ' Text compares as SQL Server's usual collation does: a rule saved for "alfa" takes "ALFA".
        For Each regra In {("alfa", c1), ("BETA", c2)}
            Escalar("INSERT INTO tb_regras_classificacao(cliente_id, planilha_id, nome_coluna, valor_coluna, plano_conta_id) VALUES(@p0, @p1, 'FORNECEDOR', @p2, @p3)", c.Id, planilhaId, regra.Item1, regra.Item2)
        Next

        Using d As New Dialogos(), tela = Abrir(New frmClassificarPlanilha With {.ClienteIdPreSelecionado = c.Id})
            tela.cboPlanilha.SelectedValue = planilhaId
            Clicar(tela, "btnExecutarClassificacao_Click")
            ' Rows 1 and 2 match the "alfa" rule and row 3 matches BETA, so 3 are classified; GAMA
            ' has no rule and stays pending.
            Assert.Equal("Total: 4  |  Classificados: 3  |  Pendentes: 1", tela.lblResumo.Text)

            ' Row 1 is moved by hand to c2 with origin MANUAL, so the second run must leave it as
            ' it is.
            Escalar("UPDATE tb_lancamentos_classificados SET plano_conta_id = @p1, origem_classificacao = 'MANUAL' WHERE planilha_id = @p0 AND numero_linha = 1", planilhaId, c2)
            Clicar(tela, "btnExecutarClassificacao_Click")
            ' Each row becomes "account:origin". Origin falls back to the status and a missing
            ' account to "-", so the unmatched row reads "-:PENDENTE".
            Dim situacao = Enumerable.Range(1, 4).Select(Function(n) CStr(Escalar("SELECT ISNULL(CAST(plano_conta_id AS varchar(10)), '-') + ':' + ISNULL(origem_classificacao, status_classificacao) FROM tb_lancamentos_classificados WHERE planilha_id = @p0 AND numero_linha = @p1", planilhaId, n)))
            Assert.Equal({$"{c2}:MANUAL", $"{c1}:AUTOMATICA", $"{c2}:AUTOMATICA", "-:PENDENTE"}, situacao)

            ' The pending list picks the column imported as "Valor" for its VALOR.
            Clicar(tela, "btnVerPendentes_Click")
            ' Row 4 (GAMA, 40) is the only pending one.
            Assert.Equal("4|40", String.Join("|", {"Linha", "Valor"}.Select(Function(n) tela.dgvResultado.Rows(0).Cells(n).Value)))
        End Using
    End Sub

End Class
