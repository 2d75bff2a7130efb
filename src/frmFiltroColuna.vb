' A dialog for filtering one column, either by ticking distinct values in a searchable checklist
' or by an advanced condition whose operators and input controls depend on whether a sample of the
' values reads as dates, numbers or text. The constructor works out that type first, then builds
' the layout, suggests a date range, restores any earlier condition and fills the list, and this
' order matters because each step reads what the earlier ones set. Ticks live in
' ValoresSelecionados, not in the checklist: every refill first saves the visible ticks, so
' searching never loses them. Aplicar validates and closes with OK, while Limpar closes with OK
' and only sets LimparFiltro; the caller reads the result from the three public properties.
Imports System.ComponentModel
Imports System.Globalization

Partial Public Class frmFiltroColuna

    ''' <summary>
    ''' The full value list given by the caller; searching filters a view of it and never changes
    ''' it.
    ''' </summary>
    Private ReadOnly todosValores As List(Of String)
    ''' <summary>
    ''' Nothing when the column had no value filter before the dialog opened.
    ''' </summary>
    Private ReadOnly valoresIniciais As HashSet(Of String)
    ''' <summary>
    ''' One of "DATA", "NUMERO" or "TEXTO", fixed at construction; it drives the layout, the
    ''' operator list and how values are parsed.
    ''' </summary>
    Private ReadOnly tipoDetectado As String
    ''' <summary>
    ''' True while PreencherLista rebuilds the checklist, so the save step does nothing during the
    ''' rebuild.
    ''' </summary>
    Private carregando As Boolean
    ''' <summary>
    ''' Set only by a successful CriarFiltroAvancado; the condition passed into the constructor only
    ''' fills the controls and is not stored here.
    ''' </summary>
    Private _filtroAvancadoInterno As FiltroAvancadoColuna

    ''' <summary>
    ''' The set of ticked values the caller reads after OK, with blank values kept as empty strings
    ''' rather than "(Vazios)".
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ValoresSelecionados As HashSet(Of String)

    ''' <summary>
    ''' True only when the dialog was closed with Limpar, which also returns OK.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property LimparFiltro As Boolean

    ''' <summary>
    ''' Stays Nothing unless Aplicar was pressed with the advanced option ticked and its values
    ''' passed validation.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property FiltroAvancado As FiltroAvancadoColuna
        Get
            Return _filtroAvancadoInterno
        End Get
    End Property

    Public Sub New(nomeColuna As String, valores As List(Of String), selecionados As HashSet(Of String), avancadoInicial As FiltroAvancadoColuna)
        todosValores = valores
        valoresIniciais = selecionados
        ' This must run before MontarTela, because the hints, value controls and operators all
        ' depend on the detected type.
        tipoDetectado = DetectarTipo(valores)
        ' Selection set compares in current culture and ignores case, so "abc" and "ABC" count as
        ' one ticked value. A Nothing initial set means no filter was active yet, so every value
        ' starts ticked.
        _ValoresSelecionados = New HashSet(Of String)(If(selecionados, valores.AsEnumerable()), StringComparer.CurrentCultureIgnoreCase)
        MontarTela(nomeColuna)
        ' The suggested range is set before the restore step, so the dates of an earlier condition
        ' overwrite it.
        SugerirIntervaloDatas(valores)
        RestaurarFiltroAvancado(avancadoInicial)
        ' The list is filled last, once the selection set exists, so each row starts with the
        ' correct tick.
        PreencherLista("")
    End Sub

    Private Sub MontarTela(nomeColuna As String)
        Text = "Filtrar: " & nomeColuna
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        MinimumSize = New Size(500, 650)
        Size = New Size(590, 760)
        ShowInTaskbar = False

        ' Three rows: the option checkbox, then the operator, then the values. A fixed 150-pixel
        ' label column sits beside two equal halves for the first and second value.
        Dim painelFiltro As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 132,
            .Padding = New Padding(12, 8, 12, 8),
            .ColumnCount = 3,
            .RowCount = 3,
            .BackColor = Color.FromArgb(240, 246, 251)
        }
        painelFiltro.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        painelFiltro.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        painelFiltro.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))

        chkAvancado.Text = "Usar filtro avançado"
        chkAvancado.Dock = DockStyle.Fill
        chkAvancado.Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold)
        cboOperador.Dock = DockStyle.Fill
        cboOperador.DropDownStyle = ComboBoxStyle.DropDownList
        txtValor1.Dock = DockStyle.Fill
        txtValor1.DefinirDica(If(tipoDetectado = "NUMERO", "Informe o valor", "Informe o texto"))
        txtValor2.Dock = DockStyle.Fill
        txtValor2.DefinirDica(If(tipoDetectado = "NUMERO", "Segundo valor", "Segundo texto"))
        dtpValor1.Dock = DockStyle.Fill
        dtpValor1.Format = DateTimePickerFormat.Short
        dtpValor2.Dock = DockStyle.Fill
        dtpValor2.Format = DateTimePickerFormat.Short

        painelFiltro.Controls.Add(chkAvancado, 0, 0)
        painelFiltro.SetColumnSpan(chkAvancado, 3)
        painelFiltro.Controls.Add(New Label() With {.Text = "Condição:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
        painelFiltro.Controls.Add(cboOperador, 1, 1)
        painelFiltro.SetColumnSpan(cboOperador, 2)
        painelFiltro.Controls.Add(New Label() With {.Text = "Valor(es):", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
        ' Only the pair of value controls that matches the type is placed on the form. The other
        ' pair is never shown, but it is still enabled and disabled along with the visible pair.
        If tipoDetectado = "DATA" Then
            painelFiltro.Controls.Add(dtpValor1, 1, 2)
            painelFiltro.Controls.Add(dtpValor2, 2, 2)
        Else
            painelFiltro.Controls.Add(txtValor1, 1, 2)
            painelFiltro.Controls.Add(txtValor2, 2, 2)
        End If
        PreencherOperadores()

        Dim pesquisa As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 60,
            .Padding = New Padding(10),
            .WrapContents = False
        }

        txtLocalizar.Width = 270
        txtLocalizar.DefinirDica("Pesquisar valores...")

        Dim btnTodos As New Button() With {.Text = "Marcar todos", .Width = 100, .Height = 30}
        Dim btnNenhum As New Button() With {.Text = "Nenhum", .Width = 80, .Height = 30}

        pesquisa.Controls.Add(txtLocalizar)
        pesquisa.Controls.Add(btnTodos)
        pesquisa.Controls.Add(btnNenhum)

        lista.Dock = DockStyle.Fill
        lista.CheckOnClick = True
        lista.IntegralHeight = False
        lista.Font = New Font("Segoe UI", 10)

        Dim acoes As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .Height = 58,
            .Padding = New Padding(10),
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False
        }

        Dim btnAplicar As New Button() With {.Text = "Aplicar", .Width = 100, .Height = 34}
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Width = 100, .Height = 34, .DialogResult = DialogResult.Cancel}
        Dim btnLimpar As New Button() With {.Text = "Limpar filtro", .Width = 110, .Height = 34}

        acoes.Controls.Add(btnAplicar)
        acoes.Controls.Add(btnCancelar)
        acoes.Controls.Add(btnLimpar)

        ' Each keystroke refilters the list, and PreencherLista saves the ticks of the rows that
        ' were visible before the rebuild.
        AddHandler txtLocalizar.TextChanged, Sub() PreencherLista(txtLocalizar.Text)
        ' Only rows visible under the current search change; values hidden by the search keep
        ' their state.
        AddHandler btnTodos.Click, Sub() MarcarVisiveis(True)
        AddHandler btnNenhum.Click, Sub() MarcarVisiveis(False)
        AddHandler chkAvancado.CheckedChanged, Sub() AtualizarControlesAvancados()
        AddHandler cboOperador.SelectedIndexChanged, Sub() AtualizarControlesAvancados()
        ' Closing here skips saving ticks and building a condition, so LimparFiltro is the only
        ' thing that tells this OK apart from Aplicar.
        AddHandler btnLimpar.Click, Sub()
                                         LimparFiltro = True
                                         DialogResult = DialogResult.OK
                                     End Sub
        ' Aplicar has no DialogResult of its own, so the handler decides whether the dialog
        ' closes.
        AddHandler btnAplicar.Click, AddressOf AplicarClicado

        AcceptButton = btnAplicar
        CancelButton = btnCancelar
        ' The Fill list is added first and the top band last, so the top band docks at the very
        ' top, the search bar sits below it and the list takes the remaining space.
        Controls.Add(lista)
        Controls.Add(acoes)
        Controls.Add(pesquisa)
        Controls.Add(painelFiltro)
        ' Sets the starting enabled state: with the option unticked, every advanced control is
        ' disabled.
        AtualizarControlesAvancados()
    End Sub

    Private Sub PreencherLista(pesquisa As String)
        ' Ticks must be saved before Clear, or any change made on the current rows would be lost.
        SalvarMarcacoesVisiveis()
        carregando = True
        lista.Items.Clear()

        For Each valor In todosValores.Where(Function(v) String.IsNullOrWhiteSpace(pesquisa) OrElse v.IndexOf(pesquisa, StringComparison.CurrentCultureIgnoreCase) >= 0)
            Dim marcado As Boolean = ValoresSelecionados.Contains(valor)
            ' An empty value gets a visible caption; SalvarMarcacoesVisiveis and AplicarClicado
            ' map that caption back to "".
            lista.Items.Add(If(valor = "", "(Vazios)", valor), marcado)
        Next

        carregando = False
    End Sub

    ''' <summary>
    ''' Copies each visible row's tick into ValoresSelecionados, adding ticked values and removing
    ''' unticked ones; values not currently listed are left as they were.
    ''' </summary>
    Private Sub SalvarMarcacoesVisiveis()
        If carregando Then Return

        For i As Integer = 0 To lista.Items.Count - 1
            Dim valor As String = Convert.ToString(lista.Items(i))
            If valor = "(Vazios)" Then valor = ""

            If lista.GetItemChecked(i) Then
                ValoresSelecionados.Add(valor)
            Else
                ValoresSelecionados.Remove(valor)
            End If
        Next
    End Sub

    Private Sub MarcarVisiveis(marcar As Boolean)
        For i As Integer = 0 To lista.Items.Count - 1
            lista.SetItemChecked(i, marcar)
        Next
    End Sub

    Private Sub AplicarClicado(sender As Object, e As EventArgs)
        SalvarMarcacoesVisiveis()

        If valoresIniciais Is Nothing AndAlso ValoresSelecionados.Count = 0 Then
            For i As Integer = 0 To lista.Items.Count - 1
                If lista.GetItemChecked(i) Then
                    Dim valor As String = Convert.ToString(lista.Items(i))
                    ValoresSelecionados.Add(If(valor = "(Vazios)", "", valor))
                End If
            Next
        End If

        ' The dialog closes with OK only here, so it stays open after a validation message.
        If chkAvancado.Checked AndAlso Not CriarFiltroAvancado() Then Exit Sub
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Checks up to the first 100 non-blank values and returns the first type that every one of
    ''' them satisfies, trying dates before numbers, so values that parse both ways count as dates.
    ''' An empty or all-blank list gives "TEXTO", and values after the sample never change the
    ''' result.
    ''' </summary>
    Private Function DetectarTipo(valores As IEnumerable(Of String)) As String
        Dim amostra = valores.Where(Function(v) Not String.IsNullOrWhiteSpace(v)).Take(100).ToList()
        If amostra.Count = 0 Then Return "TEXTO"
        If amostra.All(Function(v) EhData(v)) Then Return "DATA"
        If amostra.All(Function(v) EhNumero(v)) Then Return "NUMERO"
        Return "TEXTO"
    End Function

    ''' <summary>
    ''' The first operator is preselected. The text operators have no "Entre", so the second text
    ''' box is never enabled for text columns.
    ''' </summary>
    Private Sub PreencherOperadores()
        cboOperador.Items.Clear()
        If tipoDetectado = "DATA" Then
            cboOperador.Items.AddRange(New Object() {"Igual a", "Antes de", "Em ou antes de", "Depois de", "Em ou depois de", "Entre"})
        ElseIf tipoDetectado = "NUMERO" Then
            cboOperador.Items.AddRange(New Object() {"Igual a", "Maior que", "Maior ou igual a", "Menor que", "Menor ou igual a", "Entre"})
        Else
            cboOperador.Items.AddRange(New Object() {"Contém", "Não contém", "Começa com", "Termina com", "Igual a"})
        End If
        cboOperador.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The second value is enabled only when the option is on and the displayed operator text is
    ''' exactly "Entre".
    ''' </summary>
    Private Sub AtualizarControlesAvancados()
        Dim ativo As Boolean = chkAvancado.Checked
        cboOperador.Enabled = ativo
        Dim modoIntervalo As Boolean = ativo AndAlso cboOperador.Text = "Entre"
        txtValor1.Enabled = ativo
        dtpValor1.Enabled = ativo
        txtValor2.Enabled = modoIntervalo
        dtpValor2.Enabled = modoIntervalo
    End Sub

    ''' <summary>
    ''' With Nothing the option stays unticked. Dates are restored only when the stored value really
    ''' is a Date; otherwise the suggested range stays in place.
    ''' </summary>
    Private Sub RestaurarFiltroAvancado(filtro As FiltroAvancadoColuna)
        If filtro Is Nothing Then Return
        chkAvancado.Checked = True
        cboOperador.SelectedItem = filtro.Operador
        If tipoDetectado = "DATA" Then
            If TypeOf filtro.Valor1 Is Date Then dtpValor1.Value = CDate(filtro.Valor1)
            If TypeOf filtro.Valor2 Is Date Then dtpValor2.Value = CDate(filtro.Valor2)
        Else
            txtValor1.Text = Convert.ToString(filtro.Valor1)
            txtValor2.Text = Convert.ToString(filtro.Valor2)
        End If
        AtualizarControlesAvancados()
    End Sub

    ''' <summary>
    ''' Parses up to 5000 non-blank values, drops the time part and sets the two pickers to the
    ''' earliest and latest dates found; if none parse, the pickers are left unchanged.
    ''' </summary>
    Private Sub SugerirIntervaloDatas(valores As IEnumerable(Of String))
        If tipoDetectado <> "DATA" Then Return
        Dim datas As New List(Of Date)
        For Each v In valores.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Take(5000)
            Dim d As Date
            If Date.TryParse(v, d) Then datas.Add(d.Date)
        Next
        If datas.Count = 0 Then Return
        dtpValor1.Value = datas.Min()
        dtpValor2.Value = datas.Max()
    End Sub

    ''' <summary>
    ''' Builds the condition for the detected type and stores it only on success. After a warning it
    ''' returns False and leaves any earlier stored condition untouched. Date conditions always fill
    ''' both values, number conditions fill Valor2 only for "Entre", and text conditions hold the
    ''' untrimmed first text.
    ''' </summary>
    Private Function CriarFiltroAvancado() As Boolean
        Dim filtro As New FiltroAvancadoColuna() With {.Tipo = tipoDetectado, .Operador = cboOperador.Text}
        If tipoDetectado = "DATA" Then
            filtro.Valor1 = dtpValor1.Value.Date
            filtro.Valor2 = dtpValor2.Value.Date
            If cboOperador.Text = "Entre" AndAlso CDate(filtro.Valor1) > CDate(filtro.Valor2) Then
                MessageBox.Show("A primeira data deve ser anterior ou igual à segunda data.", "Filtro de data", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
        ElseIf tipoDetectado = "NUMERO" Then
            Dim n1, n2 As Decimal
            If Not TentarDecimal(txtValor1.Text, n1) Then
                MessageBox.Show("Informe um primeiro valor numérico válido.", "Filtro numérico", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            filtro.Valor1 = n1
            If cboOperador.Text = "Entre" Then
                If Not TentarDecimal(txtValor2.Text, n2) Then
                    MessageBox.Show("Informe um segundo valor numérico válido.", "Filtro numérico", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
                ' For example, 5 and 3 with "Entre" are rejected, while 3 and 3 are accepted.
                If n1 > n2 Then
                    MessageBox.Show("O primeiro valor deve ser menor ou igual ao segundo.", "Filtro numérico", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
                filtro.Valor2 = n2
            End If
        Else
            If String.IsNullOrWhiteSpace(txtValor1.Text) Then
                MessageBox.Show("Informe o texto que deseja filtrar.", "Filtro de texto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            filtro.Valor1 = txtValor1.Text
        End If
        _filtroAvancadoInterno = filtro
        Return True
    End Function

    Private Function TentarDecimal(texto As String, ByRef valor As Decimal) As Boolean
        ' Surrounding spaces and "R$" are removed, so "R$ 10" becomes "10".
        Dim limpo = texto.Trim().Replace("R$", "").Trim()
        ' A comma means the Brazilian format, with a comma for decimals and dots for thousands, so
        ' "1.234,56" becomes 1234.56.
        If limpo.Contains(",") Then Return Decimal.TryParse(limpo, NumberStyles.Any, CultureInfo.GetCultureInfo("pt-BR"), valor)
        ' Without a comma, the invariant format is tried first, so "1234.56" becomes 1234.56
        ' whatever the current culture is; the current culture is the fallback.
        Return Decimal.TryParse(limpo, NumberStyles.Any, CultureInfo.InvariantCulture, valor) OrElse
               Decimal.TryParse(limpo, NumberStyles.Any, CultureInfo.CurrentCulture, valor)
    End Function

    Private Function EhData(texto As String) As Boolean
        Dim data As Date
        Return Date.TryParse(texto, data)
    End Function

    ''' <summary>
    ''' Uses the same parsing as filter validation, so a column detected as numeric accepts the same
    ''' kinds of text in the value boxes.
    ''' </summary>
    Private Function EhNumero(texto As String) As Boolean
        Dim numero As Decimal
        Return TentarDecimal(texto, numero)
    End Function
End Class
