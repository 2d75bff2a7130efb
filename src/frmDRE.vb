Imports Microsoft.Data.SqlClient

''' <summary>
''' The DRE gerencial of one client: the CLASSIFICADO entries of the period summed per month by DRE
''' group and by account, with the total of the period and the Resultado line. Built in code in the
''' colours of frmCentralCliente.
''' </summary>
Public Class frmDRE
    Inherits Form

    Private Shared ReadOnly CorAzul As Color = Color.FromArgb(31, 93, 163)
    Private Shared ReadOnly CorAzulEscuro As Color = Color.FromArgb(20, 42, 67)
    Private Shared ReadOnly CorFundo As Color = Color.FromArgb(244, 247, 250)

    ''' <summary>
    ''' Callers set these after the constructor (With), so they are read in Load. The dates are the
    ''' first day of the initial and final months.
    ''' </summary>
    Public Property ClienteIdPreSelecionado As Integer
    Public Property DataInicialPreSelecionada As Date?
    Public Property DataFinalPreSelecionada As Date?

    ''' <summary>
    ''' Only month and year are shown and edited; GerarDre moves both values to day 1, so the day
    ''' part of Value never affects the result.
    ''' </summary>
    Friend ReadOnly dtpInicial As New DateTimePicker()
    Friend ReadOnly dtpFinal As New DateTimePicker()
    Friend ReadOnly btnGerar As New Button()
    Friend ReadOnly dgvDre As New DataGridView()

    Public Sub New()
        MontarTela()
    End Sub

    Private Sub MontarTela()
        Text = "DRE Gerencial"
        StartPosition = FormStartPosition.CenterParent
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1000, 600)
        BackColor = CorFundo
        Font = New Font("Segoe UI", 10)

        Dim topo As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 100,
            .BackColor = CorAzulEscuro,
            .Padding = New Padding(28, 16, 24, 10)
        }
        Dim titulo As New Label With {
            .Dock = DockStyle.Top,
            .Height = 38,
            .Text = "DRE Gerencial",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 19, FontStyle.Bold)
        }
        Dim subtitulo As New Label With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .Text = "Resultados mensais, totais e detalhamento por conta.",
            .ForeColor = Color.FromArgb(190, 211, 230)
        }
        topo.Controls.Add(subtitulo)
        topo.Controls.Add(titulo)

        Dim filtro As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .Height = 64,
            .Padding = New Padding(28, 14, 28, 10),
            .BackColor = Color.White,
            .WrapContents = False
        }
        For Each dtp In {dtpInicial, dtpFinal}
            dtp.Format = DateTimePickerFormat.Custom
            dtp.CustomFormat = "MM/yyyy"
            dtp.ShowUpDown = True
            dtp.Width = 110
        Next
        ' These are the defaults: January of the current year to the current month. OnLoad
        ' replaces either one when its preset has a value.
        dtpInicial.Value = New Date(Today.Year, 1, 1)
        dtpFinal.Value = New Date(Today.Year, Today.Month, 1)

        btnGerar.Text = "Gerar DRE"
        btnGerar.Size = New Size(140, 32)
        btnGerar.BackColor = CorAzul
        btnGerar.ForeColor = Color.White
        btnGerar.FlatStyle = FlatStyle.Flat
        btnGerar.FlatAppearance.BorderSize = 0
        btnGerar.Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold)
        btnGerar.Cursor = Cursors.Hand
        ' Nothing is queried until this click, so the grid stays empty after load even when a
        ' client and a period are preset.
        AddHandler btnGerar.Click, AddressOf GerarDre

        filtro.Controls.Add(New Label With {.Text = "Mês inicial:", .AutoSize = True, .Margin = New Padding(0, 7, 6, 0)})
        filtro.Controls.Add(dtpInicial)
        filtro.Controls.Add(New Label With {.Text = "Mês final:", .AutoSize = True, .Margin = New Padding(24, 7, 6, 0)})
        filtro.Controls.Add(dtpFinal)
        ' An empty 24-pixel label only spaces the button away from the final month picker.
        filtro.Controls.Add(New Label With {.Width = 24})
        filtro.Controls.Add(btnGerar)

        With dgvDre
            .Dock = DockStyle.Fill
            .ReadOnly = True
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .RowHeadersVisible = False
            .BackgroundColor = Color.White
            .BorderStyle = BorderStyle.None
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .EnableHeadersVisualStyles = False
            .ColumnHeadersDefaultCellStyle.BackColor = CorAzulEscuro
            .ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            .ColumnHeadersHeight = 38
            .RowTemplate.Height = 30
        End With

        Dim painelGrade As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(28, 12, 28, 16)}
        painelGrade.Controls.Add(dgvDre)

        ' Docked controls are laid out from the last added: the header, then the period bar, and
        ' the grid fills the rest.
        Controls.Add(painelGrade)
        Controls.Add(filtro)
        Controls.Add(topo)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If DataInicialPreSelecionada.HasValue Then dtpInicial.Value = DataInicialPreSelecionada.Value
        If DataFinalPreSelecionada.HasValue Then dtpFinal.Value = DataFinalPreSelecionada.Value
    End Sub

    Private Sub GerarDre(sender As Object, e As EventArgs)
        ' Both ends are truncated to day 1, so the comparison and the month count below work on
        ' whole months only.
        Dim inicio As New Date(dtpInicial.Value.Year, dtpInicial.Value.Month, 1)
        Dim fim As New Date(dtpFinal.Value.Year, dtpFinal.Value.Month, 1)
        If fim < inicio Then
            MessageBox.Show("O mês final deve ser igual ou posterior ao mês inicial.", "DRE Gerencial", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Months in the period, both ends included: from month 11 of one year to month 2 of the
        ' next gives (1 * 12) + 2 - 11 + 1 = 4.
        Dim meses = (fim.Year - inicio.Year) * 12 + fim.Month - inicio.Month + 1

        Try
            Dim estrutura As New DataTable()
            Dim lancamentos As New DataTable()
            ' Both queries run on one connection, which is closed before any grid work starts; the
            ' rows are then handled in memory.
            Using conn = Conexao.Abrir()
                ' One row per active group, with each of its active accounts, in the DRE's order.
                Using da As New SqlDataAdapter("SELECT g.id AS grupo_id, g.nome_grupo, g.soma_no_resultado, cfg.plano_conta_id, cfg.exibir_detalhe, pc.classificacao, pc.nome_conta FROM tb_dre_grupos g LEFT JOIN tb_dre_configuracao_contas cfg ON cfg.dre_grupo_id = g.id AND cfg.cliente_id = g.cliente_id AND cfg.ativo = 1 LEFT JOIN tb_plano_contas pc ON pc.id = cfg.plano_conta_id WHERE g.cliente_id = @cliente_id AND g.ativo = 1 ORDER BY g.ordem, g.id, cfg.ordem, pc.classificacao", conn)
                    da.SelectCommand.Parameters.Add("@cliente_id", SqlDbType.Int).Value = ClienteIdPreSelecionado
                    da.Fill(estrutura)
                End Using
                ' Date and amount of each classified entry of an account in the DRE, from the
                ' fields in the columns its import maps to DATA and VALOR.
                Using da As New SqlDataAdapter("SELECT l.plano_conta_id, d.valor_coluna AS data, v.valor_coluna AS valor FROM tb_lancamentos_classificados l INNER JOIN tb_dre_configuracao_contas cfg ON cfg.cliente_id = l.cliente_id AND cfg.plano_conta_id = l.plano_conta_id AND cfg.ativo = 1 INNER JOIN tb_planilha_colunas_config cd ON cd.planilha_id = l.planilha_id AND cd.funcao_campo = 'DATA' INNER JOIN tb_planilha_campos d ON d.planilha_id = l.planilha_id AND d.numero_linha = l.numero_linha AND d.nome_coluna = cd.nome_coluna INNER JOIN tb_planilha_colunas_config cv ON cv.planilha_id = l.planilha_id AND cv.funcao_campo = 'VALOR' INNER JOIN tb_planilha_campos v ON v.planilha_id = l.planilha_id AND v.numero_linha = l.numero_linha AND v.nome_coluna = cv.nome_coluna WHERE l.cliente_id = @cliente_id AND l.status_classificacao = 'CLASSIFICADO'", conn)
                    da.SelectCommand.Parameters.Add("@cliente_id", SqlDbType.Int).Value = ClienteIdPreSelecionado
                    da.Fill(lancamentos)
                End Using
            End Using

            ' Per account, one sum per month and the total in the last position. Entries whose
            ' date or amount do not read, or dated outside the period, are left out.
            Dim contas As New Dictionary(Of Integer, Decimal())
            For Each l As DataRow In lancamentos.Rows
                Dim data As Date
                Dim valor As Decimal
                ' The fields are read as text. The date goes through Date.TryParse with the
                ' current culture and the amount through frmDadosImportados.TentarDecimal.
                If Not Date.TryParse(Convert.ToString(l("data")), data) OrElse Not frmDadosImportados.TentarDecimal(Convert.ToString(l("valor")), valor) Then Continue For
                ' Zero-based month index of the entry: with the period starting in month 11, an
                ' entry of month 1 of the next year gets 12 + 1 - 11 = 2, the third month column.
                Dim mes = (data.Year - inicio.Year) * 12 + data.Month - inicio.Month
                If mes < 0 OrElse mes >= meses Then Continue For
                Dim id = CInt(l("plano_conta_id"))
                ' New Decimal(meses) {} has meses + 1 elements, because VB takes the upper bound,
                ' and index meses holds the total. An account gets an array only when it has an
                ' entry inside the period.
                If Not contas.ContainsKey(id) Then contas(id) = New Decimal(meses) {}
                contas(id)(mes) += valor
                contas(id)(meses) += valor
            Next

            ' Columns are cleared too, because the number of month columns changes with the
            ' period.
            dgvDre.Rows.Clear()
            dgvDre.Columns.Clear()
            dgvDre.Columns.Add("Linha", "Demonstrativo")
            dgvDre.Columns(0).Width = 320
            ' Index 0 to meses makes meses month columns and a last Total column. Grid column i +
            ' 1 matches array index i, because column 0 holds the line's title.
            For i = 0 To meses
                Dim nome = If(i = meses, "Total", inicio.AddMonths(i).ToString("MM/yyyy"))
                dgvDre.Columns.Add(nome, nome)
                dgvDre.Columns(i + 1).DefaultCellStyle.Format = "N2"
                dgvDre.Columns(i + 1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            Next

            Dim resultado = New Decimal(meses) {}
            ' LINQ GroupBy keeps the groups in the order of their first row, so the groups follow
            ' the ORDER BY on g.ordem and g.id.
            For Each grupo In estrutura.AsEnumerable().GroupBy(Function(r) CInt(r("grupo_id")))
                ' The LEFT JOIN gives a group without active accounts one row with a null
                ' plano_conta_id. Dropping it leaves an empty list, so the group still shows as a
                ' line of zeros.
                Dim linhasConta = grupo.Where(Function(r) Not r.IsNull("plano_conta_id")).ToList()
                Dim somas = New Decimal(meses) {}
                For Each conta In linhasConta
                    ' Accounts that are configured but have no entries in the period are missing
                    ' from contas and add nothing.
                    If contas.ContainsKey(CInt(conta("plano_conta_id"))) Then
                        For i = 0 To meses
                            somas(i) += contas(CInt(conta("plano_conta_id")))(i)
                        Next
                    End If
                Next
                ' In the Resultado the groups that add (receitas) add and the others subtract,
                ' whatever the sign of their amounts.
                Dim sinal = If(CBool(grupo.First()("soma_no_resultado")), 1D, -1D)
                ' Index meses is filled here too but is replaced after the loop. For a subtracting
                ' group with months of 100 and -40, the monthly Resultado loses 140, while
                ' Math.Abs of its total of 60 would take off only 60.
                For i = 0 To meses
                    resultado(i) += sinal * Math.Abs(somas(i))
                Next

                ' The group line shows the signed sums; only the Resultado uses their absolute
                ' values.
                AdicionarLinha(CStr(grupo.First()("nome_grupo")), somas, Color.FromArgb(225, 235, 244), Color.Black, True)
                For Each conta In linhasConta.Where(Function(r) CBool(r("exibir_detalhe")))
                    Dim valores As Decimal() = Nothing
                    ' An account shown in detail but without entries in the period still gets a
                    ' line, with all zeros.
                    If Not contas.TryGetValue(CInt(conta("plano_conta_id")), valores) Then valores = New Decimal(meses) {}
                    ' The six spaces indent each account line under its group line.
                    AdicionarLinha("      " & CStr(conta("classificacao")) & " - " & CStr(conta("nome_conta")), valores, Color.White, Color.Black, False)
                Next
            Next
            ' The Resultado of the period is the sum of the monthly ones.
            resultado(meses) = resultado.Take(meses).Sum()
            AdicionarLinha("Resultado", resultado, CorAzulEscuro, Color.White, True)
            ' Leaves no row highlighted after the grid is rebuilt.
            dgvDre.ClearSelection()
        Catch ex As Exception
            ' Connection, query and conversion errors all end here as a message; nothing is
            ' rethrown.
            MessageBox.Show("Erro ao gerar DRE: " & ex.Message, "DRE Gerencial", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AdicionarLinha(titulo As String, valores As Decimal(), fundo As Color, texto As Color, negrito As Boolean)
        ' The cells are the title followed by each decimal boxed as Object, meses + 2 cells in
        ' all, one per column built in GerarDre. Rows.Add returns the index used to fetch the new
        ' row.
        Dim linha = dgvDre.Rows(dgvDre.Rows.Add(New Object() {titulo}.Concat(valores.Cast(Of Object)()).ToArray()))
        linha.DefaultCellStyle.BackColor = fundo
        linha.DefaultCellStyle.ForeColor = texto
        ' Bold lines get a bold copy of the grid's font; the other lines keep the grid's font.
        If negrito Then linha.DefaultCellStyle.Font = New Font(dgvDre.Font, FontStyle.Bold)
    End Sub
End Class
