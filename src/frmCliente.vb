' Maintains client records in tb_clientes through one Windows form. A read-only grid lists every
' row, and an edit panel feeds inserts, updates and deactivations. The field idClienteSelecionado
' is the shared state that ties these together: a grid double-click copies the row's id and values
' into the panel, btnSalvar uses that id to choose UPDATE over INSERT, and LimparCampos resets it
' to 0. Every successful write reloads the grid and then clears the panel, in that order. Database
' errors are caught per operation and shown in a message box instead of propagating.
Imports Microsoft.Data.SqlClient

Public Class frmCliente

    ''' <summary>
    ''' Id of the row being edited, where 0 means no row is loaded and a save inserts. Only a grid
    ''' double-click sets it above 0, and only LimparCampos resets it. A double-clicked row
    ''' therefore stays the target of saves and deactivation until the panel is cleared or a write
    ''' succeeds.
    ''' </summary>
    Private idClienteSelecionado As Integer = 0

    Private Sub frmCliente_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' LimparCampos runs last, after the grid is bound, so the form opens in insert mode with
        ' id 0, no UF chosen and Ativo checked.
        CarregarUF()
        ConfigurarGrid()
        CarregarClientes()
        LimparCampos()
    End Sub
    Private Sub CarregarUF()
        cboUF.Items.Clear()

        ' Fixed list of the 27 two-letter codes; the save methods store whatever cboUF shows as
        ' its trimmed Text.
        Dim estados() As String = {
            "AC", "AL", "AP", "AM", "BA", "CE", "DF", "ES", "GO", "MA",
            "MT", "MS", "MG", "PA", "PB", "PR", "PE", "PI", "RJ", "RN",
            "RS", "RO", "RR", "SC", "SP", "SE", "TO"
        }

        cboUF.Items.AddRange(estados)
    End Sub
    Private Sub ConfigurarGrid()
        ' Columns are generated from the DataTable, so their names are the SQL aliases below.
        ' Read-only, single, full-row selection means a double-click targets one whole record.
        dgvClientes.AutoGenerateColumns = True
        dgvClientes.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvClientes.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvClientes.MultiSelect = False
        dgvClientes.ReadOnly = True
        dgvClientes.AllowUserToAddRows = False
        dgvClientes.AllowUserToDeleteRows = False
    End Sub
    Private Sub CarregarClientes()
        Try
            Using conn As SqlConnection = Conexao.Abrir()
                ' The aliases serve as grid headers and as the cell keys that
                ' dgvClientes_CellDoubleClick reads, so renaming one here needs the same change
                ' there. Status is derived text: ativo = 1 gives 'Ativo', and any other value,
                ' NULL included, gives 'Inativo'. Inactive rows are still listed.
                Dim sql As String = "
                SELECT
                    id,
                    razao_social AS [Razão Social],
                    nome_fantasia AS [Nome Fantasia],
                    cnpj_cpf AS [CNPJ/CPF],
                    telefone AS [Telefone],
                    email AS [E-mail],
                    cidade AS [Cidade],
                    uf AS [UF],
                    CASE
                        WHEN ativo = 1 THEN 'Ativo'
                        ELSE 'Inativo'
                    END AS [Status]
                FROM tb_clientes
                ORDER BY razao_social
            "

                Dim adapter As New SqlDataAdapter(sql, conn)
                Dim tabela As New DataTable()

                adapter.Fill(tabela)

                dgvClientes.DataSource = tabela

                ' The id column stays in the table for the double-click handler but is hidden from
                ' view; the Contains check avoids an error if the column was not generated.
                If dgvClientes.Columns.Contains("id") Then
                    dgvClientes.Columns("id").Visible = False
                End If
            End Using
        Catch ex As Exception
            ' DataSource is assigned only after Fill succeeds, so on failure the grid keeps its
            ' previous data.
            MessageBox.Show("Erro ao carregar clientes: " & ex.Message, "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub LimparCampos()
        ' Resetting the id is what switches the form back to insert mode; the visible fields are
        ' cleared separately below.
        idClienteSelecionado = 0

        txtRazaoSocial.Clear()
        txtNomeFantasia.Clear()
        txtCnpjCpf.Clear()
        mskTelefone.Clear()
        txtEmail.Clear()
        txtCidade.Clear()

        cboUF.SelectedIndex = -1
        ' New records default to active.
        chkAtivo.Checked = True

        txtRazaoSocial.Focus()
    End Sub
    ''' <summary>
    ''' Only razão social is required; the other fields may be blank and are then saved as empty
    ''' strings after trimming.
    ''' </summary>
    Private Function ValidarCampos() As Boolean
        If String.IsNullOrWhiteSpace(txtRazaoSocial.Text) Then
            MessageBox.Show("Informe a razão social do cliente.", "Validação", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtRazaoSocial.Focus()
            Return False
        End If

        Return True
    End Function

    Private Sub btnSalvar_Click(sender As Object, e As EventArgs) Handles btnSalvar.Click
        If Not ValidarCampos() Then Exit Sub

        ' Example: after double-clicking the row with id 12, this runs UPDATE ... WHERE id = 12.
        ' After Cancelar or a successful save the id is 0, and the same button inserts a new row.
        If idClienteSelecionado > 0 Then
            AtualizarCliente()
        Else
            InserirCliente()
        End If
    End Sub
    Private Sub InserirCliente()
        Try
            Using conn As SqlConnection = Conexao.Abrir()

                Dim sql As String = "
                INSERT INTO tb_clientes
                (
                    razao_social,
                    nome_fantasia,
                    cnpj_cpf,
                    telefone,
                    email,
                    cidade,
                    uf,
                    ativo
                )
                VALUES
                (
                    @razao_social,
                    @nome_fantasia,
                    @cnpj_cpf,
                    @telefone,
                    @email,
                    @cidade,
                    @uf,
                    @ativo
                )
            "

                Using cmd As SqlCommand = New SqlCommand(sql, conn)
                    ' Values are passed as parameters rather than concatenated into the SQL. Each
                    ' text is trimmed, so '  ACME  ' is stored as 'ACME'. The Boolean from
                    ' chkAtivo goes to the ativo column.
                    cmd.Parameters.AddWithValue("@razao_social", txtRazaoSocial.Text.Trim())
                    cmd.Parameters.AddWithValue("@nome_fantasia", txtNomeFantasia.Text.Trim())
                    cmd.Parameters.AddWithValue("@cnpj_cpf", txtCnpjCpf.Text.Trim())
                    cmd.Parameters.AddWithValue("@telefone", mskTelefone.Text.Trim())
                    cmd.Parameters.AddWithValue("@email", txtEmail.Text.Trim())
                    cmd.Parameters.AddWithValue("@cidade", txtCidade.Text.Trim())
                    cmd.Parameters.AddWithValue("@uf", cboUF.Text.Trim())
                    cmd.Parameters.AddWithValue("@ativo", chkAtivo.Checked)

                    conn.Open()
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            ' The grid is reloaded before the panel is cleared, so on success the new row appears
            ' and the form is ready for another insert. If anything above throws, neither step
            ' runs and the typed data stays for correction.
            MessageBox.Show("Cliente cadastrado com sucesso.", "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Information)

            CarregarClientes()
            LimparCampos()

        Catch ex As Exception
            MessageBox.Show("Erro ao salvar cliente: " & ex.Message, "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub AtualizarCliente()
        Try
            Using conn As SqlConnection = Conexao.Abrir()

                Dim sql As String = "
                UPDATE tb_clientes
                SET
                    razao_social = @razao_social,
                    nome_fantasia = @nome_fantasia,
                    cnpj_cpf = @cnpj_cpf,
                    telefone = @telefone,
                    email = @email,
                    cidade = @cidade,
                    uf = @uf,
                    ativo = @ativo
                WHERE id = @id
            "

                Using cmd As SqlCommand = New SqlCommand(sql, conn)
                    ' SqlClient binds parameters by name, so their order here does not matter. @id
                    ' limits the update to the row loaded by the last double-click.
                    cmd.Parameters.AddWithValue("@id", idClienteSelecionado)
                    cmd.Parameters.AddWithValue("@razao_social", txtRazaoSocial.Text.Trim())
                    cmd.Parameters.AddWithValue("@nome_fantasia", txtNomeFantasia.Text.Trim())
                    cmd.Parameters.AddWithValue("@cnpj_cpf", txtCnpjCpf.Text.Trim())
                    cmd.Parameters.AddWithValue("@telefone", mskTelefone.Text.Trim())
                    cmd.Parameters.AddWithValue("@email", txtEmail.Text.Trim())
                    cmd.Parameters.AddWithValue("@cidade", txtCidade.Text.Trim())
                    cmd.Parameters.AddWithValue("@uf", cboUF.Text.Trim())
                    cmd.Parameters.AddWithValue("@ativo", chkAtivo.Checked)

                    conn.Open()
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            MessageBox.Show("Cliente atualizado com sucesso.", "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Information)

            CarregarClientes()
            LimparCampos()

        Catch ex As Exception
            MessageBox.Show("Erro ao atualizar cliente: " & ex.Message, "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub btnDesativar_Click(sender As Object, e As EventArgs) Handles btnDesativar.Click
        ' 0 is the no-selection marker, so there is no row to target.
        If idClienteSelecionado = 0 Then
            MessageBox.Show("Selecione um cliente na lista para desativar.", "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim resposta As DialogResult = MessageBox.Show(
        "Deseja realmente desativar este cliente?",
        "Confirmação",
        MessageBoxButtons.YesNo,
        MessageBoxIcon.Question
    )

        ' Any answer other than Yes leaves the record unchanged.
        If resposta <> DialogResult.Yes Then Exit Sub

        Try
            Using conn As SqlConnection = Conexao.Abrir()

                ' Deactivation is a soft delete: the row stays in tb_clientes and in the grid, now
                ' shown as 'Inativo'. It can be reactivated by loading it and saving with Ativo
                ' checked.
                Dim sql As String = "
                UPDATE tb_clientes
                SET ativo = 0
                WHERE id = @id
            "

                Using cmd As SqlCommand = New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@id", idClienteSelecionado)

                    conn.Open()
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            MessageBox.Show("Cliente desativado com sucesso.", "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Information)

            CarregarClientes()
            LimparCampos()

        Catch ex As Exception
            MessageBox.Show("Erro ao desativar cliente: " & ex.Message, "GestorAnalytics 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub dgvClientes_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvClientes.CellDoubleClick
        ' A negative RowIndex is the header row, which holds no record.
        If e.RowIndex >= 0 Then
            Dim linha As DataGridViewRow = dgvClientes.Rows(e.RowIndex)

            ' Cells are looked up by the alias names from CarregarClientes. A NULL column arrives
            ' as DBNull, whose ToString is an empty string, so missing values load as blank
            ' fields.
            idClienteSelecionado = Convert.ToInt32(linha.Cells("id").Value)

            txtRazaoSocial.Text = linha.Cells("Razão Social").Value.ToString()
            txtNomeFantasia.Text = linha.Cells("Nome Fantasia").Value.ToString()
            txtCnpjCpf.Text = linha.Cells("CNPJ/CPF").Value.ToString()
            mskTelefone.Text = linha.Cells("Telefone").Value.ToString()
            txtEmail.Text = linha.Cells("E-mail").Value.ToString()
            txtCidade.Text = linha.Cells("Cidade").Value.ToString()
            cboUF.Text = linha.Cells("UF").Value.ToString()
            ' Reverses the CASE in the query: only the exact text 'Ativo' checks the box.
            chkAtivo.Checked = (linha.Cells("Status").Value.ToString() = "Ativo")
        End If
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        ' Discards any edit without touching the database and returns the form to insert mode.
        LimparCampos()
    End Sub
End Class
