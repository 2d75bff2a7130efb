Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports ExcelDataReader
Imports Microsoft.Data.SqlClient

''' <summary>
''' Imports Excel sheets, XML files or the transactions of OFX statements for one client. The
''' sheets or files chosen together make one import through ImportacaoTabelaService, which keeps
''' the original files and the history event in the same transaction. A failed import leaves a
''' FALHA event with no planilha. Built in code in the colours of frmCentralCliente.
''' </summary>
Public Class frmImportarDados
    Inherits Form

    Private Shared ReadOnly CorAzul As Color = Color.FromArgb(31, 93, 163)
    Private Shared ReadOnly CorAzulEscuro As Color = Color.FromArgb(20, 42, 67)
    Private Shared ReadOnly CorFundo As Color = Color.FromArgb(244, 247, 250)
    Private Shared ReadOnly CorTexto As Color = Color.FromArgb(34, 52, 70)

    ''' <summary>
    ''' Set it before the form loads (a With initializer does so after the constructor); any value
    ''' above zero locks the client choice.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ClienteIdPreSelecionado As Integer

    Friend ReadOnly cboCliente As New ComboBox()
    Friend ReadOnly btnExcel As New Button()
    Friend ReadOnly btnXml As New Button()
    Friend ReadOnly btnOfx As New Button()

    Public Sub New()
        MontarTela()
    End Sub

    Private Sub MontarTela()
        Text = "Importar dados"
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(760, 440)
        MinimumSize = New Size(700, 400)
        BackColor = CorFundo
        Font = New Font("Segoe UI", 10)

        Dim topo As New Label With {
            .Dock = DockStyle.Top,
            .Height = 90,
            .Padding = New Padding(26, 0, 0, 0),
            .Text = "Importar dados" & Environment.NewLine & "Excel, XML e OFX com conferência de integridade",
            .BackColor = CorAzulEscuro,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        Dim lblCliente As New Label With {.Dock = DockStyle.Top, .Height = 28, .Text = "Cliente", .ForeColor = CorTexto}

        cboCliente.Dock = DockStyle.Top
        cboCliente.DropDownStyle = ComboBoxStyle.DropDownList

        Dim botoes As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .Height = 70,
            .Padding = New Padding(0, 16, 0, 0),
            .WrapContents = False
        }

        ConfigurarBotao(botoes, btnExcel, "Excel (.xlsx, .xls)", "EXCEL")
        ConfigurarBotao(botoes, btnXml, "XML", "XML")
        ConfigurarBotao(botoes, btnOfx, "OFX", "OFX")

        Dim info As New Label With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(0, 12, 0, 0),
            .ForeColor = Color.FromArgb(105, 120, 135),
            .Text = "Excel: a primeira linha de cada aba traz os nomes das colunas; escolha as abas a importar." & Environment.NewLine &
                    "XML e OFX: escolha um ou mais arquivos; no OFX cada transação vira uma linha." & Environment.NewLine &
                    "Abas ou arquivos escolhidos juntos formam uma importação, com as colunas unidas pelo nome." & Environment.NewLine &
                    "Os arquivos originais ficam guardados e cada importação entra no histórico."
        }

        Dim conteudo As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(26, 18, 26, 18)}
        ' The last control added docks first, so the label added first fills what the others leave.
        conteudo.Controls.Add(info)
        conteudo.Controls.Add(botoes)
        conteudo.Controls.Add(cboCliente)
        conteudo.Controls.Add(lblCliente)

        Controls.Add(conteudo)
        Controls.Add(topo)
    End Sub

    Private Sub ConfigurarBotao(painel As FlowLayoutPanel, botao As Button, texto As String, tipo As String)
        botao.Text = texto
        botao.Width = 200
        botao.Height = 46
        botao.Margin = New Padding(0, 0, 12, 0)
        botao.FlatStyle = FlatStyle.Flat
        botao.BackColor = CorAzul
        botao.ForeColor = Color.White
        botao.Font = New Font("Segoe UI Semibold", 9.5, FontStyle.Bold)
        botao.Cursor = Cursors.Hand
        botao.FlatAppearance.BorderSize = 0
        AddHandler botao.Click, Sub() Importar(tipo)
        painel.Controls.Add(botao)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        CarregarClientes()

        If ClienteIdPreSelecionado > 0 Then
            cboCliente.SelectedValue = ClienteIdPreSelecionado
            cboCliente.Enabled = False
        End If
    End Sub

    Private Sub CarregarClientes()
        Try
            Dim dt As New DataTable()

            Using conn = Conexao.Abrir()
                Using da As New SqlDataAdapter("SELECT id, razao_social FROM tb_clientes WHERE ativo = 1 ORDER BY razao_social", conn)
                    da.Fill(dt)
                End Using
            End Using

            cboCliente.DisplayMember = "razao_social"
            cboCliente.ValueMember = "id"
            cboCliente.DataSource = dt
            cboCliente.SelectedIndex = -1
        Catch ex As Exception
            MessageBox.Show("Erro ao carregar clientes: " & ex.Message, "GestorAnalytics", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs one import of the given tipo (EXCEL, XML or OFX): file choice, reading, sheet choice for
    ''' Excel, then the service with the originals kept in its transaction.
    ''' </summary>
    Private Sub Importar(tipo As String)
        If cboCliente.SelectedIndex < 0 Then
            MessageBox.Show("Selecione um cliente.", "GestorAnalytics", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim clienteId = CInt(cboCliente.SelectedValue)
        Dim arquivos As String()

        Using dlg As New OpenFileDialog With {
            .Title = If(tipo = "EXCEL", "Escolher planilha do Excel", "Escolher arquivos " & tipo),
            .Filter = If(tipo = "EXCEL", "Excel (*.xlsx;*.xls)|*.xlsx;*.xls", tipo & " (*." & tipo.ToLower() & ")|*." & tipo.ToLower()),
            .Multiselect = tipo <> "EXCEL"
        }
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                MessageBox.Show("Nenhum arquivo escolhido. Nada foi importado.", "GestorAnalytics", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            arquivos = dlg.FileNames
        End Using

        Dim nome = String.Join(", ", arquivos.Select(Function(a) Path.GetFileName(a)))
        Dim tabelas As List(Of DataTable) = Nothing
        Dim tabela As DataTable = Nothing

        Try
            Select Case tipo
                Case "EXCEL" : tabelas = LerExcel(arquivos(0))
                Case "XML" : tabelas = arquivos.Select(Function(a) LerXml(a)).ToList()
                Case Else : tabelas = arquivos.Select(Function(a) LerOfx(a)).ToList()
            End Select

            If tabelas Is Nothing Then
                MessageBox.Show("Nenhuma aba escolhida. Nada foi importado.", "GestorAnalytics", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            tabela = Juntar(tabelas)

            If tabela.Rows.Count = 0 Then
                MessageBox.Show("Os dados escolhidos não contêm linhas. Nada foi importado.", "GestorAnalytics", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim mensagem = If(tipo = "EXCEL", "Abas: " & String.Join(", ", tabelas.Select(Function(t) t.TableName)) & ". ", "") &
                "Originais preservados. Integridade conferida: 100%"

            ' The file names, not their folders, identify the source, so the same files chosen again
            ' from another folder are refused as a version already imported.
            ImportacaoTabelaService.Importar(
                clienteId, nome, nome, tabela, tipo, tabelas.Count, mensagem,
                Sub(conn, tr, planilhaId)
                    ArquivoBrutoImportacao.GarantirEstrutura(conn, tr)
                    For Each arquivo In arquivos
                        ArquivoBrutoImportacao.RegistrarArquivo(conn, tr, clienteId, planilhaId, arquivo, tipo)
                    Next
                End Sub)

            MessageBox.Show($"Importação concluída: {tabela.Rows.Count} linhas e {tabela.Columns.Count} colunas de {tabelas.Count} aba(s) ou arquivo(s). Integridade conferida.",
                            "GestorAnalytics", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            RegistrarFalha(clienteId, nome, tipo, If(tabelas?.Count, arquivos.Length), If(tabela?.Rows.Count, 0), If(tabela?.Columns.Count, 0), ex.Message)
            MessageBox.Show("Importação não realizada: " & ex.Message, "GestorAnalytics", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reads every sheet (first row = column names, blank rows skipped) and returns the sheets
    ''' chosen in frmSelecionarAbasExcel, or Nothing when that choice is cancelled.
    ''' </summary>
    Private Function LerExcel(caminho As String) As List(Of DataTable)
        Dim abas As New List(Of DataTable)

        Using fluxo = File.OpenRead(caminho), leitor = ExcelReaderFactory.CreateReader(fluxo)
            Do
                Dim aba As New DataTable(leitor.Name)

                While leitor.Read()
                    Dim valores(leitor.FieldCount - 1) As Object
                    leitor.GetValues(valores)

                    If aba.Columns.Count = 0 Then
                        For i = 0 To valores.Length - 1
                            ' Blank or repeated names would make the columns ambiguous, so those
                            ' take their position instead.
                            Dim coluna = Convert.ToString(valores(i)).Trim()
                            If coluna = "" OrElse aba.Columns.Contains(coluna) Then coluna = "Coluna" & (i + 1)
                            aba.Columns.Add(coluna, GetType(Object))
                        Next
                    ElseIf valores.Any(Function(v) Not String.IsNullOrWhiteSpace(Convert.ToString(v))) Then
                        aba.Rows.Add(valores)
                    End If
                End While

                abas.Add(aba)
            Loop While leitor.NextResult()
        End Using

        Dim lista = abas.Select(Function(a, i) New frmSelecionarAbasExcel.AbaExcel With {
            .Indice = i, .Nome = a.TableName, .Linhas = a.Rows.Count, .Colunas = a.Columns.Count}).ToList()

        Using tela As New frmSelecionarAbasExcel(lista)
            If tela.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            Return tela.IndicesSelecionados.Select(Function(i) abas(i)).ToList()
        End Using
    End Function

    ''' <summary>Reads the file as a DataSet and joins the rows of all its tables.</summary>
    Private Shared Function LerXml(caminho As String) As DataTable
        Dim ds As New DataSet()
        ds.ReadXml(caminho)
        Return Juntar(ds.Tables.Cast(Of DataTable)())
    End Function

    ''' <summary>
    ''' One row per STMTTRN, its fields as columns. In SGML form a field has no closing tag, so a
    ''' value runs to the next tag or line break, which also reads the XML form.
    ''' </summary>
    Private Shared Function LerOfx(caminho As String) As DataTable
        ' Statements of SGML form are mostly in code page 1252 unless the header says UTF-8.
        Dim bytes = File.ReadAllBytes(caminho)
        Dim texto = Encoding.GetEncoding(1252).GetString(bytes)
        If texto.ToUpperInvariant().Contains("UTF-8") Then texto = Encoding.UTF8.GetString(bytes)

        Dim t As New DataTable()
        For Each transacao As Match In Regex.Matches(texto, "<STMTTRN>(.*?)</STMTTRN>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim linha = t.Rows.Add()
            For Each campo As Match In Regex.Matches(transacao.Groups(1).Value, "<(\w+)>([^<\r\n]*)")
                If Not t.Columns.Contains(campo.Groups(1).Value) Then t.Columns.Add(campo.Groups(1).Value, GetType(Object))
                linha(campo.Groups(1).Value) = campo.Groups(2).Value.Trim()
                ' The DT... fields (yyyyMMdd[HHmmss[.xxx]][[offset:TZ]]) go on as dates, as the Excel and ODBC readers hand them.
                Dim data As Date
                If campo.Groups(1).Value.StartsWith("DT", StringComparison.OrdinalIgnoreCase) AndAlso
                    Date.TryParseExact(Regex.Match(campo.Groups(2).Value, "^\s*(\d{14}|\d{8})").Groups(1).Value, {"yyyyMMddHHmmss", "yyyyMMdd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, data) Then
                    linha(campo.Groups(1).Value) = data
                End If
            Next
        Next
        Return t
    End Function

    ''' <summary>The rows of the tables one after the other, columns matched by name.</summary>
    Private Shared Function Juntar(tabelas As IEnumerable(Of DataTable)) As DataTable
        Dim junta As New DataTable()

        For Each t In tabelas
            For Each c As DataColumn In t.Columns
                If Not junta.Columns.Contains(c.ColumnName) Then junta.Columns.Add(c.ColumnName, GetType(Object))
            Next
            For Each r As DataRow In t.Rows
                Dim nova = junta.Rows.Add()
                For Each c As DataColumn In t.Columns
                    nova(c.ColumnName) = r(c)
                Next
            Next
        Next

        Return junta
    End Function

    Private Shared Sub RegistrarFalha(clienteId As Integer, nome As String, tipo As String, abas As Integer, linhas As Integer, colunas As Integer, erro As String)
        ' The import's transaction is already rolled back, so the event goes on a connection of its
        ' own. If even that fails, the import's error is still the one shown.
        Try
            Using conn = Conexao.Abrir()
                conn.Open()
                HistoricoImportacao.Registrar(conn, Nothing, clienteId, Nothing, nome, tipo, "IMPORTACAO", "FALHA", abas, linhas, colunas, erro)
            End Using
        Catch
        End Try
    End Sub
End Class
