Imports Microsoft.Data.SqlClient

Public Class Conexao

    ''' <summary>
    ''' Builds the string from the saved user settings, requiring encryption with a validated server
    ''' certificate and a 10-second connect timeout.
    ''' </summary>
    Public Shared Function ObterStringConexao() As String
        Dim builder As New SqlConnectionStringBuilder

        builder.DataSource = My.Settings.ServidorBanco
        builder.InitialCatalog = My.Settings.NomeBanco
        builder.Encrypt = True
        builder.TrustServerCertificate = False
        builder.ConnectTimeout = 10

        ' With Windows authentication the process identity is used, and the stored user and
        ' password are left out of the string.
        If My.Settings.AutenticacaoWindows Then
            builder.IntegratedSecurity = True
        Else
            builder.IntegratedSecurity = False
            builder.UserID = My.Settings.UsuarioBanco
            builder.Password = My.Settings.SenhaBanco
        End If

        Return builder.ConnectionString
    End Function

    ''' <summary>
    ''' Returns a connection that is not yet open; the caller opens and disposes it.
    ''' </summary>
    Public Shared Function Abrir() As SqlConnection
        Return New SqlConnection(ObterStringConexao())
    End Function

    ''' <summary>
    ''' Checks candidate settings without saving them and returns "OK|message" or "ERRO|message", to
    ''' be split at the first pipe. Any exception, such as a failed login or a Nothing argument
    ''' reaching Trim, becomes an ERRO result, and the timeout is shortened to 5 seconds.
    ''' </summary>
    Public Shared Function TestarConexao(servidor As String,
                                         banco As String,
                                         usuario As String,
                                         senha As String,
                                         autenticacaoWindows As Boolean) As String
        Try
            Dim builder As New SqlConnectionStringBuilder

            builder.DataSource = servidor.Trim()
            builder.InitialCatalog = banco.Trim()
            builder.Encrypt = True
            builder.TrustServerCertificate = False
            builder.ConnectTimeout = 5

            If autenticacaoWindows Then
                builder.IntegratedSecurity = True
            Else
                builder.IntegratedSecurity = False
                builder.UserID = usuario.Trim()
                ' The password is not trimmed, so leading or trailing spaces stay part of it.
                builder.Password = senha
            End If

            Using conn As New SqlConnection(builder.ConnectionString)
                conn.Open()

                ' Running a query proves the login can use the catalog and reports which database
                ' was actually opened.
                Using cmd As New SqlCommand("SELECT DB_NAME()", conn)
                    Dim bancoAtual = Convert.ToString(cmd.ExecuteScalar())
                    Return "OK|Conexão realizada com sucesso no banco " & bancoAtual & "."
                End Using
            End Using
        Catch ex As Exception
            Return "ERRO|" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Applies the same trimming as TestarConexao, so a tested configuration is saved with
    ''' identical values, which ObterStringConexao then reads.
    ''' </summary>
    Public Shared Sub SalvarConfiguracao(servidor As String,
                                         banco As String,
                                         usuario As String,
                                         senha As String,
                                         autenticacaoWindows As Boolean)
        My.Settings.ServidorBanco = servidor.Trim()
        My.Settings.NomeBanco = banco.Trim()
        My.Settings.UsuarioBanco = usuario.Trim()
        My.Settings.SenhaBanco = senha
        My.Settings.AutenticacaoWindows = autenticacaoWindows
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Any failure to open yields False, with the reason discarded.
    ''' </summary>
    Public Shared Function ConexaoDisponivel() As Boolean
        Try
            Using conn = Abrir()
                conn.Open()
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

End Class
