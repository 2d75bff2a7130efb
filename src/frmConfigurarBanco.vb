''' <summary>
''' Edits the database connection settings in a dialog. The load handler fills the fields from
''' My.Settings, and the Windows-authentication checkbox turns the user and password boxes on or
''' off. Both the test and save buttons go through ExecutarTesteConexao, which validates the fields,
''' calls Conexao.TestarConexao and reads the prefix of the string it returns. Saving happens only
''' after a successful test, and then the form closes with DialogResult.OK; cancelling closes it
''' with DialogResult.Cancel.
''' </summary>
Public Class frmConfigurarBanco
    Private Sub frmConfigurarBanco_Load(sender As Object, e As EventArgs) Handles Me.Load
        lblTitulo.Text = "Configuração do Banco de Dados" & Environment.NewLine &
                         "Informe onde está instalado o banco de dados do GestorAnalytics." & Environment.NewLine &
                         "Para instalações adicionais, utilize o nome ou IP do computador principal."

        txtServidor.Text = My.Settings.ServidorBanco
        txtBanco.Text = My.Settings.NomeBanco
        txtUsuario.Text = My.Settings.UsuarioBanco
        txtSenha.Text = My.Settings.SenhaBanco
        chkAutenticacaoWindows.Checked = My.Settings.AutenticacaoWindows

        ' CheckedChanged fires only when the loaded value differs from the checkbox's current
        ' state, so this explicit call makes sure the credential boxes match the loaded mode
        ' either way.
        AtualizarCamposAutenticacao()
    End Sub

    Private Sub chkAutenticacaoWindows_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutenticacaoWindows.CheckedChanged
        AtualizarCamposAutenticacao()
    End Sub

    ''' <summary>
    ''' Credentials apply only to SQL authentication, so the boxes are enabled only when the
    ''' checkbox is clear. Their text is kept either way and is still passed on to the test and save
    ''' calls.
    ''' </summary>
    Private Sub AtualizarCamposAutenticacao()
        Dim usarSql As Boolean = Not chkAutenticacaoWindows.Checked
        txtUsuario.Enabled = usarSql
        txtSenha.Enabled = usarSql
    End Sub

    ''' <summary>
    ''' Checks server, database, user and password in that order and stops at the first one that is
    ''' blank or whitespace-only, showing a warning and focusing that box. User and password are
    ''' checked only when Windows authentication is off.
    ''' </summary>
    Private Function ValidarCampos() As Boolean
        If String.IsNullOrWhiteSpace(txtServidor.Text) Then
            MessageBox.Show("Informe o servidor SQL.", "Configuração", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtServidor.Focus()
            Return False
        End If

        If String.IsNullOrWhiteSpace(txtBanco.Text) Then
            MessageBox.Show("Informe o nome do banco de dados.", "Configuração", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtBanco.Focus()
            Return False
        End If

        If Not chkAutenticacaoWindows.Checked Then
            If String.IsNullOrWhiteSpace(txtUsuario.Text) Then
                MessageBox.Show("Informe o usuário do SQL Server.", "Configuração", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtUsuario.Focus()
                Return False
            End If

            If String.IsNullOrWhiteSpace(txtSenha.Text) Then
                MessageBox.Show("Informe a senha do SQL Server.", "Configuração", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtSenha.Focus()
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True only when the result starts with "OK|". The mostrarSucesso argument lets the
    ''' save path skip the success message.
    ''' </summary>
    Private Function ExecutarTesteConexao(mostrarSucesso As Boolean) As Boolean
        If Not ValidarCampos() Then
            Return False
        End If

        ' The Finally block restores the cursor and both buttons on every exit, including the
        ' Return statements inside Try.
        Cursor = Cursors.WaitCursor
        btnTestar.Enabled = False
        btnSalvar.Enabled = False

        Try
            Dim resultado As String = Conexao.TestarConexao(txtServidor.Text, txtBanco.Text,
                                                            txtUsuario.Text, txtSenha.Text,
                                                            chkAutenticacaoWindows.Checked)
            ' For example, "OK|Conectado" shows "Conectado", because Substring(3) drops the
            ' three-character prefix.
            If resultado.StartsWith("OK|") Then
                If mostrarSucesso Then
                    MessageBox.Show(resultado.Substring(3), "Conexão confirmada", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Return True
            End If

            ' A result without the "ERRO|" prefix is shown whole. With it, Substring(5) removes
            ' the five prefix characters, so "ERRO|Timeout" becomes "Timeout".
            Dim mensagemErro As String = resultado
            If resultado.StartsWith("ERRO|") Then
                mensagemErro = resultado.Substring(5)
            End If
            MessageBox.Show("Não foi possível conectar ao banco." & Environment.NewLine & Environment.NewLine & mensagemErro,
                           "Falha na conexão", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Catch ex As Exception
            MessageBox.Show("Erro ao testar a conexão:" & Environment.NewLine & Environment.NewLine & ex.Message,
                           "GestorAnalytics", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Finally
            Cursor = Cursors.Default
            btnTestar.Enabled = True
            btnSalvar.Enabled = True
        End Try
    End Function

    Private Sub btnTestar_Click(sender As Object, e As EventArgs) Handles btnTestar.Click
        ExecutarTesteConexao(True)
    End Sub

    Private Sub btnSalvar_Click(sender As Object, e As EventArgs) Handles btnSalvar.Click
        If ExecutarTesteConexao(False) Then
            ' Saves the values currently in the boxes, which are the same ones the test just used.
            Conexao.SalvarConfiguracao(txtServidor.Text, txtBanco.Text,
                                        txtUsuario.Text, txtSenha.Text,
                                        chkAutenticacaoWindows.Checked)
            MessageBox.Show("Configuração salva com sucesso.", "GestorAnalytics", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Setting DialogResult tells a caller that opened this form with ShowDialog that the
            ' settings were saved.
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
