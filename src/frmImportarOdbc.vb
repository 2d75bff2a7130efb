Imports System.Data.Odbc

''' <summary>
''' Imports one table of another system for a client through an ODBC connection (a DSN or a
''' Driver=… string). Only SELECT statements reach the source: one lists its tables through
''' INFORMATION_SCHEMA.TABLES, the other reads the chosen table whole for ImportacaoTabelaService.
''' Built in code in the colours of frmCentralCliente.
''' </summary>
Public Class frmImportarOdbc
    Inherits Form

    Private Shared ReadOnly CorAzul As Color = Color.FromArgb(31, 93, 163)
    Private Shared ReadOnly CorFundo As Color = Color.FromArgb(244, 247, 250)
    Private Shared ReadOnly CorTexto As Color = Color.FromArgb(34, 52, 70)

    ''' <summary>
    ''' Set once at construction; every table imported from this form goes to this client.
    ''' </summary>
    Private ReadOnly clienteId As Integer
    ''' <summary>The connection string whose tables are listed, kept so a later edit of the box does not mix sources.</summary>
    Private conexaoOdbc As String

    Friend ReadOnly txtConexao As New TextBox()
    Friend ReadOnly btnConectar As New Button()
    Friend ReadOnly lstTabelas As New ListBox()
    Friend ReadOnly btnImportar As New Button()
    Friend ReadOnly lblResultado As New Label()

    Public Sub New(idCliente As Integer, cliente As String)
        clienteId = idCliente
        Text = $"Conectar ao banco • {cliente}"
        MontarTela()
    End Sub

    Private Sub MontarTela()
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(760, 560)
        MinimumSize = New Size(640, 460)
        BackColor = CorFundo
        Font = New Font("Segoe UI", 10)

        Dim topo As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 96,
            .BackColor = Color.White,
            .Padding = New Padding(30, 18, 25, 10)
        }

        Dim titulo As New Label With {
            .Dock = DockStyle.Top,
            .Height = 38,
            .Text = "Conectar ao banco",
            .ForeColor = CorTexto,
            .Font = New Font("Segoe UI Semibold", 17, FontStyle.Bold)
        }

        Dim subtitulo As New Label With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .Text = "Importe tabelas de outro sistema por uma conexão ODBC somente leitura.",
            .ForeColor = Color.FromArgb(105, 120, 135)
        }

        topo.Controls.Add(subtitulo)
        topo.Controls.Add(titulo)

        Dim lblConexao As New Label With {
            .Dock = DockStyle.Top,
            .Height = 26,
            .Text = "String de conexão ODBC (DSN=… ou Driver={…};…)",
            .ForeColor = CorTexto
        }

        Dim linhaConexao As New Panel With {.Dock = DockStyle.Top, .Height = 28}
        txtConexao.Dock = DockStyle.Fill
        ConfigurarBotao(btnConectar, "Conectar", AddressOf Conectar)
        btnConectar.Dock = DockStyle.Right
        linhaConexao.Controls.Add(txtConexao)
        ' The last control added docks first: the button takes the right edge, this 10-pixel
        ' spacer sits to its left and the text box fills the rest.
        linhaConexao.Controls.Add(New Panel With {.Dock = DockStyle.Right, .Width = 10})
        linhaConexao.Controls.Add(btnConectar)

        Dim lblTabelas As New Label With {
            .Dock = DockStyle.Top,
            .Height = 34,
            .Text = "Tabelas da origem",
            .ForeColor = CorTexto,
            .TextAlign = ContentAlignment.BottomLeft
        }

        lstTabelas.Dock = DockStyle.Fill
        lstTabelas.BorderStyle = BorderStyle.FixedSingle
        lstTabelas.IntegralHeight = False

        Dim rodape As New Panel With {.Dock = DockStyle.Bottom, .Height = 56, .Padding = New Padding(0, 10, 0, 0)}
        lblResultado.Dock = DockStyle.Fill
        lblResultado.ForeColor = Color.FromArgb(34, 139, 94)
        lblResultado.TextAlign = ContentAlignment.MiddleLeft
        ConfigurarBotao(btnImportar, "Importar", AddressOf Importar)
        btnImportar.Dock = DockStyle.Right
        rodape.Controls.Add(lblResultado)
        ' Added after the label, the button docks to the right first, and the label fills what
        ' remains of the footer.
        rodape.Controls.Add(btnImportar)

        ' Docked controls added later are laid out first, so the Fill list goes in first.
        Dim conteudo As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(30, 18, 30, 22)
        }
        conteudo.Controls.Add(lstTabelas)
        conteudo.Controls.Add(rodape)
        conteudo.Controls.Add(lblTabelas)
        conteudo.Controls.Add(linhaConexao)
        conteudo.Controls.Add(lblConexao)

        Controls.Add(conteudo)
        Controls.Add(topo)
    End Sub

    Private Sub ConfigurarBotao(botao As Button, texto As String, acao As EventHandler)
        botao.Text = texto
        botao.Width = 160
        botao.FlatStyle = FlatStyle.Flat
        botao.BackColor = CorAzul
        botao.ForeColor = Color.White
        botao.Font = New Font("Segoe UI Semibold", 9.5, FontStyle.Bold)
        botao.Cursor = Cursors.Hand
        botao.FlatAppearance.BorderSize = 0
        AddHandler botao.Click, acao
    End Sub

    Private Sub Conectar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtConexao.Text) Then
            MessageBox.Show("Informe a string de conexão ODBC.", "Conectar ao banco", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The list is emptied before connecting, so a failed attempt leaves no tables of an
        ' earlier source on screen. conexaoOdbc keeps its old value until a listing succeeds.
        lstTabelas.DataSource = Nothing
        lblResultado.Text = ""

        Try
            Dim dt As New DataTable()

            ' The system schemas of PostgreSQL and others hold base tables too.
            Using conn As New OdbcConnection(txtConexao.Text)
                ' Fill opens and closes the connection itself. ORDER BY 1, 2 sorts by schema, then
                ' by table. A source without INFORMATION_SCHEMA.TABLES fails here and ends in the
                ' error message.
                Using da As New OdbcDataAdapter("SELECT TABLE_SCHEMA AS esquema, TABLE_NAME AS tabela FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE' AND TABLE_SCHEMA NOT IN ('pg_catalog', 'information_schema') ORDER BY 1, 2", conn)
                    da.Fill(dt)
                End Using
            End Using

            ' An expression column built from the other two, so schema public and table clientes
            ' show as public.clientes; Importar uses it as the import's name.
            dt.Columns.Add("nome", GetType(String), "esquema + '.' + tabela")
            ' Set only once the listing has succeeded.
            conexaoOdbc = txtConexao.Text
            lstTabelas.DisplayMember = "nome"
            lstTabelas.DataSource = dt
            ' Clearing the selection makes the user pick a table before Importar accepts the
            ' click.
            lstTabelas.ClearSelected()
        Catch ex As Exception
            MessageBox.Show("Erro ao conectar: " & ex.Message, "Conectar ao banco", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Importar(sender As Object, e As EventArgs)
        ' Because the list is bound to the DataTable, its items are DataRowView objects carrying
        ' esquema, tabela and nome.
        Dim tabela = TryCast(lstTabelas.SelectedItem, DataRowView)

        If tabela Is Nothing Then
            MessageBox.Show("Selecione uma tabela.", "Conectar ao banco", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Try
            Dim dados As New DataTable()
            Dim nome = tabela("nome").ToString()
            Dim identificador As String

            ' The connection is made from the saved string, not from the text box.
            Using conn As New OdbcConnection(conexaoOdbc)
                conn.Open()
                ' On the open connection, QuoteIdentifier asks the driver for its quote character,
                ' so schema or table names with spaces or reserved words still form a valid
                ' SELECT.
                Dim cb As New OdbcCommandBuilder()
                Using da As New OdbcDataAdapter("SELECT * FROM " & cb.QuoteIdentifier(tabela("esquema").ToString(), conn) & "." & cb.QuoteIdentifier(tabela("tabela").ToString(), conn), conn)
                    da.Fill(dados)
                End Using
                ' Server, database and table name the source; the connection string would carry the password.
                identificador = conn.DataSource & "/" & conn.Database & "/" & nome
            End Using

            ' The schema.table name, the source identifier and the rows go to the service. A
            ' failure there, like one while reading the table, ends in the warning below.
            ImportacaoTabelaService.Importar(clienteId, nome, identificador, dados)
            lblResultado.Text = $"✓ {dados.Rows.Count} linhas e {dados.Columns.Count} colunas importadas de {nome}."
        Catch ex As Exception
            MessageBox.Show("Não foi possível importar: " & ex.Message, "Conectar ao banco", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
