' Part of the SQL Server stand-in (stubs/): runs a T-SQL script through the stand-in client, one
' batch per GO, as sqlcmd would. Arguments: the script and the connection string.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.SqlClient

Module ExecutarScript

    Function Main(args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("Uso: ExecutarScript.exe <script.sql> <string de conexão>")
            Return 2
        End If

        Using conn As New SqlConnection(args(1))
            conn.Open()
            For Each lote In Regex.Split(File.ReadAllText(args(0)), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If lote.Trim().Length = 0 Then Continue For
                Using cmd As New SqlCommand(lote, conn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using

        Console.WriteLine("Script aplicado: " & args(0))
        Return 0
    End Function

End Module
