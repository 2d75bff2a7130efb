' Shows one client's imported spreadsheets: a combo lists the imports, and picking one loads its
' cell records from SQL Server and pivots them into a wide DataTable shown in a read-only grid.
' tabelaAtual keeps the full unfiltered table. The search text, the per-column value selections
' and the per-column advanced conditions are combined by AplicarFiltros into a fresh filtered
' copy, which is then bound to the grid. Right-clicking a header edits that column's filters
' through frmFiltroColuna. Deleting an import logs history and removes the related rows in one
' transaction, then resets all state and reloads the list.
Imports System.Data
Imports System.Globalization
Imports Microsoft.Data.SqlClient

Public Class frmDadosImportados
    Inherits Form

    Private ReadOnly _clienteId As Integer
    Private ReadOnly _nomeCliente As String

    Private ReadOnly cboImportacao As New ComboBox()
    Private ReadOnly txtPesquisa As New TextBox()
    Private ReadOnly dgvDados As New DataGridView()
    Private ReadOnly lblResumo As New Label()
    ''' <summary>
    ''' Full pivoted table for the selected import, with "Nº Linha" as column 0. It stays Nothing
    ''' until an import is loaded and after a deletion, and every filter handler checks for that.
    ''' </summary>
    Private tabelaAtual As DataTable
    ''' <summary>
    ''' Column name mapped to the cell values allowed in that column. Keys ignore case under ordinal
    ''' comparison, so headers differing only in case share one entry.
    ''' </summary>
    Private ReadOnly filtrosColunas As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Column name mapped to a typed condition (date, number or text), applied together with
    ''' filtrosColunas.
    ''' </summary>
    Private ReadOnly filtrosAvancados As New Dictionary(Of String, FiltroAvancadoColuna)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(clienteId As Integer, nomeCliente As String)
        _clienteId = clienteId
        _nomeCliente = nomeCliente
        ' The controls must be laid out and bound to events before the first data load fills the
        ' combo.
        MontarTela()
        CarregarImportacoes()
    End Sub

    Private Sub MontarTela()
        Text = "Dados importados - " & _nomeCliente
        StartPosition = FormStartPosition.CenterParent
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1100, 650)

        Dim topo As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .Height = 90,
            .ColumnCount = 6,
            .Padding = New Padding(12),
            .BackColor = Color.FromArgb(235, 242, 248)
        }
        topo.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
        topo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        topo.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
        topo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        topo.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        topo.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140))

        cboImportacao.Dock = DockStyle.Fill
        cboImportacao.DropDownStyle = ComboBoxStyle.DropDownList
        txtPesquisa.Dock = DockStyle.Fill
        txtPesquisa.DefinirDica("Pesquisar em todas as colunas...")

        Dim btnLimparFiltros As New Button With {.Text = "Limpar filtros", .Dock = DockStyle.Fill}
        Dim btnExcluirImportacao As New Button With {.Text = "Excluir importação", .Dock = DockStyle.Fill}
        btnExcluirImportacao.BackColor = Color.FromArgb(255, 232, 232)
        btnExcluirImportacao.ForeColor = Color.FromArgb(150, 35, 35)
        btnExcluirImportacao.FlatStyle = FlatStyle.Flat

        topo.Controls.Add(New Label With {.Text = "Importação:", .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        topo.Controls.Add(cboImportacao, 1, 0)
        topo.Controls.Add(New Label With {.Text = "Pesquisar:", .TextAlign = ContentAlignment.MiddleLeft}, 2, 0)
        topo.Controls.Add(txtPesquisa, 3, 0)
        topo.Controls.Add(btnLimparFiltros, 4, 0)
        topo.Controls.Add(btnExcluirImportacao, 5, 0)

        dgvDados.Dock = DockStyle.Fill
        dgvDados.ReadOnly = True
        dgvDados.AllowUserToAddRows = False
        dgvDados.AllowUserToDeleteRows = False
        dgvDados.AutoGenerateColumns = True
        dgvDados.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        dgvDados.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgvDados.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        dgvDados.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvDados.MultiSelect = True
        dgvDados.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText
        dgvDados.RowHeadersVisible = True
        dgvDados.BackgroundColor = Color.White
        dgvDados.EnableHeadersVisualStyles = False
        dgvDados.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(225, 235, 244)
        dgvDados.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(20, 40, 60)

        lblResumo.Dock = DockStyle.Bottom
        lblResumo.Height = 34
        lblResumo.Padding = New Padding(10, 7, 10, 0)
        lblResumo.Text = "Selecione uma importação."

        ' SelectionChangeCommitted fires only on a user choice, so the programmatic DataSource and
        ' SelectedIndex changes in CarregarImportacoes do not trigger a data load.
        AddHandler cboImportacao.SelectionChangeCommitted, AddressOf ImportacaoAlterada
        AddHandler txtPesquisa.TextChanged, AddressOf PesquisaAlterada
        AddHandler btnLimparFiltros.Click, AddressOf LimparTodosFiltros
        AddHandler btnExcluirImportacao.Click, AddressOf ExcluirImportacao
        AddHandler dgvDados.ColumnHeaderMouseClick, AddressOf CabecalhoClicado

        ' Docking is resolved from the last added control backwards, so the Fill grid is added
        ' first and takes the space left after the top panel and bottom label.
        Controls.Add(dgvDados)
        Controls.Add(lblResumo)
        Controls.Add(topo)
    End Sub

    Private Sub CarregarImportacoes()
        Try
            Using cn = Conexao.Abrir()
                ' The combo text is built in SQL, for example "file.xlsx | 120 linhas | 8 colunas
                ' | 05/03/2024". Style 103 produces dd/mm/yyyy, and the list runs newest first.
                Dim sql = "SELECT id, nome_arquivo + ' | ' + CAST(total_linhas AS varchar(20)) + ' linhas | ' + " &
                          "CAST(total_colunas AS varchar(20)) + ' colunas | ' + CONVERT(varchar(16), data_importacao, 103) AS descricao " &
                          "FROM tb_planilhas_importadas WHERE cliente_id = @cliente_id ORDER BY data_importacao DESC"

                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.Add("@cliente_id", SqlDbType.Int).Value = _clienteId
                    Dim dt As New DataTable()
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using

                    cboImportacao.DataSource = dt
                    cboImportacao.DisplayMember = "descricao"
                    cboImportacao.ValueMember = "id"
                    ' Clears the automatic first selection, so no import loads until the user
                    ' picks one.
                    cboImportacao.SelectedIndex = -1
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Não foi possível carregar as importações: " & ex.Message)
        End Try
    End Sub

    Private Sub ImportacaoAlterada(sender As Object, e As EventArgs)
        ' SelectedValue can be the whole DataRowView instead of the id while the combo is being
        ' bound, and CInt would fail on it.
        If cboImportacao.SelectedValue Is Nothing OrElse TypeOf cboImportacao.SelectedValue Is DataRowView Then Return
        CarregarDados(CInt(cboImportacao.SelectedValue))
    End Sub

    Private Sub CarregarDados(planilhaId As Integer)
        Cursor = Cursors.WaitCursor

        Try
            ' Filters from the previous import refer to columns that may no longer exist, so they
            ' are cleared before the reload. Clearing the search box raises PesquisaAlterada,
            ' which returns early or refilters the old table before it is replaced.
            filtrosColunas.Clear()
            filtrosAvancados.Clear()
            txtPesquisa.Clear()

            Dim dtDados As New DataTable()
            Using cn = Conexao.Abrir()
                Dim sql = "SELECT numero_linha, nome_coluna, valor_coluna FROM tb_planilha_campos " &
                          "WHERE planilha_id = @planilha_id ORDER BY numero_linha, nome_coluna"

                Using cmd As New SqlCommand(sql, cn)
                    ' A value of 0 removes the command timeout, because a large import can return
                    ' many cell rows.
                    cmd.CommandTimeout = 0
                    cmd.Parameters.Add("@planilha_id", SqlDbType.Int).Value = planilhaId
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtDados)
                    End Using
                End Using
            End Using

            ' Pivots the long records into one row per spreadsheet line. For example (1,"A","x"),
            ' (1,"B","y"), (2,"A","z") become the columns Nº Linha, A and B, with rows 1|x|y and
            ' 2|z|DBNull, because a cell that has no record stays DBNull.
            tabelaAtual = New DataTable()
            tabelaAtual.Columns.Add("Nº Linha", GetType(Integer))

            Dim colunasPorNomeOriginal As New Dictionary(Of String, DataColumn)()
            ' Creates one column per distinct source name, in the order the names first appear in
            ' the sorted result. Names are made unique against the columns added so far, including
            ' "Nº Linha".
            For Each nomeColuna In dtDados.AsEnumerable().Select(Function(r) r.Field(Of String)("nome_coluna")).Distinct()
                Dim nomeUnico = ObterNomeUnico(nomeColuna)
                colunasPorNomeOriginal(nomeColuna) = tabelaAtual.Columns.Add(nomeUnico, GetType(String))
            Next

            For Each grupoLinha In dtDados.AsEnumerable().GroupBy(Function(r) r.Field(Of Integer)("numero_linha"))
                Dim novaLinha = tabelaAtual.NewRow()
                novaLinha("Nº Linha") = grupoLinha.Key

                For Each campo In grupoLinha
                    Dim nomeColuna = campo.Field(Of String)("nome_coluna")
                    If colunasPorNomeOriginal.ContainsKey(nomeColuna) Then
                        ' If a line has two records with the same column name, the later one
                        ' overwrites the earlier. A stored NULL value becomes an empty string.
                        novaLinha(colunasPorNomeOriginal(nomeColuna)) = If(campo.IsNull("valor_coluna"), "", campo.Field(Of String)("valor_coluna"))
                    End If
                Next

                tabelaAtual.Rows.Add(novaLinha)
            Next

            ' The grid binds to the full table here. AplicarFiltros later replaces it with a
            ' filtered copy.
            dgvDados.DataSource = tabelaAtual.DefaultView
            AtualizarCabecalhosFiltrados()
            AtualizarResumo()
        Catch ex As Exception
            MessageBox.Show("Não foi possível montar a tabela importada: " & ex.Message)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Produces a column name unused in tabelaAtual. Blank names become "COLUNA_SEM_NOME" and names
    ''' are trimmed, so " A" and "A" become "A" and "A (2)". A third collision gives "A (3)",
    ''' because the counter keeps rising until Contains is false.
    ''' </summary>
    Private Function ObterNomeUnico(nomeOriginal As String) As String
        Dim nomeBase = If(String.IsNullOrWhiteSpace(nomeOriginal), "COLUNA_SEM_NOME", nomeOriginal.Trim())
        Dim nome = nomeBase
        Dim contador = 2

        Do While tabelaAtual.Columns.Contains(nome)
            nome = nomeBase & " (" & contador & ")"
            contador += 1
        Loop

        Return nome
    End Function

    Private Sub PesquisaAlterada(sender As Object, e As EventArgs)
        If tabelaAtual Is Nothing Then Exit Sub
        AplicarFiltros()
    End Sub

    Private Sub CabecalhoClicado(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Only a right-click on a real column header opens the filter, and only once data is
        ' loaded. Left-clicks stay with the grid's built-in sorting.
        If e.Button <> MouseButtons.Right OrElse e.ColumnIndex < 0 OrElse tabelaAtual Is Nothing Then Exit Sub

        Dim nomeColuna = dgvDados.Columns(e.ColumnIndex).DataPropertyName
        If String.IsNullOrWhiteSpace(nomeColuna) Then nomeColuna = dgvDados.Columns(e.ColumnIndex).Name
        ' The offered values come from the full table, not the filtered view, so values hidden by
        ' other filters remain selectable. Case-insensitive Distinct keeps the first spelling, and
        ' nulls are listed as "".
        Dim valores = tabelaAtual.AsEnumerable().
            Select(Function(r) If(r.IsNull(nomeColuna), "", Convert.ToString(r(nomeColuna)))).
            Distinct(StringComparer.CurrentCultureIgnoreCase).
            OrderBy(Function(v) v, StringComparer.CurrentCultureIgnoreCase).
            ToList()

        Dim selecionados As HashSet(Of String) = Nothing
        If filtrosColunas.ContainsKey(nomeColuna) Then
            ' Passes a copy, so the dialog never receives the stored set itself.
            selecionados = New HashSet(Of String)(filtrosColunas(nomeColuna), StringComparer.CurrentCultureIgnoreCase)
        End If

        Dim filtroAvancado As FiltroAvancadoColuna = Nothing
        If filtrosAvancados.ContainsKey(nomeColuna) Then
            filtroAvancado = filtrosAvancados(nomeColuna)
        End If

        Using filtro As New frmFiltroColuna(nomeColuna, valores, selecionados, filtroAvancado)
            If filtro.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            If filtro.LimparFiltro Then
                filtrosColunas.Remove(nomeColuna)
                filtrosAvancados.Remove(nomeColuna)
            Else
                ' Selecting every value equals having no filter, so the entry is removed. That
                ' keeps the header unmarked and skips the per-row check.
                If filtro.ValoresSelecionados.Count = valores.Count Then
                    filtrosColunas.Remove(nomeColuna)
                Else
                    filtrosColunas(nomeColuna) = filtro.ValoresSelecionados
                End If

                If filtro.FiltroAvancado Is Nothing Then
                    filtrosAvancados.Remove(nomeColuna)
                Else
                    filtrosAvancados(nomeColuna) = filtro.FiltroAvancado
                End If
            End If
        End Using

        ' Runs even when the dialog is cancelled or LimparFiltro was chosen, so the grid always
        ' matches the dictionaries.
        AplicarFiltros()
    End Sub

    Private Sub LimparTodosFiltros(sender As Object, e As EventArgs)
        filtrosColunas.Clear()
        filtrosAvancados.Clear()
        ' Clearing the text raises PesquisaAlterada, which also filters. The explicit call below
        ' still covers the case where the box was already empty.
        txtPesquisa.Clear()
        AplicarFiltros()
    End Sub

    Private Sub ExcluirImportacao(sender As Object, e As EventArgs)
        If cboImportacao.SelectedValue Is Nothing OrElse TypeOf cboImportacao.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecione a importação que deseja excluir.")
            Exit Sub
        End If

        Dim planilhaId = CInt(cboImportacao.SelectedValue)
        ' Captured before CarregarImportacoes rebinds the combo. The same text is used in the
        ' confirmation dialog and in the history record.
        Dim nomeImportacao = cboImportacao.Text

        Dim confirmar = MessageBox.Show(
            "Excluir definitivamente esta importação?" & Environment.NewLine & Environment.NewLine &
            nomeImportacao & Environment.NewLine & Environment.NewLine &
            "Também serão removidas configurações, regras e classificações vinculadas.",
            "Confirmar exclusão",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button2)

        If confirmar <> DialogResult.Yes Then Exit Sub

        Try
            Using cn = Conexao.Abrir()
                cn.Open()
                Using tx = cn.BeginTransaction()
                    ' The history row is written inside the same transaction, so it is rolled back
                    ' together with the deletes if any statement fails. The column count subtracts
                    ' 1 to leave out "Nº Linha".
                    HistoricoImportacao.Registrar(cn, tx, _clienteId, planilhaId, nomeImportacao, "DADOS", "EXCLUSAO", "CONCLUIDA", 1, If(tabelaAtual Is Nothing, 0, tabelaAtual.Rows.Count), If(tabelaAtual Is Nothing, 0, tabelaAtual.Columns.Count - 1), "Importação e dados relacionados excluídos pelo usuário.")

                    ' Child tables are emptied before tb_planilhas_importadas, the parent. The
                    ' OBJECT_ID checks skip tables absent from the database, while the remaining
                    ' DELETEs require their tables to exist. All statements run as one batch on
                    ' the transaction.
                    Dim sql = "
                        IF OBJECT_ID('dbo.tb_importacao_arquivos_brutos','U') IS NOT NULL
                            DELETE FROM dbo.tb_importacao_arquivos_brutos WHERE cliente_id=@cliente_id AND planilha_id=@planilha_id;
                        IF OBJECT_ID('dbo.tb_regras_classificacao','U') IS NOT NULL
                            DELETE FROM dbo.tb_regras_classificacao WHERE cliente_id=@cliente_id AND planilha_id=@planilha_id;
                        IF OBJECT_ID('dbo.tb_planilha_colunas_config','U') IS NOT NULL
                            DELETE FROM dbo.tb_planilha_colunas_config WHERE cliente_id=@cliente_id AND planilha_id=@planilha_id;
                        DELETE FROM dbo.tb_lancamentos_classificados WHERE cliente_id=@cliente_id AND planilha_id=@planilha_id;
                        DELETE FROM dbo.tb_planilha_campos WHERE planilha_id=@planilha_id;
                        DELETE FROM dbo.tb_planilha_linhas WHERE planilha_id=@planilha_id;
                        DELETE FROM dbo.tb_planilhas_importadas WHERE id=@planilha_id AND cliente_id=@cliente_id;
                    "

                    Using cmd As New SqlCommand(sql, cn, tx)
                        cmd.CommandTimeout = 0
                        cmd.Parameters.Add("@cliente_id", SqlDbType.Int).Value = _clienteId
                        cmd.Parameters.Add("@planilha_id", SqlDbType.Int).Value = planilhaId
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Nothing is committed until every statement succeeds. An exception leaves the
                    ' Using block with the transaction uncommitted, and disposing it rolls the
                    ' work back.
                    tx.Commit()
                End Using
            End Using

            ' Drops the deleted import's table, grid binding and filters before reloading the
            ' list, so no handler works on removed data.
            tabelaAtual = Nothing
            dgvDados.DataSource = Nothing
            filtrosColunas.Clear()
            filtrosAvancados.Clear()
            txtPesquisa.Clear()
            lblResumo.Text = "Importação excluída com segurança."
            CarregarImportacoes()
            MessageBox.Show("Importação e dados relacionados excluídos com sucesso.", "Exclusão concluída", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("A exclusão foi cancelada e nenhum dado foi alterado." & Environment.NewLine & Environment.NewLine & ex.Message,
                "Erro na exclusão", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid contents from tabelaAtual. Clone copies only the schema, and ImportRow
    ''' adds each row that passes the search, the value selections and the advanced conditions, all
    ''' three required (AND).
    ''' </summary>
    Private Sub AplicarFiltros()
        If tabelaAtual Is Nothing Then Exit Sub

        Dim termo = txtPesquisa.Text.Trim()
        Dim tabelaFiltrada = tabelaAtual.Clone()

        For Each linha As DataRow In tabelaAtual.Rows
            If LinhaAtendePesquisa(linha, termo) AndAlso LinhaAtendeSelecoes(linha) AndAlso LinhaAtendeFiltrosAvancados(linha) Then
                tabelaFiltrada.ImportRow(linha)
            End If
        Next

        dgvDados.DataSource = tabelaFiltrada.DefaultView
        AtualizarCabecalhosFiltrados()
        AtualizarResumo()
    End Sub

    Private Function LinhaAtendePesquisa(linha As DataRow, termo As String) As Boolean
        If String.IsNullOrWhiteSpace(termo) Then Return True

        For Each coluna As DataColumn In tabelaAtual.Columns
            If Convert.ToString(linha(coluna)).IndexOf(termo, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Every filtered column must pass. An empty selection set rejects all rows, and null cells are
    ''' compared as "", matching how the values were listed in CabecalhoClicado.
    ''' </summary>
    Private Function LinhaAtendeSelecoes(linha As DataRow) As Boolean
        For Each filtro In filtrosColunas
            Dim valorLinha = If(linha.IsNull(filtro.Key), "", Convert.ToString(linha(filtro.Key)))
            If filtro.Value.Count = 0 OrElse Not filtro.Value.Contains(valorLinha) Then Return False
        Next
        Return True
    End Function

    Private Function LinhaAtendeFiltrosAvancados(linha As DataRow) As Boolean
        For Each filtro In filtrosAvancados
            Dim valorLinha = If(linha.IsNull(filtro.Key), "", Convert.ToString(linha(filtro.Key)))
            If Not AtendeFiltroAvancado(valorLinha, filtro.Value) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' A value that cannot be parsed as a date or number fails that filter. An operator not listed
    ''' in any Select Case falls through to Return True, and the row passes.
    ''' </summary>
    Private Function AtendeFiltroAvancado(valorTexto As String, filtro As FiltroAvancadoColuna) As Boolean
        If filtro.Tipo = "DATA" Then
            Dim data As Date
            ' Date.TryParse uses the current culture, so a text such as "03/05/2024" is read
            ' according to the machine's settings.
            If Not Date.TryParse(valorTexto, data) Then Return False

            Dim inicio = CDate(filtro.Valor1).Date
            ' Without Valor2, the end equals the start, so "Entre" behaves like "Igual a". Times
            ' are dropped on both sides, so comparisons are by day only.
            Dim fim = If(filtro.Valor2 Is Nothing, inicio, CDate(filtro.Valor2).Date)

            Select Case filtro.Operador
                Case "Igual a" : Return data.Date = inicio
                Case "Antes de" : Return data.Date < inicio
                Case "Em ou antes de" : Return data.Date <= inicio
                Case "Depois de" : Return data.Date > inicio
                Case "Em ou depois de" : Return data.Date >= inicio
                Case "Entre" : Return data.Date >= inicio AndAlso data.Date <= fim
            End Select
        ElseIf filtro.Tipo = "NUMERO" Then
            Dim numero As Decimal
            If Not TentarDecimal(valorTexto, numero) Then Return False

            Dim inicio = Convert.ToDecimal(filtro.Valor1)
            Dim fim = If(filtro.Valor2 Is Nothing, inicio, Convert.ToDecimal(filtro.Valor2))

            Select Case filtro.Operador
                Case "Igual a" : Return numero = inicio
                Case "Maior que" : Return numero > inicio
                Case "Maior ou igual a" : Return numero >= inicio
                Case "Menor que" : Return numero < inicio
                Case "Menor ou igual a" : Return numero <= inicio
                Case "Entre" : Return numero >= inicio AndAlso numero <= fim
            End Select
        Else
            ' Text comparisons ignore case under the current culture. Valor2 is not used for text
            ' filters.
            Dim valor = Convert.ToString(filtro.Valor1)
            Select Case filtro.Operador
                Case "Contém" : Return valorTexto.IndexOf(valor, StringComparison.CurrentCultureIgnoreCase) >= 0
                Case "Não contém" : Return valorTexto.IndexOf(valor, StringComparison.CurrentCultureIgnoreCase) < 0
                Case "Começa com" : Return valorTexto.StartsWith(valor, StringComparison.CurrentCultureIgnoreCase)
                Case "Termina com" : Return valorTexto.EndsWith(valor, StringComparison.CurrentCultureIgnoreCase)
                Case "Igual a" : Return valorTexto.Equals(valor, StringComparison.CurrentCultureIgnoreCase)
            End Select
        End If

        Return True
    End Function

    ''' <summary>
    ''' Parses decimals from either Brazilian or dotted formats. A comma selects pt-BR, so "R$
    ''' 1.234,56" becomes 1234.56 and "1,5" becomes 1.5. Without a comma the invariant culture is
    ''' tried first, so "1234.56" gives 1234.56 and "1.234" gives 1.234, not 1234. It is Friend
    ''' Shared, so other classes in the assembly can call it without an instance.
    ''' </summary>
    Friend Shared Function TentarDecimal(texto As String, ByRef valor As Decimal) As Boolean
        Dim limpo = texto.Trim().Replace("R$", "").Trim()

        If limpo.Contains(",") Then
            Return Decimal.TryParse(limpo, NumberStyles.Any, CultureInfo.GetCultureInfo("pt-BR"), valor)
        End If

        ' The current culture is only a fallback for text the invariant culture rejects under
        ' NumberStyles.Any.
        Return Decimal.TryParse(limpo, NumberStyles.Any, CultureInfo.InvariantCulture, valor) OrElse
               Decimal.TryParse(limpo, NumberStyles.Any, CultureInfo.CurrentCulture, valor)
    End Function

    Private Function EscaparLike(valor As String) As String
        Return valor.
            Replace("'", "''").
            Replace("[", "[[]").
            Replace("%", "[%]").
            Replace("*", "[*]")
    End Function

    Private Sub AtualizarCabecalhosFiltrados()
        For Each coluna As DataGridViewColumn In dgvDados.Columns
            Dim possuiFiltro = filtrosColunas.ContainsKey(coluna.DataPropertyName) OrElse
                               filtrosAvancados.ContainsKey(coluna.DataPropertyName)

            coluna.HeaderCell.Style.BackColor = If(possuiFiltro,
                Color.FromArgb(255, 218, 120),
                Color.FromArgb(225, 235, 244))
            coluna.HeaderText = If(possuiFiltro, "▼ " & coluna.DataPropertyName, coluna.DataPropertyName)
        Next
    End Sub

    ''' <summary>
    ''' Compares the visible grid rows with the full table, for example "37 de 1.200 linhas" under
    ''' the current culture's N0 format. AllowUserToAddRows is False, so the grid count has no extra
    ''' new row. "Nº Linha" is left out of the column count.
    ''' </summary>
    Private Sub AtualizarResumo()
        If tabelaAtual Is Nothing Then Exit Sub
        lblResumo.Text = dgvDados.Rows.Count.ToString("N0") & " de " & tabelaAtual.Rows.Count.ToString("N0") & " linhas | " &
                         (tabelaAtual.Columns.Count - 1).ToString("N0") & " colunas | clique para ordenar; botão direito no cabeçalho filtra; Ctrl+C copia"
    End Sub

End Class
