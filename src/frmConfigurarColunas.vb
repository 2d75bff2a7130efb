' Lets a user pick an active client and one of that client's imported spreadsheets, then edit how
' each spreadsheet column is configured: display name, data type, field role, visibility,
' classification and filter use, order and active flag. Each column's name and two sample values
' come from the stored cells, merged in SQL with any saved configuration or with defaults. Saving
' replaces the whole configuration for that client and sheet in one transaction and then reloads
' the grid. A suggestion button fills type, role and flags from the column name and samples.
Imports Microsoft.Data.SqlClient

Public Class frmConfigurarColunas

    ''' <summary>
    ''' Hidden from the designer and never serialized, so it is only set in code by whoever opens
    ''' the form, before Load runs; a value above zero locks the form to that client.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ClienteIdPreSelecionado As Integer

    ''' <summary>
    ''' The grid columns must exist before any row is added, and the client list must be bound
    ''' before a preselected id can be chosen in it.
    ''' </summary>
    Private Sub frmConfigurarColunas_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ConfigurarGrid()
        CarregarClientes()

        ' Assigning SelectedValue in code does not raise SelectionChangeCommitted, so the sheet
        ' list is loaded explicitly here. If the id is not among the active clients, nothing is
        ' selected and CarregarPlanilhasDoCliente returns at its first guard.
        If ClienteIdPreSelecionado > 0 Then
            cboCliente.SelectedValue = ClienteIdPreSelecionado
            cboCliente.Enabled = False

            CarregarPlanilhasDoCliente()
        End If

    End Sub

    Private Sub ConfigurarGrid()

        ' Clears any earlier binding, columns and rows so a second call starts from an empty grid.
        dgvColunas.DataSource = Nothing
        dgvColunas.Columns.Clear()
        dgvColunas.Rows.Clear()

        dgvColunas.AutoGenerateColumns = False
        dgvColunas.AllowUserToAddRows = False
        dgvColunas.AllowUserToDeleteRows = False
        dgvColunas.ReadOnly = False
        dgvColunas.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvColunas.MultiSelect = False
        dgvColunas.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells

        ' 1. Nome original
        Dim colNomeColuna As New DataGridViewTextBoxColumn()
        colNomeColuna.Name = "colNomeColuna"
        colNomeColuna.HeaderText = "Nome Coluna"
        colNomeColuna.ReadOnly = True
        dgvColunas.Columns.Add(colNomeColuna)

        ' 2. Nome exibido
        Dim colNomeExibicao As New DataGridViewTextBoxColumn()
        colNomeExibicao.Name = "colNomeExibicao"
        colNomeExibicao.HeaderText = "Nome Exibição"
        dgvColunas.Columns.Add(colNomeExibicao)

        ' 3. Tipo de dado (ComboBox)
        Dim colTipoDado As New DataGridViewComboBoxColumn()
        colTipoDado.Name = "colTipoDado"
        colTipoDado.HeaderText = "Tipo Dado"
        colTipoDado.FlatStyle = FlatStyle.Flat
        ' A combo cell shows an error when given a value outside its Items, so these seven strings
        ' must cover every value NormalizarTipoDado can return.
        colTipoDado.Items.AddRange("Texto", "Número", "Moeda", "Data", "Inteiro", "Percentual", "Booleano")
        dgvColunas.Columns.Add(colTipoDado)

        ' 4. Função do campo (ComboBox)
        Dim colFuncaoCampo As New DataGridViewComboBoxColumn()
        colFuncaoCampo.Name = "colFuncaoCampo"
        colFuncaoCampo.HeaderText = "Função do Campo"
        colFuncaoCampo.Width = 150
        colFuncaoCampo.FlatStyle = FlatStyle.Flat
        ' These display strings are what the save check counts ("Valor", "Data") and what
        ' NormalizarFuncaoCampo turns into stored codes; "Nenhuma" is saved as NULL.
        colFuncaoCampo.Items.AddRange("Nenhuma", "Data", "Valor", "Descrição", "Documento", "Cliente/Fornecedor", "Categoria")
        dgvColunas.Columns.Add(colFuncaoCampo)

        ' 5. Visualizar (CheckBox)
        Dim colVisualizar As New DataGridViewCheckBoxColumn()
        colVisualizar.Name = "colVisualizar"
        colVisualizar.HeaderText = "Visualizar"
        dgvColunas.Columns.Add(colVisualizar)

        ' 6. Usar na classificação (CheckBox)
        Dim colUsarClassificacao As New DataGridViewCheckBoxColumn()
        colUsarClassificacao.Name = "colUsarClassificacao"
        colUsarClassificacao.HeaderText = "Usar Classificação"
        dgvColunas.Columns.Add(colUsarClassificacao)

        ' 7. Usar no filtro (CheckBox)
        Dim colUsarFiltro As New DataGridViewCheckBoxColumn()
        colUsarFiltro.Name = "colUsarFiltro"
        colUsarFiltro.HeaderText = "Usar Filtro"
        dgvColunas.Columns.Add(colUsarFiltro)

        ' 8. Ordem
        Dim colOrdem As New DataGridViewTextBoxColumn()
        colOrdem.Name = "colOrdem"
        colOrdem.HeaderText = "Ordem"
        dgvColunas.Columns.Add(colOrdem)

        ' 9. Ativa
        Dim colAtiva As New DataGridViewCheckBoxColumn()
        colAtiva.Name = "colAtiva"
        colAtiva.HeaderText = "Ativa"
        dgvColunas.Columns.Add(colAtiva)

        ' 10. Exemplo Valor 1 (somente leitura)
        Dim colExemplo1 As New DataGridViewTextBoxColumn()
        ' The two sample columns are read-only: they are filled from the stored cells and never
        ' saved, only read by the suggestion logic.
        colExemplo1.Name = "colExemplo1"
        colExemplo1.HeaderText = "Exemplo 1"
        colExemplo1.ReadOnly = True
        dgvColunas.Columns.Add(colExemplo1)

        ' 11. Exemplo Valor 2 (somente leitura)
        Dim colExemplo2 As New DataGridViewTextBoxColumn()
        colExemplo2.Name = "colExemplo2"
        colExemplo2.HeaderText = "Exemplo 2"
        colExemplo2.ReadOnly = True
        dgvColunas.Columns.Add(colExemplo2)

    End Sub

    ''' <summary>
    ''' Only active clients are listed, sorted by name; a database error is shown and leaves the
    ''' combo unbound.
    ''' </summary>
    Private Sub CarregarClientes()

        Try
            Using conn As SqlConnection = Conexao.Abrir()

                Dim sql As String = "
                    SELECT id, razao_social
                    FROM tb_clientes
                    WHERE ativo = 1
                    ORDER BY razao_social
                "

                Dim da As New SqlDataAdapter(sql, conn)
                Dim dt As New DataTable()
                da.Fill(dt)

                cboCliente.DataSource = dt
                cboCliente.DisplayMember = "razao_social"
                cboCliente.ValueMember = "id"
                ' Starts with no client selected, so the user must choose one before the sheet
                ' list loads.
                cboCliente.SelectedIndex = -1
            End Using
        Catch ex As Exception
            MessageBox.Show("Erro ao carregar clientes: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs only on a user-made choice. Clearing the grid and the sheet list first keeps the
    ''' columns of the previous client's sheet from being saved under the new client.
    ''' </summary>
    Private Sub cboCliente_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cboCliente.SelectionChangeCommitted

        dgvColunas.DataSource = Nothing
        dgvColunas.Rows.Clear()
        cboPlanilha.DataSource = Nothing

        CarregarPlanilhasDoCliente()
    End Sub

    ''' <summary>
    ''' Fills the sheet combo for the selected client. Each guard avoids calling CInt on something
    ''' that is not an id: no selection, a null value, or a DataRowView, which SelectedValue returns
    ''' while ValueMember is not yet applied to the binding.
    ''' </summary>
    Private Sub CarregarPlanilhasDoCliente()

        If cboCliente.SelectedIndex = -1 Then
            Exit Sub
        End If

        If cboCliente.SelectedValue Is Nothing Then
            Exit Sub
        End If

        If TypeOf cboCliente.SelectedValue Is DataRowView Then
            Exit Sub
        End If

        Try
            Using conn As SqlConnection = Conexao.Abrir()

                ' Each entry reads "file name | N linhas | dd/mm/yyyy" (style 103), newest import
                ' first; the combo value is the sheet id.
                Dim sql As String = "
                SELECT
                    id,
                    nome_arquivo +
                    ' | ' +
                    CAST(total_linhas AS VARCHAR(20)) +
                    ' linhas | ' +
                    CONVERT(VARCHAR(10), data_importacao, 103) AS descricao
                FROM tb_planilhas_importadas
                WHERE cliente_id = @cliente_id
                ORDER BY data_importacao DESC
            "

                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@cliente_id", CInt(cboCliente.SelectedValue))

                    Dim da As New SqlDataAdapter(cmd)
                    Dim dt As New DataTable()
                    da.Fill(dt)

                    cboPlanilha.DataSource = dt
                    cboPlanilha.DisplayMember = "descricao"
                    cboPlanilha.ValueMember = "id"
                    ' Leaves no sheet selected, so loading columns requires an explicit choice.
                    cboPlanilha.SelectedIndex = -1
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Erro ao carregar planilhas: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Both combos must hold a real selection, and neither value may still be a DataRowView, before
    ''' the columns query can convert them to ids.
    ''' </summary>
    Private Sub btnCarregarColunas_Click(sender As Object, e As EventArgs) Handles btnCarregarColunas.Click

        If cboCliente.SelectedIndex = -1 OrElse cboPlanilha.SelectedIndex = -1 Then
            MessageBox.Show("Selecione o cliente e a planilha.")
            Exit Sub
        End If

        If TypeOf cboCliente.SelectedValue Is DataRowView Then Exit Sub
        If TypeOf cboPlanilha.SelectedValue Is DataRowView Then Exit Sub

        CarregarColunasDaPlanilha()

    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the database: one row per distinct column name in the sheet's stored
    ''' cells, with saved settings where they exist and defaults otherwise. Also called after a
    ''' successful save to show what was persisted.
    ''' </summary>
    Private Sub CarregarColunasDaPlanilha()

        If cboCliente.SelectedValue Is Nothing Then
            Exit Sub
        End If

        If cboPlanilha.SelectedValue Is Nothing Then
            Exit Sub
        End If

        Try
            Dim clienteId As Integer = CInt(cboCliente.SelectedValue)
            Dim planilhaId As Integer = CInt(cboPlanilha.SelectedValue)

            ' Rows are cleared before the query runs, so a failing query leaves the grid empty
            ' instead of mixing old and new rows.
            dgvColunas.Rows.Clear()

            Using conn As SqlConnection = Conexao.Abrir()

                ' Opens the connection only if Conexao.Abrir hands it back closed.
                If conn.State <> ConnectionState.Open Then
                    conn.Open()
                End If

                ' The CTE numbers the distinct columns by the first row each appears in, ties
                ' broken by name; for example A and B first in row 1 and C first in row 3 give
                ' A=1, B=2, C=3. The LEFT JOIN adds saved settings, and each COALESCE supplies the
                ' default when none is saved. EX1 is the first non-blank value by row number; EX2
                ' is the first non-blank value after EX1's row. With blank, x, blank and y in rows
                ' 1 to 4, the samples are x and y.
                Dim sql As String = "
                            WITH Colunas AS
                            (
                                SELECT
                                    nome_coluna,
                                    ROW_NUMBER() OVER (
                                        ORDER BY MIN(numero_linha), nome_coluna
                                    ) AS ordem_padrao
                                FROM tb_planilha_campos
                                WHERE planilha_id = @planilha_id
                                GROUP BY nome_coluna
                            )
                            SELECT
                                C.nome_coluna,

                                COALESCE(
                                    CFG.nome_exibicao,
                                    C.nome_coluna
                                ) AS nome_exibicao,

                                COALESCE(
                                    CFG.tipo_dado,
                                    'Texto'
                                ) AS tipo_dado,

                                COALESCE(
                                    CFG.funcao_campo,
                                    ''
                                ) AS funcao_campo,

                                COALESCE(
                                    CFG.visualizar,
                                    1
                                ) AS visualizar,

                                COALESCE(
                                    CFG.usar_classificacao,
                                    0
                                ) AS usar_classificacao,

                                COALESCE(
                                    CFG.usar_filtro,
                                    0
                                ) AS usar_filtro,

                                COALESCE(
                                    CFG.ordem_exibicao,
                                    C.ordem_padrao
                                ) AS ordem_exibicao,

                                COALESCE(
                                    CFG.ativa,
                                    1
                                ) AS ativa,

                                COALESCE(EX1.valor_coluna, '') AS exemplo_1,
                                COALESCE(EX2.valor_coluna, '') AS exemplo_2

                            FROM Colunas C

                            LEFT JOIN tb_planilha_colunas_config CFG
                                ON CFG.cliente_id = @cliente_id
                               AND CFG.planilha_id = @planilha_id
                               AND CFG.nome_coluna = C.nome_coluna

                            OUTER APPLY
                            (
                                SELECT TOP 1
                                    PC.valor_coluna
                                FROM tb_planilha_campos PC
                                WHERE PC.planilha_id = @planilha_id
                                  AND PC.nome_coluna = C.nome_coluna
                                  AND NULLIF(LTRIM(RTRIM(PC.valor_coluna)), '') IS NOT NULL
                                ORDER BY PC.numero_linha
                            ) EX1

                            OUTER APPLY
                            (
                                SELECT TOP 1
                                    PC.valor_coluna
                                FROM tb_planilha_campos PC
                                WHERE PC.planilha_id = @planilha_id
                                  AND PC.nome_coluna = C.nome_coluna
                                  AND NULLIF(LTRIM(RTRIM(PC.valor_coluna)), '') IS NOT NULL
                                  AND PC.numero_linha >
                                  (
                                      SELECT MIN(PC2.numero_linha)
                                      FROM tb_planilha_campos PC2
                                      WHERE PC2.planilha_id = @planilha_id
                                        AND PC2.nome_coluna = C.nome_coluna
                                        AND NULLIF(LTRIM(RTRIM(PC2.valor_coluna)), '') IS NOT NULL
                                  )
                                ORDER BY PC.numero_linha
                            ) EX2

                            ORDER BY
                                COALESCE(
                                    CFG.ordem_exibicao,
                                    C.ordem_padrao
                                )
                        "

                Using cmd As New SqlCommand(sql, conn)
                    ' The query scans the cell table several times per column, so the timeout is
                    ' raised to 120 seconds.
                    cmd.CommandTimeout = 120
                    cmd.Parameters.Add("@cliente_id", SqlDbType.Int).Value = clienteId
                    cmd.Parameters.Add("@planilha_id", SqlDbType.Int).Value = planilhaId

                    Using dr As SqlDataReader = cmd.ExecuteReader()

                        While dr.Read()
                            Dim i As Integer = dgvColunas.Rows.Add()
                            Dim row As DataGridViewRow = dgvColunas.Rows(i)

                            Dim funcaoCampo As String =
                                dr("funcao_campo").ToString()

                            ' The stored role code (for example DESCRICAO, or '' when none is
                            ' saved) is turned into its combo label; anything unknown shows as
                            ' "Nenhuma".
                            row.Cells("colFuncaoCampo").Value = ExibirFuncaoCampo(funcaoCampo)
                            row.Cells("colNomeColuna").Value = dr("nome_coluna").ToString()
                            row.Cells("colNomeExibicao").Value = dr("nome_exibicao").ToString()
                            ' Types saved under other spellings (for example "varchar" or "money")
                            ' are mapped onto a combo item, so the cell never gets a value missing
                            ' from the list.
                            row.Cells("colTipoDado").Value = NormalizarTipoDado(dr("tipo_dado").ToString())
                            row.Cells("colVisualizar").Value = Convert.ToBoolean(dr("visualizar"))
                            row.Cells("colUsarClassificacao").Value = Convert.ToBoolean(dr("usar_classificacao"))
                            row.Cells("colUsarFiltro").Value = Convert.ToBoolean(dr("usar_filtro"))
                            row.Cells("colOrdem").Value = Convert.ToInt32(dr("ordem_exibicao"))
                            row.Cells("colAtiva").Value = Convert.ToBoolean(dr("ativa"))
                            row.Cells("colExemplo1").Value = dr("exemplo_1").ToString()
                            row.Cells("colExemplo2").Value = dr("exemplo_2").ToString()
                        End While

                    End Using
                End Using

            End Using

        Catch ex As Exception
            MessageBox.Show(
            "Erro ao carregar colunas: " & ex.Message,
            "Configurar colunas",
            MessageBoxButtons.OK,
            MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Maps stored role codes to combo labels, case- and space-insensitively; the reverse of
    ''' NormalizarFuncaoCampo. For example " cliente_fornecedor " becomes "Cliente/Fornecedor", and
    ''' "" becomes "Nenhuma". A null argument is not handled.
    ''' </summary>
    Private Function ExibirFuncaoCampo(valor As String) As String

        Select Case valor.Trim().ToUpperInvariant()
            Case "DATA"
                Return "Data"
            Case "VALOR"
                Return "Valor"
            Case "DESCRICAO"
                Return "Descrição"
            Case "DOCUMENTO"
                Return "Documento"
            Case "CLIENTE_FORNECEDOR"
                Return "Cliente/Fornecedor"
            Case "CATEGORIA"
                Return "Categoria"
            Case Else
                Return "Nenhuma"
        End Select

    End Function

    ''' <summary>
    ''' Folds data-type spellings into the seven combo items. Input is trimmed and upper-cased, so
    ''' "numeric", "Float" and "Número" all give "Número". Blank and unknown input fall back to
    ''' "Texto".
    ''' </summary>
    Private Function NormalizarTipoDado(tipo As String) As String

        If String.IsNullOrWhiteSpace(tipo) Then
            Return "Texto"
        End If

        Select Case tipo.Trim().ToUpperInvariant()

            ' ===== TEXTO =====
            Case "TEXTO", "STRING", "VARCHAR", "NVARCHAR"
                Return "Texto"

            ' ===== NUMÉRICO INTEIRO =====
            Case "INTEIRO", "INT", "INTEGER", "BIGINT"
                Return "Inteiro"

            ' ===== NUMÉRICO DECIMAL =====
            Case "NÚMERO", "NUMERO", "DECIMAL", "NUMERIC",
                 "DOUBLE", "REAL", "FLOAT"
                Return "Número"

            ' ===== MOEDA =====
            Case "MOEDA", "CURRENCY", "MONEY"
                Return "Moeda"

            ' ===== PERCENTUAL =====
            Case "PERCENTUAL", "PORCENTAGEM", "PERCENT"
                Return "Percentual"

            ' ===== BOOLEANO =====
            Case "BOOLEANO", "BOOLEAN", "BOOL", "BIT"
                Return "Booleano"

            ' ===== DATA =====
            Case "DATA", "DATE", "DATETIME"
                Return "Data"

            ' ===== DEFAULT =====
            Case Else
                Return "Texto"

        End Select

    End Function

    ''' <summary>
    ''' Saves the grid as the full configuration of the selected client and sheet. It requires a
    ''' real selection, loaded rows, and exactly one column with each of the roles Valor and Data.
    ''' </summary>
    Private Sub btnSalvarConfiguracao_Click(sender As Object, e As EventArgs) Handles btnSalvarConfiguracao.Click
        If cboCliente.SelectedIndex = -1 OrElse
           cboPlanilha.SelectedIndex = -1 OrElse
           TypeOf cboCliente.SelectedValue Is DataRowView OrElse
           TypeOf cboPlanilha.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecione o cliente e a planilha.")
            Exit Sub
        End If

        If dgvColunas.Rows.Count = 0 Then
            MessageBox.Show("Carregue as colunas antes de salvar.")
            Exit Sub
        End If

        ' Commits a cell still being edited, for example a role combo just changed, so the counts
        ' below see its new value.
        dgvColunas.EndEdit()
        Validate()

        ' Counts the rows whose role label is "Valor", ignoring case. Zero or two or more such
        ' rows stop the save.
        Dim totalColunaValor =
    dgvColunas.Rows.Cast(Of DataGridViewRow)() _
        .Where(Function(row) Not row.IsNewRow) _
        .Count(Function(row)
                   Return String.Equals(
                       Convert.ToString(row.Cells("colFuncaoCampo").Value),
                       "Valor",
                       StringComparison.OrdinalIgnoreCase)
               End Function)

        If totalColunaValor <> 1 Then
            MessageBox.Show(
                "Defina exatamente uma coluna com a função Valor.",
                "Configuração das colunas",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The same count for "Data": exactly one date column is required as well.
        Dim totalColunaData =
    dgvColunas.Rows.Cast(Of DataGridViewRow)() _
        .Where(Function(row) Not row.IsNewRow) _
        .Count(Function(row)
                   Return String.Equals(
                       Convert.ToString(row.Cells("colFuncaoCampo").Value),
                       "Data",
                       StringComparison.OrdinalIgnoreCase)
               End Function)

        If totalColunaData <> 1 Then
            MessageBox.Show(
                "Defina exatamente uma coluna com a função Data.",
                "Configuração das colunas",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            dgvColunas.EndEdit()
            Validate()

            Dim clienteId As Integer = CInt(cboCliente.SelectedValue)
            Dim planilhaId As Integer = CInt(cboPlanilha.SelectedValue)

            Using conn As SqlConnection = Conexao.Abrir()

                If conn.State <> ConnectionState.Open Then
                    conn.Open()
                End If

                ' Delete and inserts share this transaction, so a failing insert rolls back the
                ' delete as well and the earlier configuration stays.
                Using transacao As SqlTransaction = conn.BeginTransaction()

                    Try
                        ' Removes every saved row for this client and sheet; the loop below then
                        ' inserts one row per grid row, so grid rows are the only configuration
                        ' left.
                        Dim sqlDelete As String = "
                        DELETE FROM tb_planilha_colunas_config
                        WHERE cliente_id = @cliente_id
                          AND planilha_id = @planilha_id
                    "

                        Using cmdDelete As New SqlCommand(sqlDelete, conn, transacao)
                            cmdDelete.Parameters.Add("@cliente_id", SqlDbType.Int).Value = clienteId
                            cmdDelete.Parameters.Add("@planilha_id", SqlDbType.Int).Value = planilhaId
                            cmdDelete.ExecuteNonQuery()
                        End Using

                        Dim sqlInsert As String = "
                        INSERT INTO tb_planilha_colunas_config
                                        (
                                            cliente_id,
                                            planilha_id,
                                            nome_coluna,
                                            nome_exibicao,
                                            tipo_dado,
                                            funcao_campo,
                                            visualizar,
                                            usar_classificacao,
                                            usar_filtro,
                                            ordem_exibicao,
                                            ativa
                                        )
                                        VALUES
                                        (
                                            @cliente_id,
                                            @planilha_id,
                                            @nome_coluna,
                                            @nome_exibicao,
                                            @tipo_dado,
                                            @funcao_campo,
                                            @visualizar,
                                            @usar_classificacao,
                                            @usar_filtro,
                                            @ordem_exibicao,
                                            @ativa
                                        )
                    "

                        For Each row As DataGridViewRow In dgvColunas.Rows

                            If row.IsNewRow Then
                                Continue For
                            End If

                            Using cmdInsert As New SqlCommand(sqlInsert, conn, transacao)

                                cmdInsert.Parameters.Add("@cliente_id", SqlDbType.Int).Value = clienteId
                                cmdInsert.Parameters.Add("@planilha_id", SqlDbType.Int).Value = planilhaId

                                ' Text helpers trim the cell value; a blank type becomes "Texto"
                                ' and a blank role becomes "Nenhuma".
                                cmdInsert.Parameters.Add("@nome_coluna", SqlDbType.NVarChar, 255).Value =
                                ObterTextoCelula(row, "colNomeColuna")

                                cmdInsert.Parameters.Add("@nome_exibicao", SqlDbType.NVarChar, 255).Value =
                                ObterTextoCelula(row, "colNomeExibicao")

                                cmdInsert.Parameters.Add("@tipo_dado", SqlDbType.NVarChar, 50).Value =
                                ObterTextoCelula(row, "colTipoDado", "Texto")

                                Dim funcaoCampo As String =
                                ObterTextoCelula(row, "colFuncaoCampo", "Nenhuma")

                                ' Converts the label back to its stored code. "Nenhuma" gives "",
                                ' which is written as NULL, and on reload COALESCE turns that into
                                ' '' and ExibirFuncaoCampo into "Nenhuma" again.
                                Dim funcaoCampoBanco As String =
                                NormalizarFuncaoCampo(funcaoCampo)

                                Dim prmFuncaoCampo As SqlParameter =
                                cmdInsert.Parameters.Add(
                                    "@funcao_campo",
                                    SqlDbType.VarChar,
                                    30
                                )

                                If String.IsNullOrWhiteSpace(funcaoCampoBanco) Then
                                    prmFuncaoCampo.Value = DBNull.Value
                                Else
                                    prmFuncaoCampo.Value = funcaoCampoBanco
                                End If

                                cmdInsert.Parameters.Add("@visualizar", SqlDbType.Bit).Value =
                            ObterBooleanoCelula(row, "colVisualizar")

                                cmdInsert.Parameters.Add("@usar_classificacao", SqlDbType.Bit).Value =
                            ObterBooleanoCelula(row, "colUsarClassificacao")

                                cmdInsert.Parameters.Add("@usar_filtro", SqlDbType.Bit).Value =
                            ObterBooleanoCelula(row, "colUsarFiltro")

                                ' An order that is not a valid integer is saved as 0.
                                cmdInsert.Parameters.Add("@ordem_exibicao", SqlDbType.Int).Value =
                                ObterInteiroCelula(row, "colOrdem")

                                cmdInsert.Parameters.Add("@ativa", SqlDbType.Bit).Value =
                                ObterBooleanoCelula(row, "colAtiva")

                                cmdInsert.ExecuteNonQuery()
                            End Using

                        Next

                        transacao.Commit()

                    Catch
                        ' Undoes everything in this transaction and rethrows, so the outer handler
                        ' reports the error and the success message and reload are skipped.
                        transacao.Rollback()
                        Throw
                    End Try

                End Using

            End Using

            MessageBox.Show(
            "Configuração das colunas salva com sucesso.",
            "Configurar colunas",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)

            ' Reloads from the database so the grid shows exactly what was saved.
            CarregarColunasDaPlanilha()

        Catch ex As Exception
            MessageBox.Show(
            "Erro ao salvar configuração: " & ex.Message,
            "Configurar colunas",
            MessageBoxButtons.OK,
            MessageBoxIcon.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Returns the trimmed cell text, or valorPadrao when the cell is null, DBNull or only
    ''' whitespace; for example "  Valor " gives "Valor".
    ''' </summary>
    Private Function ObterTextoCelula(row As DataGridViewRow, nomeCelula As String, Optional valorPadrao As String = "") As String

        Dim valor = row.Cells(nomeCelula).Value
        If valor Is Nothing OrElse valor Is DBNull.Value Then
            Return valorPadrao
        End If

        Dim texto As String = valor.ToString().Trim()
        If texto = "" Then
            Return valorPadrao
        End If

        Return texto
    End Function

    ''' <summary>
    ''' Empty check cells count as False; any other value goes through Convert.ToBoolean.
    ''' </summary>
    Private Function ObterBooleanoCelula(row As DataGridViewRow, nomeCelula As String) As Boolean
        Dim valor = row.Cells(nomeCelula).Value
        If valor Is Nothing OrElse valor Is DBNull.Value Then
            Return False
        End If

        Return Convert.ToBoolean(valor)
    End Function

    ''' <summary>
    ''' Returns the integer in the cell, or 0 when the cell is empty or its text is not a whole
    ''' number, for example "3.5" or "abc".
    ''' </summary>
    Private Function ObterInteiroCelula(row As DataGridViewRow, nomeCelula As String) As Integer
        Dim valor = row.Cells(nomeCelula).Value
        Dim resultado As Integer

        If valor IsNot Nothing AndAlso Integer.TryParse(valor.ToString(), resultado) Then
            Return resultado
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Builds a comparison key from a column name: trims, upper-cases, splits accented letters and
    ''' drops the accent marks, then turns each run of characters outside A-Z, 0-9 and % into one
    ''' space. For example " Descrição_do  Item " becomes "DESCRICAO DO ITEM". All name checks below
    ''' compare against keys in this form.
    ''' </summary>
    Private Function NormalizarNomeColuna(nome As String) As String
        If String.IsNullOrWhiteSpace(nome) Then
            Return ""
        End If

        Dim texto As String = nome.Trim().ToUpperInvariant()
        texto = texto.Normalize(System.Text.NormalizationForm.FormD)

        Dim sb As New System.Text.StringBuilder()

        For Each c As Char In texto
            If System.Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <>
           System.Globalization.UnicodeCategory.NonSpacingMark Then
                sb.Append(c)
            End If
        Next

        texto = sb.ToString().Normalize(System.Text.NormalizationForm.FormC)
        texto = System.Text.RegularExpressions.Regex.Replace(
            texto,
            "[^A-Z0-9%]+",
            " "
        )

        texto = System.Text.RegularExpressions.Regex.Replace(
            texto,
            "\s+",
            " "
        ).Trim()

        Return texto
    End Function

    ''' <summary>
    ''' Guesses a type from the name key by substring checks taken in order, so the first group that
    ''' matches decides. For example "VALOR DOCUMENTO" hits DOCUMENTO and returns "Texto" before the
    ''' value group is reached, while "DATA VENCIMENTO" returns "Data".
    ''' </summary>
    Private Function SugerirTipoPeloNome(nomeColuna As String) As String
        Dim nome As String = NormalizarNomeColuna(nomeColuna)

        If nome = "" Then
            Return "Texto"
        End If

        ' DATA
        If nome.Contains("DATA") OrElse
       nome.Contains("EMISSAO") OrElse
       nome.Contains("VENCIMENTO") OrElse
       nome.Contains("COMPETENCIA") OrElse
       nome.Contains("NASCIMENTO") OrElse
       nome.Contains("ADMISSAO") Then
            Return "Data"
        End If

        ' DOCUMENTOS / CÓDIGOS / TEXTOS LONGOS
        If nome.Contains("CPF") OrElse
       nome.Contains("CNPJ") OrElse
       nome.Contains("CFOP") OrElse
       nome.Contains("NCM") OrElse
       nome.Contains("CEP") OrElse
       nome.Contains("TELEFONE") OrElse
       nome.Contains("DOCUMENTO") OrElse
       nome.Contains("CHAVE") OrElse
       nome.Contains("CODIGO") OrElse
       nome.StartsWith("COD ") OrElse
       nome.Contains("SERIE") Then
            Return "Texto"
        End If

        ' VALORES MONETÁRIOS / PERCENTUAIS
        If nome.Contains("VALOR") OrElse
       nome.Contains("TOTAL") OrElse
       nome.Contains("PRECO") OrElse
       nome.Contains("CUSTO") OrElse
       nome.Contains("FRETE") OrElse
       nome.Contains("DESCONTO") OrElse
       nome.Contains("ACRESCIMO") OrElse
       nome.Contains("COMISSAO") OrElse
       nome.Contains("MARGEM") OrElse
       nome.Contains("SALDO") OrElse
       nome.StartsWith("%") Then
            Return "Número"
        End If

        ' QUANTIDADES
        If nome.Contains("QUANTIDADE") OrElse
       nome.Contains("QTDE") OrElse
       nome.Contains("QTD") Then
            Return "Número"
        End If

        ' NOME GENÉRICO DE PERÍODO
        If nome.Contains("ANO") OrElse
       nome.Contains("MES") OrElse
       nome.Contains("NUMERO LINHA") Then
            Return "Inteiro"
        End If

        Return "Texto"
    End Function

    Private Function SugerirUsoClassificacao(nomeColuna As String) As Boolean
        Dim nome As String = NormalizarNomeColuna(nomeColuna)

        Return nome.Contains("CATEGORIA") OrElse
           nome.Contains("GRUPO") OrElse
           nome.Contains("CLASSIFICACAO") OrElse
           nome.Contains("DESCRICAO") OrElse
           nome.Contains("HISTORICO") OrElse
           nome.Contains("CONTA") OrElse
           nome.Contains("CFOP") OrElse
           nome.Contains("TIPO DESPESA") OrElse
           nome.Contains("CENTRO CUSTO")
    End Function

    Private Function SugerirUsoFiltro(nomeColuna As String) As Boolean
        Dim nome As String = NormalizarNomeColuna(nomeColuna)

        Return nome.Contains("DATA") OrElse
           nome.Contains("EMISSAO") OrElse
           nome.Contains("CLIENTE") OrElse
           nome.Contains("FORNECEDOR") OrElse
           nome.Contains("CATEGORIA") OrElse
           nome.Contains("GRUPO") OrElse
           nome.Contains("CFOP") OrElse
           nome.Contains("MARCA") OrElse
           nome.Contains("CIDADE") OrElse
           nome = "UF" OrElse
           nome.Contains("PRODUTO") OrElse
           nome.Contains("DESCRICAO")
    End Function

    ''' <summary>
    ''' A name-based guess other than "Texto" wins. Otherwise the non-blank samples are tested in
    ''' order: all dates gives "Data", all whole numbers give "Número", and all pt-BR decimals give
    ''' "Decimal". For example "1.234,56" fails Long but parses under pt-BR, so the result is
    ''' "Decimal". Callers pass this through NormalizarTipoDado, which maps "Decimal" to "Número".
    ''' </summary>
    Private Function SugerirTipoFinal(nomeColuna As String, exemplo1 As String, exemplo2 As String) As String
        Dim tipoPorNome As String = SugerirTipoPeloNome(nomeColuna)

        If tipoPorNome <> "Texto" Then
            Return tipoPorNome
        End If

        Dim exemplos = New List(Of String) From {exemplo1, exemplo2}.
                       Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
                       ToList()

        ' With no usable sample, the name guess ("Texto") stands.
        If exemplos.Count = 0 Then
            Return tipoPorNome
        End If

        ' DATA
        Dim possuiDataReal = exemplos.All(Function(valor)
                                              ' Date.TryParse uses the current culture, so which
                                              ' samples count as dates depends on the machine's
                                              ' settings.
                                              Dim dataAux As Date
                                              Return Date.TryParse(valor, dataAux)
                                          End Function)
        If possuiDataReal Then
            Return "Data"
        End If

        ' INTEIRO
        Dim possuiInteiro = exemplos.All(Function(valor)
                                             Dim inteiroAux As Long
                                             Return Long.TryParse(valor, inteiroAux)
                                         End Function)
        If possuiInteiro Then
            Return "Número"
        End If

        ' DECIMAL
        Dim possuiDecimal = exemplos.All(Function(valor)
                                             Dim decimalAux As Decimal
                                             Return Decimal.TryParse(
                                                 valor,
                                                 Globalization.NumberStyles.Any,
                                                 New Globalization.CultureInfo("pt-BR"),
                                                 decimalAux
                                             )
                                         End Function)
        If possuiDecimal Then
            Return "Decimal"
        End If

        Return "Texto"
    End Function

    ''' <summary>
    ''' Overwrites type, role, classification and filter in every grid row from name and sample
    ''' heuristics. Display name, visibility, order and active flag are left as they are, and
    ''' nothing is stored until the save button is used.
    ''' </summary>
    Private Sub sugerirConfig_Click(sender As Object, e As EventArgs) Handles sugerirConfig.Click
        Try
            For Each row As DataGridViewRow In dgvColunas.Rows
                If row.IsNewRow Then
                    Continue For
                End If

                Dim nomeColuna As String =
                Convert.ToString(row.Cells("colNomeColuna").Value)

                Dim exemplo1 As String =
                Convert.ToString(row.Cells("colExemplo1").Value)

                Dim exemplo2 As String =
                Convert.ToString(row.Cells("colExemplo2").Value)

                ' Tipo de dado final
                Dim tipoSugerido As String =
                SugerirTipoFinal(
                    nomeColuna,
                    exemplo1,
                    exemplo2
                )

                ' Normalized so the value written is one of the combo's items.
                row.Cells("colTipoDado").Value =
                NormalizarTipoDado(tipoSugerido)

                ' Função do campo
                row.Cells("colFuncaoCampo").Value =
                SugerirFuncaoCampo(nomeColuna)

                ' Usar na classificação
                row.Cells("colUsarClassificacao").Value =
                SugerirUsoClassificacao(nomeColuna)

                ' Usar no filtro
                row.Cells("colUsarFiltro").Value =
                SugerirUsoFiltro(nomeColuna)

            Next

            MessageBox.Show(
                "Configurações sugeridas com sucesso.",
                "Configurar colunas",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information
            )

        Catch ex As Exception
            MessageBox.Show(
                "Erro ao sugerir configurações: " & ex.Message,
                "Configurar colunas",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error
            )

        End Try
    End Sub

    ''' <summary>
    ''' Turns a combo label into the stored role code, accepting the label with or without the
    ''' accent; "Nenhuma" and anything unknown give "", which the save writes as NULL.
    ''' </summary>
    Private Function NormalizarFuncaoCampo(valor As String) As String
        Select Case valor.Trim().ToUpperInvariant()
            Case "DATA"
                Return "DATA"

            Case "VALOR"
                Return "VALOR"

            Case "DESCRIÇÃO", "DESCRICAO"
                Return "DESCRICAO"

            Case "DOCUMENTO"
                Return "DOCUMENTO"

            Case "CLIENTE/FORNECEDOR", "CLIENTE FORNECEDOR"
                Return "CLIENTE_FORNECEDOR"

            Case "CATEGORIA"
                Return "CATEGORIA"

            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Suggests a role label from the name key. Data and Valor need exact or narrow matches, and
    ''' the order of checks decides overlaps: "DESCRICAO CLIENTE" returns "Descrição" before the
    ''' client check is reached, while "VALOR UNITARIO" returns "Nenhuma". Several rows can receive
    ''' Data or Valor, and the save's exactly-one check catches that.
    ''' </summary>
    Private Function SugerirFuncaoCampo(nomeColuna As String) As String
        Dim nome As String = NormalizarNomeColuna(nomeColuna)

        If nome = "" Then
            Return "Nenhuma"
        End If

        ' DATA
        If nome = "DATA" OrElse
       nome.Contains("EMISSAO") OrElse
       nome.Contains("COMPETENCIA") OrElse
       nome.Contains("DT MOVIMENTO") OrElse
       nome.Contains("DATA MOVIMENTO") Then
            Return "Data"
        End If

        ' VALOR
        If nome = "VALOR" OrElse
       nome = "TOTAL" OrElse
       nome = "VR TOTAL" OrElse
       nome = "VALOR TOTAL" OrElse
       nome = "TOTAL LIQUIDO" OrElse
       nome = "VALOR LIQUIDO" Then
            Return "Valor"
        End If

        ' DESCRIÇÃO
        If nome.Contains("DESCRICAO") OrElse
       nome.Contains("HISTORICO") OrElse
       nome.Contains("DESPESA") Then
            Return "Descrição"
        End If

        ' DOCUMENTO
        If nome = "DOCUMENTO" OrElse
       nome.Contains("NR NOTA") OrElse
       nome.Contains("NUMERO NOTA") OrElse
       nome.Contains("NOTA FISCAL") OrElse
       nome.Contains("CUPOM") Then
            Return "Documento"
        End If

        ' CLIENTE / FORNECEDOR
        If nome.Contains("CLIENTE") OrElse
       nome.Contains("FORNECEDOR") OrElse
       nome.Contains("RAZAO SOCIAL") OrElse
       nome.Contains("FANTASIA") Then
            Return "Cliente/Fornecedor"
        End If

        ' CATEGORIA
        If nome.Contains("CATEGORIA") OrElse
       nome.Contains("GRUPO DE DESPESA") OrElse
       nome = "GRUPO" OrElse
       nome.Contains("CLASSIFICACAO") Then
            Return "Categoria"
        End If

        Return "Nenhuma"
    End Function

    ''' <summary>
    ''' Closes the form; edits that were not saved are lost.
    ''' </summary>
    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        Close()
    End Sub

End Class
