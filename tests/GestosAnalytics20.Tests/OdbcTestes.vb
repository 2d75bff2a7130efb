''' <summary>
''' Tests the ODBC import screen against a PostgreSQL source. The steps run in order: missing and
''' invalid connection strings, no table selected, a successful import, then a repeat of the same
''' table. Contagens checks that the repeat leaves the stored fields, pending entries and history
''' unchanged.
''' </summary>
Public Class OdbcTestes

    ''' <summary>The source that stubs/iniciar-banco.sh creates: public.lancamentos, 3 rows by 4 columns.</summary>
    Private Const Origem = "Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432;Database=origem_odbc_teste;Uid=usuario_exemplo;Pwd=SENHA_PLACEHOLDER"

    ''' <summary>
    ''' Joins three counts for the client with spaces: stored fields, pending entries and ODBC
    ''' history rows.
    ''' </summary>
    Private Shared Function Contagens(clienteId As Integer) As String
        Return String.Join(" ", {
            "tb_planilha_campos c JOIN tb_planilhas_importadas p ON p.id = c.planilha_id WHERE p.cliente_id = @p0",
            "tb_lancamentos_classificados WHERE status_classificacao = 'PENDENTE' AND cliente_id = @p0",
            "tb_importacao_historico WHERE tipo_arquivo = 'ODBC' AND cliente_id = @p0"
        }.Select(Function(s) Escalar("SELECT COUNT(*) FROM " & s, clienteId)))
    End Function

    <Fact>
    Public Sub ImportaUmaTabelaDaOrigemUmaSoVez()
        Dim c = NovoCliente()

        Using d As New Dialogos(), tela = Abrir(New frmImportarOdbc(c.Id, c.Nome))
            tela.btnConectar.PerformClick()
            Assert.Contains("Informe a string de conexão ODBC.", d.UltimaMensagem)
            tela.txtConexao.Text = "DSN=inexistente"
            tela.btnConectar.PerformClick()
            Assert.Contains("Erro ao conectar:", d.UltimaMensagem)

            tela.txtConexao.Text = Origem
            tela.btnConectar.PerformClick()
            tela.btnImportar.PerformClick()
            Assert.Contains("Selecione uma tabela.", d.UltimaMensagem)

            ' FindStringExact selects the item whose text matches the full table name.
            tela.lstTabelas.SelectedIndex = tela.lstTabelas.FindStringExact("public.lancamentos")
            tela.btnImportar.PerformClick()
            Assert.Equal("✓ 3 linhas e 4 colunas importadas de public.lancamentos.", tela.lblResultado.Text)
            ' Worked example: 3 rows × 4 columns = 12 fields, 3 pending entries and 1 history row.
            Assert.Equal("12 3 1", Contagens(c.Id))

            tela.btnImportar.PerformClick()
            Assert.Contains("Esta versão da tabela já foi importada para este cliente.", d.UltimaMensagem)
            Assert.Equal("12 3 1", Contagens(c.Id))
            ' The four messages are the three refusals and the repeat rejection. A successful
            ' connection and import show none, since the result goes to lblResultado.
            Assert.Equal(4, d.Mensagens.Count)
        End Using
    End Sub

End Class
