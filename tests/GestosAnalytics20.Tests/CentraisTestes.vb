Imports System.Reflection

''' <summary>
''' Checks that every card of the client central and every button of the reports central opens its
''' screen in a fixed order. Dialogos.Abertas records each form opened, and the assertions compare
''' the form types in sequence. Buttons are found by the recursive Botoes walk, so the panel's
''' layout order sets the expected order.
''' </summary>
Public Class CentraisTestes

    ''' <summary>
    ''' Walks the control tree depth-first in Controls order. A Button is returned by itself without
    ''' searching inside it, and any other control is searched recursively.
    ''' </summary>
    Private Shared Function Botoes(controle As Control) As IEnumerable(Of Button)
        Return controle.Controls.Cast(Of Control)().SelectMany(Function(c) If(TypeOf c Is Button, {DirectCast(c, Button)}, Botoes(c)))
    End Function

    <Fact>
    Public Sub CartoesDaCentralDoClienteEBotoesDosRelatoriosAbremCadaTela()
        Dim cliente = NovoCliente()

        Using d As New Dialogos(), central = Abrir(New frmCentralCliente(cliente.Id, cliente.Nome))
            ' Reads the private pnlConteudo panel through reflection, because the stage buttons
            ' are placed into it at run time.
            Dim cartoes = CType(GetType(frmCentralCliente).GetField("pnlConteudo", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(central), Control)
            For Each etapa In {"MostrarDados", "MostrarClassificacao", "MostrarResultados"}
                Clicar(central, etapa)
                ' ToList takes a snapshot of the buttons before any click, so screens opened by a
                ' click cannot change the list being walked.
                For Each botao In Botoes(cartoes).ToList()
                    botao.PerformClick()
                Next
            Next
            Assert.Equal({GetType(frmImportarDados), GetType(frmImportarOdbc), GetType(frmDadosImportados), GetType(frmConfigurarColunas),
                          GetType(frmHistoricoImportacoes), GetType(frmPlanoContas), GetType(frmRegrasClassificacao), GetType(frmCentralClassificacao),
                          GetType(frmCentralRelatorios), GetType(frmConfigurarDRE), GetType(frmDRE)}, d.Abertas.Select(Function(f) f.GetType()))
        End Using

        Using d As New Dialogos(), relatorios = Abrir(New frmCentralRelatorios(cliente.Id, cliente.Nome))
            For Each texto In {"Gerar DRE do período", "Consultar dados", "Classificar lançamentos", "Estrutura da DRE", "Histórico e auditoria", "Conectar ao Power BI"}
                Botoes(relatorios).Single(Function(b) b.Text = texto).PerformClick()
            Next
            Assert.Equal({GetType(frmDRE), GetType(frmDadosImportados), GetType(frmCentralClassificacao), GetType(frmConfigurarDRE),
                          GetType(frmHistoricoImportacoes), GetType(frmIntegracaoPowerBI)}, d.Abertas.Select(Function(f) f.GetType()))
            ' The DRE opened from the reports central receives the central's client as its
            ' preselected client.
            Assert.Equal(cliente.Id, DirectCast(d.Abertas(0), frmDRE).ClienteIdPreSelecionado)
        End Using
    End Sub

End Class
