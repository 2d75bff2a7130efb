Imports Microsoft.Data.SqlClient

''' <summary>
''' The start screen: chooses the active client whose central is opened, and reaches the client
''' register and the database settings. Built in code in the colours of frmCentralCliente.
''' </summary>
Public Class frmInicio
    Inherits Form

    ''' <summary>
    ''' The four colours repeat the RGB values that frmPlanoContas and frmIntegracaoPowerBI also
    ''' use, so the start screen matches them.
    ''' </summary>
    Private Shared ReadOnly CorAzul As Color = Color.FromArgb(31, 93, 163)
    Private Shared ReadOnly CorAzulEscuro As Color = Color.FromArgb(20, 42, 67)
    Private Shared ReadOnly CorFundo As Color = Color.FromArgb(244, 247, 250)
    Private Shared ReadOnly CorTexto As Color = Color.FromArgb(34, 52, 70)

    ''' <summary>
    ''' Bound to a DataTable of active clients, so each item is a DataRowView carrying both id and
    ''' razao_social, which AbrirCentral reads back.
    ''' </summary>
    Friend ReadOnly lstClientes As New ListBox()
    Friend ReadOnly btnAbrirCentral As New Button()
    Friend ReadOnly btnClientes As New Button()
    Friend ReadOnly btnConfigurarBanco As New Button()

    Public Sub New()
        MontarTela()
    End Sub

    Private Sub MontarTela()
        Text = "GestorAnalytics 2.0"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(760, 520)
        MinimumSize = New Size(640, 440)
        BackColor = CorFundo
        Font = New Font("Segoe UI", 10)

        Dim menu As New Panel With {
            .Dock = DockStyle.Left,
            .Width = 220,
            .BackColor = CorAzulEscuro,
            .Padding = New Padding(16)
        }

        Dim logo As New Label With {
            .Dock = DockStyle.Top,
            .Height = 105,
            .Text = "GESTOR" & Environment.NewLine & "ANALYTICS",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 18, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        Dim navegacao As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(0, 18, 0, 0)
        }

        ConfigurarBotao(btnClientes, "Clientes", CorAzulEscuro, AddressOf AbrirClientes)
        ConfigurarBotao(btnConfigurarBanco, "⚙  Configurar banco", CorAzulEscuro, AddressOf AbrirConfiguracaoBanco)
        navegacao.Controls.Add(btnClientes)
        navegacao.Controls.Add(btnConfigurarBanco)

        ' navegacao goes in before logo, so logo is docked first and takes the top 105 pixels
        ' while navegacao fills the space below it.
        menu.Controls.Add(navegacao)
        menu.Controls.Add(logo)

        Dim titulo As New Label With {
            .Dock = DockStyle.Top,
            .Height = 40,
            .Text = "Escolha o cliente",
            .ForeColor = CorTexto,
            .Font = New Font("Segoe UI Semibold", 17, FontStyle.Bold)
        }

        Dim subtitulo As New Label With {
            .Dock = DockStyle.Top,
            .Height = 30,
            .Text = "Clientes ativos cadastrados no banco de dados.",
            .ForeColor = Color.FromArgb(105, 120, 135)
        }

        lstClientes.Dock = DockStyle.Fill
        lstClientes.BorderStyle = BorderStyle.FixedSingle
        lstClientes.IntegralHeight = False
        ' Double-clicking an item and clicking the button share AbrirCentral, so both go through
        ' the same selection check.
        AddHandler lstClientes.DoubleClick, AddressOf AbrirCentral

        ConfigurarBotao(btnAbrirCentral, "Abrir central do cliente", CorAzul, AddressOf AbrirCentral)
        btnAbrirCentral.Dock = DockStyle.Bottom

        Dim conteudo As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(30, 22, 30, 22)
        }
        ' Added bottom to top: titulo, added last, docks at the very top, subtitulo sits under it,
        ' the button runs along the bottom and the list fills the space between.
        conteudo.Controls.Add(lstClientes)
        conteudo.Controls.Add(btnAbrirCentral)
        conteudo.Controls.Add(subtitulo)
        conteudo.Controls.Add(titulo)

        ' menu is added last, and WinForms docks controls from the last added back, so the menu
        ' takes the 220-pixel left strip before conteudo fills the rest.
        Controls.Add(conteudo)
        Controls.Add(menu)
    End Sub

    Private Sub ConfigurarBotao(botao As Button, texto As String, cor As Color, acao As EventHandler)
        botao.Text = texto
        ' 188 is the menu's 220-pixel width less its 16-pixel padding on both sides, so the menu
        ' buttons span its inner width; btnAbrirCentral is then docked at the bottom and stretches
        ' to its panel instead.
        botao.Width = 188
        botao.Height = 46
        botao.Margin = New Padding(0, 0, 0, 10)
        botao.FlatStyle = FlatStyle.Flat
        botao.BackColor = cor
        botao.ForeColor = Color.White
        botao.Font = New Font("Segoe UI Semibold", 9.5, FontStyle.Bold)
        botao.Cursor = Cursors.Hand
        botao.FlatAppearance.BorderSize = 0
        AddHandler botao.Click, acao
    End Sub

    ''' <summary>
    ''' When Conexao reports no usable connection, the database settings open modally first; the
    ''' client list loads whether or not they were saved, and a still-failing connection ends in
    ''' CarregarClientes' error message.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        If Not Conexao.ConexaoDisponivel() Then
            Using tela As New frmConfigurarBanco()
                tela.ShowDialog(Me)
            End Using
        End If

        CarregarClientes()
    End Sub

    ''' <summary>
    ''' Reloads the list from the database each time; it runs at load and after either dialog
    ''' closes, so clients added, deactivated or found in another database show up.
    ''' </summary>
    Private Sub CarregarClientes()
        Try
            Dim dt As New DataTable()

            Using conn = Conexao.Abrir()
                Using da As New SqlDataAdapter("SELECT id, razao_social FROM tb_clientes WHERE ativo = 1 ORDER BY razao_social", conn)
                    da.Fill(dt)
                End Using
            End Using

            ' DisplayMember and ValueMember are set before DataSource, so the items bind with them
            ' at once.
            lstClientes.DisplayMember = "razao_social"
            lstClientes.ValueMember = "id"
            lstClientes.DataSource = dt
            ' Binding selects the first row; clearing the selection makes the user pick a client
            ' explicitly, and AbrirCentral finds no item until then.
            lstClientes.ClearSelected()
        Catch ex As Exception
            ' Dropping the binding empties the list, so a failed reload shows no clients left over
            ' from an earlier load.
            lstClientes.DataSource = Nothing
            MessageBox.Show("Erro ao carregar clientes: " & ex.Message, "GestorAnalytics", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AbrirCentral(sender As Object, e As EventArgs)
        ' TryCast yields Nothing while no item is selected, which the check below turns into a
        ' prompt.
        Dim cliente = TryCast(lstClientes.SelectedItem, DataRowView)

        If cliente Is Nothing Then
            MessageBox.Show("Selecione um cliente.", "GestorAnalytics", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The Using disposes the central only after its modal ShowDialog returns.
        Using tela As New frmCentralCliente(CInt(cliente("id")), cliente("razao_social").ToString())
            tela.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' The list is reloaded after the register closes, so changes made there reach it.
    ''' </summary>
    Private Sub AbrirClientes(sender As Object, e As EventArgs)
        Using tela As New frmCliente()
            tela.ShowDialog(Me)
        End Using

        CarregarClientes()
    End Sub

    Private Sub AbrirConfiguracaoBanco(sender As Object, e As EventArgs)
        Using tela As New frmConfigurarBanco()
            tela.ShowDialog(Me)
        End Using

        CarregarClientes()
    End Sub
End Class
