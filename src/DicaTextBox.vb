Imports System.Runtime.CompilerServices

''' <summary>
''' Shows a grey hint inside an empty TextBox, as TextBox.PlaceholderText does in later Windows
''' Forms versions; .NET Framework 4.8 and Mono lack that property. Calling it again replaces the
''' hint.
''' </summary>
Public Module DicaTextBox

    <Extension()>
    Public Sub DefinirDica(caixa As TextBox, texto As String)
        Dim dica = caixa.Controls.OfType(Of Label)().FirstOrDefault()

        If dica Is Nothing Then
            dica = New Label With {
                .Dock = DockStyle.Fill,
                .ForeColor = SystemColors.GrayText,
                .BackColor = caixa.BackColor,
                .Cursor = Cursors.IBeam
            }
            AddHandler dica.Click, Sub() caixa.Focus()
            AddHandler caixa.TextChanged, Sub() dica.Visible = caixa.TextLength = 0
            caixa.Controls.Add(dica)
        End If

        dica.Text = texto
        dica.Visible = caixa.TextLength = 0
    End Sub

End Module
