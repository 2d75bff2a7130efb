''' <summary>
''' Tests classification from both sides. One test drives the classification central as a modal
''' dialog: two entries are classified manually on the second tab, then counted in the automatic
''' summary on the first. The other test builds classified data directly in SQL and checks the Power
''' BI preview for the client. Preparar and Classificados create the shared fixtures: an account, a
''' three-row import and, for the preview, column mapping and a DRE group.
''' </summary>
Public Class ClassificacaoTestes

    ''' <summary>An analytic account and an import of three entries (EMISSÃO, VALOR) for the client.</summary>
    Private Shared Function Preparar(clienteId As Integer) As (Conta As Integer, Planilha As Integer)
        ' The INSERT and the SCOPE_IDENTITY select run in one batch, so the new account id comes
        ' back from the same call.
        Dim conta = CInt(Escalar("INSERT INTO tb_plano_contas(cliente_id, classificacao, nome_conta) VALUES(@p0, '3.2.1.01', 'Aluguel'); SELECT CAST(SCOPE_IDENTITY() AS int);", clienteId))
        ' The import's rows are numbered so that numero_linha < 3 selects the first two of these
        ' three entries.
        Return (conta, NovaImportacao(clienteId, Tabela({"EMISSÃO", "VALOR"}, New Object() {"05/01/2024", "100"}, New Object() {"06/01/2024", "50"}, New Object() {"07/01/2024", "30"})))
    End Function

    <Fact>
    Public Sub CentralMostradaComoDialogoClassificaManualmenteOsSelecionadosEOResumoAutomaticoOsConta()
        Dim c = NovoCliente()
        Dim p = Preparar(c.Id)

        ' As the client central shows it: ShowDialog, the buttons pressed as a user would.
        Using d As New Dialogos(), central As New frmCentralClassificacao(c.Id, c.Nome)
            ' Modal runs the lambda while the central is open through ShowDialog, the same way the
            ' client central shows it.
            Modal(d, central,
                  Sub(tela)
                      ' DoEvents after switching tabs lets the hosted screen finish loading before
                      ' its controls are read.
                      tela.abas.SelectedIndex = 1
                      Application.DoEvents()
                      Dim manual = tela.telaManual
                      manual.cboPlanilha.SelectedValue = p.Planilha
                      manual.btnCarregarPendentes.PerformClick()
                      ' Clears the default selection, so exactly the first two pending rows are
                      ' classified.
                      manual.dgvPendentes.ClearSelection()
                      manual.dgvPendentes.Rows(0).Selected = True
                      manual.dgvPendentes.Rows(1).Selected = True

                      ' With no account chosen, the screen refuses to classify and shows a
                      ' message.
                      manual.btnClassificarSelecionados.PerformClick()
                      Assert.Contains("Selecione a conta do plano.", d.UltimaMensagem)

                      manual.cboContaPlano.SelectedValue = p.Conta
                      manual.btnClassificarSelecionados.PerformClick()
                      ' The two classified rows leave the pending grid, leaving one row from the
                      ' three.
                      Assert.Equal(1, manual.dgvPendentes.Rows.Count)

                      tela.abas.SelectedIndex = 0
                      Application.DoEvents()
                      Dim automatica = tela.telaAutomatica
                      automatica.cboPlanilha.SelectedValue = p.Planilha
                      automatica.btnCarregarResumo.PerformClick()
                      ' Worked example: 3 imported rows = 2 classified manually + 1 still pending.
                      Assert.Equal("Total: 3  |  Classificados: 2  |  Pendentes: 1", automatica.lblResumo.Text)

                      ' Cancelar of a hosted screen closes the central it stands in.
                      automatica.btnCancelar.PerformClick()
                  End Sub)
            ' Confirms in the database that both rows were stored as CLASSIFICADO, with MANUAL
            ' origin and the chosen account.
            Assert.Equal(2, CInt(Escalar("SELECT COUNT(*) FROM tb_lancamentos_classificados WHERE planilha_id=@p0 AND numero_linha<3 AND status_classificacao='CLASSIFICADO' AND origem_classificacao='MANUAL' AND plano_conta_id=@p1", p.Planilha, p.Conta)))
        End Using
    End Sub

    ''' <summary>Maps DATA and VALOR, puts the account in a DRE group and classifies the first two entries.</summary>
    Private Shared Function Classificados(clienteId As Integer) As String
        Dim p = Preparar(clienteId)
        ' Maps EMISSÃO as the DATA column and VALOR as the VALOR column, which the preview needs
        ' to show a date and an amount.
        Escalar("INSERT INTO tb_planilha_colunas_config(cliente_id, planilha_id, nome_coluna, funcao_campo) VALUES(@p0, @p1, 'EMISSÃO', 'DATA'), (@p0, @p1, 'VALOR', 'VALOR')", clienteId, p.Planilha)
        Dim grupo = Escalar("INSERT INTO tb_dre_grupos(cliente_id, nome_grupo) VALUES(@p0, 'Despesas Operacionais'); SELECT CAST(SCOPE_IDENTITY() AS int);", clienteId)
        Escalar("INSERT INTO tb_dre_configuracao_contas(cliente_id, plano_conta_id, dre_grupo_id) VALUES(@p0, @p1, @p2)", clienteId, p.Conta, grupo)
        ' Updates only the first two of the rows the import created, so the third stays pending.
        Escalar("UPDATE tb_lancamentos_classificados SET plano_conta_id=@p1, status_classificacao='CLASSIFICADO' WHERE planilha_id=@p0 AND numero_linha<3", p.Planilha, p.Conta)
        ' The file name is returned because each preview line ends with it.
        Return CStr(Escalar("SELECT nome_arquivo FROM tb_planilhas_importadas WHERE id=@p0", p.Planilha))
    End Function

    <Fact>
    Public Sub PreviaDoPowerBIMostraOsClassificadosDoClienteComContaEGrupo()
        Dim c = NovoCliente()
        Dim arquivo = Classificados(c.Id)
        ' A second client with identical data checks that the preview is limited to the chosen
        ' client's rows.
        Classificados(NovoCliente().Id)

        Using tela = Abrir(New frmIntegracaoPowerBI(c.Id, c.Nome))
            Dim linhas = tela.dgvPrevia.Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell)().Select(Function(x) x.Value))).ToList()
            ' Only the two classified rows appear, each with its account, DRE group and source
            ' file; the pending third row is left out.
            Assert.Equal({"05/01/2024|100|3.2.1.01|Aluguel|Despesas Operacionais|" & arquivo, "06/01/2024|50|3.2.1.01|Aluguel|Despesas Operacionais|" & arquivo}, linhas)
            ' The generated SQL declares the client id.
            Assert.Contains("DECLARE @cliente_id INT = " & c.Id & ";", tela.txtConsulta.Text)
        End Using
    End Sub

End Class
