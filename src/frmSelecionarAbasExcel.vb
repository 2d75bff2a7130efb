' Shows a modal dialog that lists the workbook sheets it is given in a checked list, all
' pre-checked, so the user can pick which ones to import. The constructor keeps the caller's list
' and builds the whole screen in code. Continuar copies the Indice of each checked sheet into
' IndicesSelecionados and closes the dialog with OK. Cancel or Escape closes it without filling
' the list, so callers should read IndicesSelecionados only after ShowDialog returns OK.
Imports System.ComponentModel

Public Class frmSelecionarAbasExcel
    Inherits Form

    Public Class AbaExcel
        Public Property Indice As Integer
        Public Property Nome As String
        Public Property Linhas As Integer
        Public Property Colunas As Integer

        ''' <summary>
        ''' The list box shows this text for each sheet; N0 adds group separators for the current
        ''' culture, so 1234 rows shows as "1,234" in en-US.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Nome & "  |  " & Linhas.ToString("N0") & " linhas  |  " & Colunas.ToString("N0") & " colunas"
        End Function
    End Class

    Private ReadOnly abas As List(Of AbaExcel)
    Private ReadOnly lista As New CheckedListBox()

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IndicesSelecionados As New List(Of Integer)

    Public Sub New(abasEncontradas As List(Of AbaExcel))
        abas = abasEncontradas
        MontarTela()
    End Sub

    Private Sub MontarTela()
        Text = "Selecionar abas do Excel"
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(620, 480)
        Size = New Size(720, 560)
        FormBorderStyle = FormBorderStyle.SizableToolWindow

        Dim lblInfo As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 70,
            .Text = "Selecione as abas que deseja importar" & Environment.NewLine & "Todas estão marcadas para evitar perda de informações.",
            .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold),
            .Padding = New Padding(14),
            .BackColor = Color.FromArgb(232, 241, 248)
    }

        lista.Dock = DockStyle.Fill
        lista.CheckOnClick = True
        lista.Font = New Font("Segoe UI", 10.0F)
        ' Items keep the order of abas, so check index i maps back to abas(i) when Continuar is
        ' clicked.
        For Each aba In abas
            lista.Items.Add(aba, True)
        Next

        Dim painelBotoes As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .Height = 62,
            .Padding = New Padding(10),
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False
    }

        Dim btContinuar As New Button() With {.Text = "Continuar", .Width = 110, .Height = 36}
        Dim btCancelar As New Button() With {.Text = "Cancelar", .Width = 100, .Height = 36, .DialogResult = DialogResult.Cancel}
        Dim btMarcar As New Button() With {.Text = "Marcar todas", .Width = 110, .Height = 36}
        Dim btDesmarcar As New Button() With {.Text = "Desmarcar", .Width = 100, .Height = 36}

        ' The panel flows right to left, so the first button added sits rightmost and Continuar
        ' ends up at the far right.
        painelBotoes.Controls.Add(btContinuar)
        painelBotoes.Controls.Add(btCancelar)
        painelBotoes.Controls.Add(btDesmarcar)
        painelBotoes.Controls.Add(btMarcar)

        AddHandler btMarcar.Click, Sub() MarcarTodas(True)
        AddHandler btDesmarcar.Click, Sub() MarcarTodas(False)
        AddHandler btContinuar.Click, AddressOf ContinuarClicado

        CancelButton = btCancelar

        ' The list is added before the docked edges, so it fills only the space left between the
        ' label and the button panel.
        Controls.Add(lista)
        Controls.Add(painelBotoes)
        Controls.Add(lblInfo)

    End Sub

    Private Sub MarcarTodas(marcar As Boolean)
        For i As Integer = 0 To lista.Items.Count - 1
            lista.SetItemChecked(i, marcar)
        Next
    End Sub

    Private Sub ContinuarClicado(sender As Object, e As EventArgs)
        ' Clearing prevents repeat clicks, such as after the empty-selection warning, from adding
        ' the same indices twice.
        IndicesSelecionados.Clear()

        For i As Integer = 0 To lista.Items.Count - 1
            If lista.GetItemChecked(i) Then
                IndicesSelecionados.Add(abas(i).Indice)
            End If
        Next

        ' With nothing checked, the dialog stays open because DialogResult is never set.
        If IndicesSelecionados.Count = 0 Then
            MessageBox.Show("Selecione pelo menos uma aba.")
            Return
        End If

        DialogResult = DialogResult.OK
    End Sub
End Class
