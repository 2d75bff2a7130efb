Imports System.Reflection

''' <summary>
''' Answers the modal windows that the code under test opens, so that no test waits for a person.
''' A message box is recorded in Mensagens (its text) and closed with Resposta. A form of a type
''' given to AoAbrir is handed to that action, which must close it; any other modal form is recorded
''' in Abertas and closed with Cancel.
''' </summary>
Public NotInheritable Class Dialogos
    Implements IDisposable

    Public ReadOnly Property Mensagens As New List(Of String)
    Public ReadOnly Property Abertas As New List(Of Form)
    Public Property Resposta As DialogResult = DialogResult.Yes

    Private ReadOnly acoes As New Dictionary(Of Type, Action(Of Form))
    Private ReadOnly tratadas As New HashSet(Of Form)
    Private ReadOnly relogio As New Timer With {.Interval = 20}

    Public Sub New()
        UsarBancoDeTestes()
        AddHandler relogio.Tick, AddressOf Verificar
        relogio.Start()
    End Sub

    Public Sub AoAbrir(Of T As Form)(acao As Action(Of T))
        acoes(GetType(T)) = Sub(f) acao(DirectCast(f, T))
    End Sub

    ''' <summary>
    ''' Answers the file dialogs (under Mono a CommonDialog+DialogForm whose owner is the FileDialog)
    ''' by typing these paths, quoted, in its file name box and pressing its Open button.
    ''' </summary>
    Public Sub AoEscolherArquivos(ParamArray caminhos As String())
        Dim privado = BindingFlags.NonPublic Or BindingFlags.Instance
        acoes(GetType(CommonDialog).GetNestedType("DialogForm", BindingFlags.NonPublic)) =
            Sub(f)
                Dim dialogo = f.GetType().GetField("owner", privado).GetValue(f)
                GetType(FileDialog).GetField("fileNameComboBox", privado).GetValue(dialogo).Text = String.Join(" ", caminhos.Select(Function(c) """" & c & """"))
                GetType(FileDialog).GetField("openSaveButton", privado).GetValue(dialogo).PerformClick()
            End Sub
    End Sub

    Public ReadOnly Property UltimaMensagem As String
        Get
            Return If(Mensagens.Count = 0, "", Mensagens(Mensagens.Count - 1))
        End Get
    End Property

    Private Sub Verificar(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Visible OrElse Not f.Modal OrElse tratadas.Contains(f) Then Continue For
            tratadas.Add(f)

            If f.GetType().Name = "MessageBoxForm" Then
                Dim campo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Mensagens.Add(f.Text & ": " & CStr(campo?.GetValue(f)))
                f.DialogResult = Resposta
            ElseIf acoes.ContainsKey(f.GetType()) Then
                acoes(f.GetType())(f)
            Else
                Abertas.Add(f)
                f.DialogResult = DialogResult.Cancel
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        relogio.Stop()
        relogio.Dispose()
    End Sub
End Class

''' <summary>Helpers that reach the screens and the database the way the program does.</summary>
Public Module Apoio

    ''' <summary>Shows the form, so that its Load runs, and lets the pending events run.</summary>
    Public Function Abrir(Of T As Form)(tela As T) As T
        tela.Show()
        Application.DoEvents()
        Return tela
    End Function

    ''' <summary>
    ''' Shows the form with ShowDialog, as the program does, and hands it to acao once it is shown
    ''' (in its own message loop, so that d answers the message boxes it opens); acao ends by closing
    ''' it. A failure in acao, or the form left open, closes it and is thrown here.
    ''' </summary>
    Public Sub Modal(Of T As Form)(d As Dialogos, tela As T, acao As Action(Of T))
        Dim erro As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        Dim fechada = False
        AddHandler tela.FormClosing, Sub() fechada = True
        d.AoAbrir(Of T)(Sub(f)
                        End Sub)
        AddHandler tela.Shown, Sub()
                                   Try
                                       acao(tela)
                                       If Not fechada Then Throw New InvalidOperationException(tela.Text & ": a janela ficou aberta.")
                                   Catch ex As Exception
                                       erro = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                                       tela.Close()
                                   End Try
                               End Sub
        tela.ShowDialog()
        erro?.Throw()
    End Sub

    ''' <summary>Calls a private member (an event handler, say) of the object by name.</summary>
    Public Function Chamar(alvo As Object, nome As String, ParamArray argumentos As Object()) As Object
        Dim metodo = alvo.GetType().GetMethod(nome, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static)
        Try
            Return metodo.Invoke(alvo, argumentos)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Calls a handler with a Nothing sender and empty EventArgs.</summary>
    Public Sub Clicar(alvo As Object, nome As String)
        Chamar(alvo, nome, Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The tests keep their data in a database of their own (tests/executar.sh prepares it). The
    ''' settings saved here belong to the test runner, not to the program.
    ''' </summary>
    Public Sub UsarBancoDeTestes()
        Global.Gestos_Analytics_2._0.My.MySettings.Default.NomeBanco = "GestorAnalytics20_testes"
    End Sub

    Public Function Escalar(sql As String, ParamArray valores As Object()) As Object
        UsarBancoDeTestes()
        Using conn = Conexao.Abrir()
            conn.Open()
            Using cmd As New SqlCommand(sql, conn)
                For i = 0 To valores.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, valores(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>A new client with a unique name, so that tests never see each other's data.</summary>
    Public Function NovoCliente(Optional ativo As Boolean = True) As (Id As Integer, Nome As String)
        Dim nome = "Cliente teste " & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim id = CInt(Escalar("INSERT INTO tb_clientes(razao_social, ativo) VALUES(@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS int);", nome, ativo))
        Return (id, nome)
    End Function

    ''' <summary>A table with these columns (all text) and rows, as a source that ImportacaoTabelaService takes.</summary>
    Public Function Tabela(colunas As String(), ParamArray linhas As Object()()) As DataTable
        Dim t As New DataTable()
        For Each c In colunas
            t.Columns.Add(c)
        Next
        For Each l In linhas
            t.Rows.Add(l)
        Next
        Return t
    End Function

    ''' <summary>Imports the table for the client as the program does, under a unique source name; returns the planilha id.</summary>
    Public Function NovaImportacao(clienteId As Integer, tabela As DataTable) As Integer
        Dim origem = "teste_" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Return ImportacaoTabelaService.Importar(clienteId, origem, origem, tabela)
    End Function

End Module
