' Stand-in for Microsoft.Data.SqlClient, the SQL Server client, which cannot run under Mono and
' has no SQL Server here. It keeps the names and members that GestorAnalytics calls and hands every
' command to PostgreSQL through Npgsql, after TSql has translated the T-SQL forms the program uses.
' BIT columns are smallint in PostgreSQL: Boolean parameters are written as 1 or 0 and smallint
' values are read back as Boolean, as SQL Server returns bit. Text parameters are citext, as the
' character columns are (see TSql), so that they compare without regard to case.

Namespace Microsoft.Data.SqlClient

    Public NotInheritable Class SqlConnectionStringBuilder
        Inherits Common.DbConnectionStringBuilder

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Private Function Ler(chave As String, padrao As Object) As Object
            Dim valor As Object = Nothing
            Return If(TryGetValue(chave, valor), valor, padrao)
        End Function

        Public Property DataSource As String
            Get
                Return CStr(Ler("Data Source", ""))
            End Get
            Set(value As String)
                Me("Data Source") = value
            End Set
        End Property

        Public Property InitialCatalog As String
            Get
                Return CStr(Ler("Initial Catalog", ""))
            End Get
            Set(value As String)
                Me("Initial Catalog") = value
            End Set
        End Property

        Public Property UserID As String
            Get
                Return CStr(Ler("User ID", ""))
            End Get
            Set(value As String)
                Me("User ID") = value
            End Set
        End Property

        Public Property Password As String
            Get
                Return CStr(Ler("Password", ""))
            End Get
            Set(value As String)
                Me("Password") = value
            End Set
        End Property

        Public Property IntegratedSecurity As Boolean
            Get
                Return CBool(Ler("Integrated Security", False))
            End Get
            Set(value As Boolean)
                Me("Integrated Security") = value
            End Set
        End Property

        Public Property Encrypt As Boolean
            Get
                Return CBool(Ler("Encrypt", True))
            End Get
            Set(value As Boolean)
                Me("Encrypt") = value
            End Set
        End Property

        Public Property TrustServerCertificate As Boolean
            Get
                Return CBool(Ler("TrustServerCertificate", False))
            End Get
            Set(value As Boolean)
                Me("TrustServerCertificate") = value
            End Set
        End Property

        Public Property ConnectTimeout As Integer
            Get
                Return CInt(Ler("Connect Timeout", 15))
            End Get
            Set(value As Integer)
                Me("Connect Timeout") = value
            End Set
        End Property

        ''' <summary>
        ''' "host\instance,port": the instance is ignored (PostgreSQL has one per port) and the
        ''' port, when given, is honoured. Windows authentication becomes the current user of this
        ''' machine, through the local socket when the server is this machine.
        ''' </summary>
        Friend Function ParaNpgsql() As String
            Dim servidor = DataSource.Trim()
            If servidor.StartsWith("tcp:", StringComparison.OrdinalIgnoreCase) Then servidor = servidor.Substring(4)

            Dim porta = 5432
            Dim virgula = servidor.IndexOf(","c)
            If virgula >= 0 Then
                porta = Integer.Parse(servidor.Substring(virgula + 1).Trim())
                servidor = servidor.Substring(0, virgula)
            End If
            If servidor.Contains("\") Then servidor = servidor.Substring(0, servidor.IndexOf("\"c))
            If servidor = "." OrElse servidor = "" OrElse servidor.Equals("(local)", StringComparison.OrdinalIgnoreCase) Then servidor = "localhost"

            Dim npg As New NpgsqlConnectionStringBuilder With {
                .Host = servidor,
                .Port = porta,
                .Database = InitialCatalog,
                .Timeout = Math.Max(1, ConnectTimeout)
            }

            If IntegratedSecurity Then
                npg.Username = Environment.UserName
                If servidor = "localhost" OrElse servidor = "127.0.0.1" Then npg.Host = "/var/run/postgresql"
            Else
                npg.Username = UserID
                npg.Password = Password
            End If
            ' Encrypt without TrustServerCertificate checks the server's certificate and its name, as
            ' PostgreSQL's verify-full does, against the authorities that this machine trusts.
            If Encrypt AndAlso Not npg.Host.StartsWith("/") Then npg.SslMode = If(TrustServerCertificate, SslMode.Require, SslMode.VerifyFull)

            Return npg.ConnectionString
        End Function
    End Class

    Public NotInheritable Class SqlConnection
        Implements IDisposable

        Friend ReadOnly Npg As NpgsqlConnection
        Friend TransacaoAtual As SqlTransaction

        Public Sub New(connectionString As String)
            Npg = New NpgsqlConnection(New SqlConnectionStringBuilder(connectionString).ParaNpgsql())
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Npg.State = ConnectionState.Closed, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Sub Open()
            Npg.Open()
        End Sub

        ''' <summary>
        ''' Close is Friend here, so code outside this assembly cannot call it. In
        ''' Microsoft.Data.SqlClient, SqlConnection.Close is public.
        ''' </summary>
        Friend Sub Close()
            Npg.Close()
        End Sub

        Public Function BeginTransaction() As SqlTransaction
            TransacaoAtual = New SqlTransaction(Me, Npg.BeginTransaction())
            Return TransacaoAtual
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Npg.Dispose()
        End Sub
    End Class

    Public NotInheritable Class SqlTransaction
        Implements IDisposable

        Private ReadOnly conexao As SqlConnection
        Friend ReadOnly Npg As NpgsqlTransaction

        Friend Sub New(conn As SqlConnection, tr As NpgsqlTransaction)
            conexao = conn
            Npg = tr
        End Sub

        Public Sub Commit()
            Npg.Commit()
        End Sub

        Public Sub Rollback()
            Npg.Rollback()
        End Sub

        ''' <summary>Disposing without Commit rolls back, as SqlClient does.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Npg.Dispose()
            If conexao.TransacaoAtual Is Me Then conexao.TransacaoAtual = Nothing
        End Sub
    End Class

    Public NotInheritable Class SqlParameter
        Public Property ParameterName As String
        Public Property Value As Object
        ''' <summary>
        ''' Size is stored but never read when ParaNpgsql builds the Npgsql parameter, so values are
        ''' not limited to it. In Microsoft.Data.SqlClient, Size sets the most data a
        ''' variable-length value sends to the server.
        ''' </summary>
        Public Property Size As Integer
        Friend TipoDefinido As Boolean
        Private tipo As SqlDbType

        Public Property SqlDbType As SqlDbType
            Get
                Return tipo
            End Get
            Set(value As SqlDbType)
                tipo = value
                TipoDefinido = True
            End Set
        End Property

        ''' <summary>The value converted to the type PostgreSQL takes for the declared SQL Server type.</summary>
        Friend Function ParaNpgsql() As NpgsqlParameter
            Dim v = If(Value, DBNull.Value)
            Dim p As New NpgsqlParameter With {.ParameterName = ParameterName.TrimStart("@"c)}

            If TypeOf v Is Boolean Then v = CShort(If(CBool(v), 1, 0))

            If TipoDefinido Then
                Select Case tipo
                    Case SqlDbType.Int
                        p.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Integer
                        If Not IsDBNull(v) Then v = Convert.ToInt32(v)
                    Case SqlDbType.BigInt
                        p.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Bigint
                        If Not IsDBNull(v) Then v = Convert.ToInt64(v)
                    Case SqlDbType.SmallInt, SqlDbType.TinyInt, SqlDbType.Bit
                        p.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Smallint
                        If Not IsDBNull(v) Then v = Convert.ToInt16(v)
                    Case SqlDbType.Decimal, SqlDbType.Money
                        p.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Numeric
                        If Not IsDBNull(v) Then v = Convert.ToDecimal(v)
                    Case SqlDbType.Float
                        p.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Double
                        If Not IsDBNull(v) Then v = Convert.ToDouble(v)
                    Case SqlDbType.Date, SqlDbType.DateTime, SqlDbType.DateTime2, SqlDbType.SmallDateTime
                        p.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Timestamp
                        If Not IsDBNull(v) Then v = DateTime.SpecifyKind(Convert.ToDateTime(v), DateTimeKind.Unspecified)
                    Case SqlDbType.VarBinary, SqlDbType.Binary, SqlDbType.Image
                        p.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Bytea
                    Case Else
                        p.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Citext
                        If Not IsDBNull(v) Then v = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                End Select
            ElseIf TypeOf v Is String Then
                p.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Citext
            ElseIf TypeOf v Is DateTime Then
                v = DateTime.SpecifyKind(DirectCast(v, DateTime), DateTimeKind.Unspecified)
            End If

            p.Value = v
            Return p
        End Function
    End Class

    Public NotInheritable Class SqlParameterCollection
        Implements IEnumerable(Of SqlParameter)

        Private ReadOnly lista As New List(Of SqlParameter)

        Public Function Add(parameterName As String, sqlDbType As SqlDbType) As SqlParameter
            Dim p As New SqlParameter With {.ParameterName = parameterName, .SqlDbType = sqlDbType}
            lista.Add(p)
            Return p
        End Function

        Public Function Add(parameterName As String, sqlDbType As SqlDbType, size As Integer) As SqlParameter
            Dim p = Add(parameterName, sqlDbType)
            p.Size = size
            Return p
        End Function

        Public Function AddWithValue(parameterName As String, value As Object) As SqlParameter
            Dim p As New SqlParameter With {.ParameterName = parameterName, .Value = value}
            lista.Add(p)
            Return p
        End Function

        Default Public ReadOnly Property Item(parameterName As String) As SqlParameter
            Get
                Dim nome = parameterName.TrimStart("@"c)
                Dim p = lista.FirstOrDefault(Function(x) String.Equals(x.ParameterName.TrimStart("@"c), nome, StringComparison.OrdinalIgnoreCase))
                If p Is Nothing Then Throw New IndexOutOfRangeException("Parâmetro " & parameterName & " não existe.")
                Return p
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of SqlParameter) Implements IEnumerable(Of SqlParameter).GetEnumerator
            Return lista.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return lista.GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class SqlCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property Connection As SqlConnection
        Public Property Transaction As SqlTransaction
        Public Property CommandType As CommandType = CommandType.Text
        Public Property CommandTimeout As Integer = 30
        Public ReadOnly Property Parameters As New SqlParameterCollection

        Public Sub New(cmdText As String)
            CommandText = cmdText
        End Sub

        Public Sub New(cmdText As String, connection As SqlConnection)
            Me.New(cmdText)
            Me.Connection = connection
        End Sub

        Public Sub New(cmdText As String, connection As SqlConnection, transaction As SqlTransaction)
            Me.New(cmdText, connection)
            Me.Transaction = transaction
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return TSql.Executar(Me, Nothing)
        End Function

        Public Function ExecuteScalar() As Object
            Using leitor = ExecuteReader()
                Return If(leitor.Read(), leitor(0), Nothing)
            End Using
        End Function

        Public Function ExecuteReader() As SqlDataReader
            Dim leitor As NpgsqlDataReader = Nothing
            TSql.Executar(Me, Sub(r) leitor = r)
            Return New SqlDataReader(leitor)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public NotInheritable Class SqlDataReader
        Implements IDisposable

        Private ReadOnly npg As NpgsqlDataReader

        Friend Sub New(leitor As NpgsqlDataReader)
            npg = leitor
        End Sub

        Public Function Read() As Boolean
            Return npg.Read()
        End Function

        Friend ReadOnly Property FieldCount As Integer
            Get
                Return npg.FieldCount
            End Get
        End Property

        Friend Function GetName(i As Integer) As String
            Return npg.GetName(i)
        End Function

        Default Public ReadOnly Property Item(i As Integer) As Object
            Get
                Return TSql.Valor(npg.GetValue(i))
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Item(npg.GetOrdinal(name))
            End Get
        End Property

        Friend Function TipoDoCampo(i As Integer) As Type
            Return npg.GetFieldType(i)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            npg.Dispose()
        End Sub
    End Class

    Public NotInheritable Class SqlDataAdapter
        Implements IDisposable

        Public Property SelectCommand As SqlCommand

        Public Sub New(selectCommand As SqlCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Sub New(selectCommandText As String, selectConnection As SqlConnection)
            SelectCommand = New SqlCommand(selectCommandText, selectConnection)
        End Sub

        ''' <summary>
        ''' Adds the columns the table lacks and one row per result row; opens a closed connection
        ''' and closes it again, as ADO.NET's adapters do.
        ''' </summary>
        Public Function Fill(dataTable As DataTable) As Integer
            Dim conn = SelectCommand.Connection
            Dim abriu = conn.State = ConnectionState.Closed
            If abriu Then conn.Open()
            Try
                Dim linhas = 0
                Using leitor = SelectCommand.ExecuteReader()
                    Dim colunas(leitor.FieldCount - 1) As DataColumn
                    For i = 0 To leitor.FieldCount - 1
                        Dim nome = leitor.GetName(i)
                        colunas(i) = If(dataTable.Columns(nome), dataTable.Columns.Add(nome, TSql.Tipo(leitor.TipoDoCampo(i))))
                    Next
                    dataTable.BeginLoadData()
                    While leitor.Read()
                        Dim linha = dataTable.NewRow()
                        For i = 0 To colunas.Length - 1
                            linha(colunas(i)) = leitor(i)
                        Next
                        dataTable.Rows.Add(linha)
                        linhas += 1
                    End While
                    dataTable.EndLoadData()
                End Using
                dataTable.AcceptChanges()
                Return linhas
            Finally
                If abriu Then conn.Close()
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Default is the only member here. The SqlClient enum also has flags such as KeepIdentity,
    ''' CheckConstraints and TableLock.
    ''' </summary>
    Public Enum SqlBulkCopyOptions
        [Default] = 0
    End Enum

    Public NotInheritable Class SqlBulkCopyColumnMapping
        Public Property SourceColumn As String
        Public Property DestinationColumn As String
    End Class

    Public NotInheritable Class SqlBulkCopyColumnMappingCollection
        Inherits List(Of SqlBulkCopyColumnMapping)

        Public Overloads Function Add(sourceColumn As String, destinationColumn As String) As SqlBulkCopyColumnMapping
            Dim m As New SqlBulkCopyColumnMapping With {.SourceColumn = sourceColumn, .DestinationColumn = destinationColumn}
            Add(m)
            Return m
        End Function
    End Class

    ''' <summary>Writes the rows as multi-row INSERTs, BatchSize rows (at most 1000) each.</summary>
    Public NotInheritable Class SqlBulkCopy
        Implements IDisposable

        Private ReadOnly conexao As SqlConnection
        Private ReadOnly transacao As SqlTransaction

        Public Property DestinationTableName As String
        Public Property BatchSize As Integer
        Public Property BulkCopyTimeout As Integer = 30
        Public ReadOnly Property ColumnMappings As New SqlBulkCopyColumnMappingCollection

        ''' <summary>
        ''' copyOptions is accepted but never stored or read, so every copy behaves as Default. In
        ''' SqlClient, options such as KeepIdentity or CheckConstraints change how the rows are
        ''' inserted.
        ''' </summary>
        Public Sub New(connection As SqlConnection, copyOptions As SqlBulkCopyOptions, externalTransaction As SqlTransaction)
            conexao = connection
            transacao = externalTransaction
        End Sub

        Public Sub WriteToServer(table As DataTable)
            Dim mapas As IEnumerable(Of SqlBulkCopyColumnMapping) = ColumnMappings
            ' With no mappings, each source column writes to the destination column of the same
            ' name. SqlClient's SqlBulkCopy with no mappings pairs columns by ordinal position
            ' instead.
            If ColumnMappings.Count = 0 Then
                mapas = table.Columns.Cast(Of DataColumn)().Select(Function(c) New SqlBulkCopyColumnMapping With {.SourceColumn = c.ColumnName, .DestinationColumn = c.ColumnName})
            End If
            Dim lista = mapas.ToList()
            Dim destinos = String.Join(",", lista.Select(Function(m) m.DestinationColumn))
            ' A BatchSize of 0 or less gives 1000 rows per INSERT here, while in SqlClient 0 sends
            ' all rows as one batch. For example, 2500 rows with BatchSize 0 run three INSERTs of
            ' 1000, 1000 and 500 rows. A BatchSize of 5000 is still cut to 1000.
            Dim porLote = Math.Max(1, Math.Min(If(BatchSize > 0, BatchSize, 1000), 1000))

            For inicio = 0 To table.Rows.Count - 1 Step porLote
                Dim cmd As New SqlCommand("", conexao, transacao) With {.CommandTimeout = BulkCopyTimeout}
                Dim valores As New List(Of String)
                For r = inicio To Math.Min(inicio + porLote, table.Rows.Count) - 1
                    Dim nomes As New List(Of String)
                    For c = 0 To lista.Count - 1
                        Dim nome = "@p" & r & "_" & c
                        cmd.Parameters.AddWithValue(nome, table.Rows(r)(lista(c).SourceColumn))
                        nomes.Add(nome)
                    Next
                    valores.Add("(" & String.Join(",", nomes) & ")")
                Next
                cmd.CommandText = "INSERT INTO " & DestinationTableName & "(" & destinos & ") VALUES " & String.Join(",", valores)
                cmd.ExecuteNonQuery()
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
