''' <summary>
''' Tests the start screen: it lists only active clients, asks for a selection, and then opens the
''' chosen client's central. The second test points the shared settings at a missing database and
''' checks that the database configuration screen opens first. It restores the test database in a
''' Finally block.
''' </summary>
Public Class InicioTestes

    <Fact>
    Public Sub ListaClientesAtivosEAbreACentralDoEscolhido()
        Dim ativo = NovoCliente()
        Dim inativo = NovoCliente(ativo:=False)

        Using d As New Dialogos(), tela = Abrir(New frmInicio())
            ' The list is bound to rows, so each item is a DataRowView read by its razao_social
            ' column.
            Dim nomes = tela.lstClientes.Items.Cast(Of DataRowView)().Select(Function(r) r("razao_social").ToString()).ToList()
            Assert.Contains(ativo.Nome, nomes)
            Assert.DoesNotContain(inativo.Nome, nomes)

            tela.btnAbrirCentral.PerformClick()
            Assert.Contains("Selecione um cliente.", d.UltimaMensagem)

            tela.lstClientes.SelectedIndex = nomes.IndexOf(ativo.Nome)
            tela.btnAbrirCentral.PerformClick()
            ' Exactly one form was opened: the central, titled with the client's name.
            Dim central = Assert.IsType(Of frmCentralCliente)(Assert.Single(d.Abertas))
            Assert.Equal("GestorAnalytics • " & ativo.Nome, central.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SemConexaoAbreAConfiguracaoDoBancoPrimeiro()
        Using d As New Dialogos()
            ' Changing the shared setting before the form opens makes the client load fail.
            Global.Gestos_Analytics_2._0.My.MySettings.Default.NomeBanco = "BancoQueNaoExiste"
            Try
                Using tela = Abrir(New frmInicio())
                    Assert.IsType(Of frmConfigurarBanco)(d.Abertas.First())
                    Assert.Contains("Erro ao carregar clientes", d.UltimaMensagem)
                End Using
            Finally
                ' Runs even when an assertion fails, so the shared settings point back at the test
                ' database.
                UsarBancoDeTestes()
            End Try
        End Using
    End Sub

End Class
