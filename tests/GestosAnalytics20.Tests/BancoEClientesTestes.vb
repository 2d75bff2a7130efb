''' <summary>
''' Drives the database configuration screen and the client registration screen by clicking their
''' buttons. Dialogos captures each message box, and the last text shown is compared with the
''' expected wording. The first test tests, refuses and saves connection settings against the shared
''' My.MySettings.Default object, then restores the server in a Finally block. The second test
''' covers one client through the required-field check, insert, edit by double-click and
''' deactivation, checking the rows with Escalar after each step.
''' </summary>
Public Class BancoEClientesTestes

    <Fact>
    Public Sub TestarConexaoRespondeComOBancoOuOErroESalvarGuardaAsConfiguracoes()
        ' This is the shared settings instance, so values saved through the screen are visible
        ' here and stay changed until they are written back.
        Dim config = Global.Gestos_Analytics_2._0.My.MySettings.Default

        Using d As New Dialogos(), tela = Abrir(New frmConfigurarBanco())
            tela.btnTestar.PerformClick()
            Assert.Contains("Conexão realizada com sucesso no banco GestorAnalytics20_testes.", d.UltimaMensagem)

            tela.txtBanco.Text = "BancoQueNaoExiste"
            tela.btnTestar.PerformClick()
            Assert.Contains("Não foi possível conectar ao banco.", d.UltimaMensagem)
            Assert.Contains("BancoQueNaoExiste", d.UltimaMensagem)

            ' Puts the valid database name back so that only the server is wrong in the next step.
            tela.txtBanco.Text = config.NomeBanco
            tela.txtServidor.Text = "localhost,1"
            tela.btnSalvar.PerformClick()
            Assert.Contains("Não foi possível conectar ao banco.", d.UltimaMensagem)
            ' A failed save leaves the previously stored server untouched.
            Assert.Equal("localhost\SQLEXPRESS", config.ServidorBanco)

            ' The server's certificate names localhost alone, so the address is refused.
            tela.txtServidor.Text = "127.0.0.1,5432"
            tela.btnTestar.PerformClick()
            Assert.Contains("Não foi possível conectar ao banco.", d.UltimaMensagem)

            ' The same port reached by the name localhost passes the connection check, so this
            ' save is accepted and stored.
            tela.txtServidor.Text = "localhost,5432"
            tela.btnSalvar.PerformClick()
            Assert.Contains("Configuração salva com sucesso.", d.UltimaMensagem)
        End Using

        ' The Finally block writes the original server back even when an assertion fails, because
        ' the settings object is shared.
        Try
            Assert.Equal("localhost,5432", config.ServidorBanco)
            Assert.True(Conexao.ConexaoDisponivel())
            ' Saving directly through Conexao, without the screen, stores the refused address, and
            ' ConexaoDisponivel then reports false.
            Conexao.SalvarConfiguracao("127.0.0.1,5432", config.NomeBanco, config.UsuarioBanco, config.SenhaBanco, False)
            Assert.False(Conexao.ConexaoDisponivel())
        Finally
            Conexao.SalvarConfiguracao("localhost\SQLEXPRESS", config.NomeBanco, config.UsuarioBanco, config.SenhaBanco, False)
        End Try
    End Sub

    <Fact>
    Public Sub ClienteEInseridoEditadoPorDuploCliqueEDesativado()
        ' The GUID suffix makes the razão social unique, so the queries and the Single lookup
        ' below match only this client.
        Dim nome = "Cliente cadastro " & Guid.NewGuid().ToString("N").Substring(0, 10)

        Using d As New Dialogos(), tela = Abrir(New frmCliente())
            tela.btnSalvar.PerformClick()
            Assert.Contains("Informe a razão social do cliente.", d.UltimaMensagem)

            tela.txtRazaoSocial.Text = nome
            tela.cboUF.Text = "SP"
            tela.btnSalvar.PerformClick()
            Assert.Contains("Cliente cadastrado com sucesso.", d.UltimaMensagem)
            ' Matching on uf = 'SP' and ativo = 1 also proves that the insert stored the chosen UF
            ' and created the client as active.
            Dim id = CInt(Escalar("SELECT id FROM tb_clientes WHERE razao_social = @p0 AND uf = 'SP' AND ativo = 1", nome))

            ' Finds the row by name on every call instead of keeping an index, then invokes the
            ' private double-click handler for column 0 of that row.
            Dim duploClique = Sub()
                                  Dim linha = tela.dgvClientes.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Razão Social").Value) = nome)
                                  Chamar(tela, "dgvClientes_CellDoubleClick", Nothing, New DataGridViewCellEventArgs(0, linha.Index))
                              End Sub
            duploClique()
            ' The double-click loads the stored client into the form, so the UF comes back as SP.
            Assert.Equal("SP", tela.cboUF.Text)
            tela.txtCidade.Text = "Campinas"
            tela.btnSalvar.PerformClick()
            Assert.Contains("Cliente atualizado com sucesso.", d.UltimaMensagem)
            Assert.Equal("Campinas", Escalar("SELECT cidade FROM tb_clientes WHERE id = @p0", id))

            duploClique()
            tela.btnDesativar.PerformClick()
            Assert.Contains("Cliente desativado com sucesso.", d.UltimaMensagem)
            ' The ativo bit is read back as a Boolean, so False means the row was deactivated
            ' rather than deleted.
            Assert.Equal(False, Escalar("SELECT ativo FROM tb_clientes WHERE id = @p0", id))
        End Using
    End Sub

End Class
