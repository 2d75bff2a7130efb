''' <summary>
''' Tests the chart of accounts screen. One test applies the model chart twice on top of an account
''' the user already added, then checks the account count, the seven DRE groups and, after automatic
''' DRE classification, that every leaf account has a group. The other test covers validation,
''' parent links set regardless of insertion order, edit and deactivation. It also checks which
''' accounts the manual classification screen offers.
''' </summary>
Public Class PlanoContasTestes

    Private Shared Sub Incluir(tela As frmPlanoContas, classificacao As String, nome As String)
        tela.txtClassificacao.Text = classificacao
        tela.txtNome.Text = nome
        tela.btnSalvar.PerformClick()
    End Sub

    ''' <summary>
    ''' Single makes the lookup fail unless exactly one row has that classification.
    ''' </summary>
    Private Shared Function Linha(tela As frmPlanoContas, classificacao As String) As DataGridViewRow
        Return tela.dgvContas.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Classificação").Value) = classificacao)
    End Function

    ''' <summary>
    ''' Opens the manual classification screen for the client and returns the account descriptions
    ''' its combo offers.
    ''' </summary>
    Private Shared Function ContasDaClassificacaoManual(clienteId As Integer) As String()
        Using tela = Abrir(New frmClassificacaoManual With {.ClienteIdPreSelecionado = clienteId})
            Return tela.cboContaPlano.Items.Cast(Of DataRowView)().Select(Function(r) CStr(r("descricao"))).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub ModeloAplicadoDuasVezesDeixaUmaCopiaDasContasEDosGruposQueASugestaoDaDreUsa()
        Dim c = NovoCliente()
        Using d As New Dialogos(), tela = Abrir(New frmPlanoContas With {.ClienteIdPreSelecionado = c.Id})
            Assert.False(tela.cboCliente.Enabled)
            Incluir(tela, "3.1.1", "Receitas do cliente")
            tela.btnUtilizarModelo.PerformClick()
            ' The second application adds nothing, as its message reports 0 accounts.
            tela.btnUtilizarModelo.PerformClick()
            Assert.Contains("Modelo aplicado: 0 conta(s)", d.UltimaMensagem)
            Assert.Equal("3.1.1 - Receitas do cliente", Linha(tela, "3.1.1.01").Cells("Conta superior").Value)
        End Using

        Dim modelo = IO.File.ReadAllLines(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(frmPlanoContas).Assembly.Location), "Modelos", "PlanoContasModelo.csv"))
        ' One account per line of the model file, header excluded, with no copies from the second
        ' application.
        Assert.Equal(modelo.Length - 1, CInt(Escalar("SELECT COUNT(*) FROM tb_plano_contas WHERE cliente_id = @p0", c.Id)))
        Dim grupos = {"Receita Bruta", "Deduções da Receita", "Custos das Vendas - CMV", "Despesas Operacionais", "Resultado Financeiro", "Outras Receitas Operacionais", "Resultado Não Operacional"}
        Assert.Equal(7, CInt(Escalar("SELECT COUNT(*) FROM tb_dre_grupos WHERE cliente_id = @p0", c.Id)))
        For i = 0 To 6
            ' ordem runs 10, 20 … 70, and soma_no_resultado is true only for Receita Bruta and
            ' Outras Receitas Operacionais.
            Assert.Equal(i = 0 OrElse i = 5, Escalar("SELECT soma_no_resultado FROM tb_dre_grupos WHERE cliente_id = @p0 AND nome_grupo = @p1 AND ordem = @p2", c.Id, grupos(i), (i + 1) * 10))
        Next

        Using d As New Dialogos(), dre = Abrir(New frmConfigurarDRE(c.Id, c.Nome))
            Clicar(dre, "btnClassificarAutomaticamente_Click")
        End Using
        ' After automatic classification, every account with no child accounts belongs to a DRE
        ' group.
        Assert.Equal(0, CInt(Escalar("SELECT COUNT(*) FROM tb_plano_contas p WHERE cliente_id = @p0 AND NOT EXISTS (SELECT 1 FROM tb_plano_contas f WHERE f.conta_pai_id = p.id) AND NOT EXISTS (SELECT 1 FROM tb_dre_configuracao_contas g WHERE g.plano_conta_id = p.id)", c.Id)))
    End Sub

    <Fact>
    Public Sub ContaIncluidaFicaAnaliticaSobASuperiorEDesativadaSaiDaClassificacaoManual()
        Dim c = NovoCliente()
        Using d As New Dialogos(), tela = Abrir(New frmPlanoContas With {.ClienteIdPreSelecionado = c.Id})
            ' A classification of a single space is refused like a missing one.
            Incluir(tela, " ", "Sem classificação")
            Assert.Contains("Informe a classificação e o nome da conta.", d.UltimaMensagem)
            Incluir(tela, "3.2.1.99", "")
            Assert.Contains("Informe a classificação e o nome da conta.", d.UltimaMensagem)
            Assert.Equal(0, tela.dgvContas.Rows.Count)

            ' The child is added before its parents, yet it is still linked to 3.2.1 once that
            ' account exists.
            Incluir(tela, "3.2.1.99", "Despesas diversas")
            Incluir(tela, "3.2", "Despesas")
            Incluir(tela, "3.2.1", "Administrativas")
            Assert.Equal("3.2.1 - Administrativas", Linha(tela, "3.2.1.99").Cells("Conta superior").Value)
            Assert.Equal({"3.2.1.99 - Despesas diversas"}, ContasDaClassificacaoManual(c.Id))

            ' The row is looked up again by classification rather than by a stored index.
            Chamar(tela, "dgvContas_CellDoubleClick", Nothing, New DataGridViewCellEventArgs(0, Linha(tela, "3.2.1.99").Index))
            tela.txtNome.Text = "Outras despesas"
            tela.btnSalvar.PerformClick()
            Assert.Contains("Conta atualizada com sucesso.", d.UltimaMensagem)
            Chamar(tela, "dgvContas_CellDoubleClick", Nothing, New DataGridViewCellEventArgs(0, Linha(tela, "3.2.1.99").Index))
            tela.btnDesativar.PerformClick()
            Assert.Contains("Conta desativada com sucesso.", d.UltimaMensagem)
            Assert.Equal("Não", Linha(tela, "3.2.1.99").Cells("Ativa").Value)
        End Using
        ' With its only child deactivated, 3.2.1 now takes the leaf's place in the manual
        ' classification list.
        Assert.Equal({"3.2.1 - Administrativas"}, ContasDaClassificacaoManual(c.Id))
    End Sub

End Class
