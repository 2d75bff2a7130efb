''' <summary>
''' The classification central: automatic (frmClassificarPlanilha) and manual
''' (frmClassificacaoManual) classification of one client, each hosted as a child form in its own
''' tab with the client fixed. Built in code in the colours of frmCentralRelatorios.
''' </summary>
Public Class frmCentralClassificacao
    Inherits Form

    Private Shared ReadOnly CorAzulEscuro As Color = Color.FromArgb(20, 42, 67)
    Private Shared ReadOnly CorFundo As Color = Color.FromArgb(244, 247, 250)

    Friend ReadOnly abas As New TabControl()
    Friend ReadOnly telaAutomatica As frmClassificarPlanilha
    Friend ReadOnly telaManual As frmClassificacaoManual

    Public Sub New(idCliente As Integer, cliente As String)
        Text = "Classificação de lançamentos • " & cliente
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1200, 720)
        BackColor = CorFundo
        Font = New Font("Segoe UI", 10.0F)

        Dim header As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 112,
            .BackColor = CorAzulEscuro,
            .Padding = New Padding(28, 18, 24, 12)
        }

        Dim titulo As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 38,
            .Text = cliente & " — Classificação de lançamentos",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 19.0F, FontStyle.Bold)
        }

        Dim subtitulo As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .Text = "Classificação automática pelas regras e manual dos lançamentos pendentes.",
            .ForeColor = Color.FromArgb(190, 211, 230)
        }

        header.Controls.Add(subtitulo)
        header.Controls.Add(titulo)

        abas.Dock = DockStyle.Fill
        telaAutomatica = New frmClassificarPlanilha With {.ClienteIdPreSelecionado = idCliente}
        telaManual = New frmClassificacaoManual With {.ClienteIdPreSelecionado = idCliente}
        Hospedar(telaAutomatica, "Automática")
        Hospedar(telaManual, "Manual")

        ' The Fill tabs are added first so they take what the header leaves.
        Controls.Add(abas)
        Controls.Add(header)
    End Sub

    ''' <summary>
    ''' Under Mono, ShowDialog disables every other open form, the hosted ones too: they are enabled
    ''' again once the central loads.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        telaAutomatica.Enabled = True
        telaManual.Enabled = True
    End Sub

    ''' <summary>
    ''' Shows the form inside a new tab. Its Load runs when the tab's controls are first created.
    ''' </summary>
    Private Sub Hospedar(tela As Form, titulo As String)
        tela.TopLevel = False
        tela.FormBorderStyle = FormBorderStyle.None
        tela.WindowState = FormWindowState.Normal
        tela.Dock = DockStyle.Fill

        Dim pagina As New TabPage(titulo) With {.BackColor = CorFundo}
        pagina.Controls.Add(tela)
        abas.TabPages.Add(pagina)
        tela.Show()
    End Sub
End Class
