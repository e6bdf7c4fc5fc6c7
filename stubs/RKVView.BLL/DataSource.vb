' Stand-in for the host's data access (ISH.XMLStructure.ISHDataSource, ISH.BLL.InsertUpateManager),
' which talked to SQL Server. Here it runs the product's SQL on PostgreSQL through Npgsql; the
' connection string comes from the environment variable RV_DB.
Imports System.Data.Common
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

Namespace ISH.XMLStructure
    Public Class ISHDataSource
        Public Const DefaultConnectionString As String = "Host=localhost;Database=rechnungsverwaltung;Username=rv;Password=rv"

        Private ReadOnly m_ConnectionString As String

        Public Sub New()
            Me.New(If(Environment.GetEnvironmentVariable("RV_DB"), DefaultConnectionString))
        End Sub

        Public Sub New(connectionString As String)
            m_ConnectionString = connectionString
        End Sub

        Public ReadOnly Property Connection As DbConnection
            Get
                Return New NpgsqlConnection(m_ConnectionString)
            End Get
        End Property

        Public Function RunQuery(sql As String, Optional parameters As DbParameter() = Nothing) As DataTable
            Using conn As New NpgsqlConnection(m_ConnectionString), cmd As NpgsqlCommand = NewCommand(conn, sql, parameters), adapter As New NpgsqlDataAdapter(cmd)
                Dim dt As New DataTable
                adapter.Fill(dt)
                Spelling.Respell(dt, sql)
                Return dt
            End Using
        End Function

        Public Function GetFirstRow(sql As String, Optional parameters As DbParameter() = Nothing) As DataRow
            Dim dt As DataTable = RunQuery(sql, parameters)
            If dt.Rows.Count = 0 Then Return Nothing
            Return dt.Rows(0)
        End Function

        Public Function ExcecuteNonQuery(sql As String, Optional parameters As DbParameter() = Nothing) As Integer
            Using conn As New NpgsqlConnection(m_ConnectionString), cmd As NpgsqlCommand = NewCommand(conn, sql, parameters)
                conn.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Text goes untyped, so that the server converts it to the column's type as SQL Server does.
        ''' </summary>
        Public Function GetNewParameter(name As String, value As Object) As DbParameter
            Dim p As New NpgsqlParameter(name.TrimStart("@"c), If(value, DBNull.Value))
            If TypeOf value Is String Then p.NpgsqlDbType = NpgsqlDbType.Unknown
            Return p
        End Function

        Private Shared Function NewCommand(conn As NpgsqlConnection, sql As String, parameters As DbParameter()) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(Translate(sql), conn)
            If parameters IsNot Nothing Then cmd.Parameters.AddRange(parameters)
            Return cmd
        End Function

        ''' <summary>
        ''' Rewrites what PostgreSQL cannot parse: convert(nvarchar[(max)], x) becomes cast(x as text),
        ''' convert(nvarchar, x, 104) becomes to_char(x, 'DD.MM.YYYY').
        ''' </summary>
        Public Shared Function Translate(sql As String) As String
            Dim sb As New StringBuilder
            Dim pos As Integer = 0
            Do
                Dim start As Integer = sql.IndexOf("convert(nvarchar", pos, StringComparison.OrdinalIgnoreCase)
                If start < 0 Then Exit Do
                sb.Append(sql, pos, start - pos)
                Dim args As New List(Of String)
                Dim depth As Integer = 0, argStart As Integer = start + "convert(".Length, i As Integer = argStart
                Do
                    Dim c As Char = sql(i)
                    If c = "("c Then
                        depth += 1
                    ElseIf c = ")"c AndAlso depth > 0 Then
                        depth -= 1
                    ElseIf (c = ","c AndAlso depth = 0) OrElse c = ")"c Then
                        args.Add(sql.Substring(argStart, i - argStart).Trim)
                        argStart = i + 1
                        If c = ")"c Then Exit Do
                    End If
                    i += 1
                Loop
                ' A third argument of any value gives DD.MM.YYYY, and two arguments give plain
                ' text, whereas SQL Server's convert formats a date by the style number it is
                ' given.
                If args.Count > 2 Then
                    sb.Append("to_char(" & args(1) & ", 'DD.MM.YYYY')")
                Else
                    sb.Append("cast(" & args(1) & " as text)")
                End If
                pos = i + 1
            Loop
            sb.Append(sql, pos, sql.Length - pos)
            Return sb.ToString
        End Function
    End Class
End Namespace

Namespace ISH.BLL
    Public Class InsertUpateManager
        Private ReadOnly m_ds As XMLStructure.ISHDataSource
        Private ReadOnly m_Table As String
        Private ReadOnly m_Data As New List(Of KeyValuePair(Of String, Object))
        Private ReadOnly m_Where As New List(Of KeyValuePair(Of String, Object))

        Public Sub New(ds As XMLStructure.ISHDataSource, table As String)
            m_ds = ds
            m_Table = table
        End Sub

        Public Sub AddDataParameter(column As String, value As Object)
            m_Data.Add(New KeyValuePair(Of String, Object)(column, value))
        End Sub

        Public Sub AddWhereParameter(column As String, value As Object)
            m_Where.Add(New KeyValuePair(Of String, Object)(column, value))
        End Sub

        Public Function PerformInsert() As Integer
            Dim params As New List(Of DbParameter)
            Dim names As New List(Of String)
            For Each kv In m_Data
                names.Add(kv.Key)
                params.Add(m_ds.GetNewParameter("p" & params.Count, kv.Value))
            Next
            Return m_ds.ExcecuteNonQuery("insert into " & m_Table & " (" & String.Join(", ", names) & ") values (" &
                                         String.Join(", ", params.Select(Function(p) "@" & p.ParameterName)) & ")", params.ToArray)
        End Function

        Public Function PerformUpdate() As Integer
            Dim params As New List(Of DbParameter)
            Dim sets As New List(Of String), wheres As New List(Of String)
            For Each kv In m_Data
                sets.Add(kv.Key & " = @p" & params.Count)
                params.Add(m_ds.GetNewParameter("p" & params.Count, kv.Value))
            Next
            For Each kv In m_Where
                wheres.Add(kv.Key & " = @p" & params.Count)
                params.Add(m_ds.GetNewParameter("p" & params.Count, kv.Value))
            Next
            Return m_ds.ExcecuteNonQuery("update " & m_Table & " set " & String.Join(", ", sets) & " where " & String.Join(" and ", wheres), params.ToArray)
        End Function
    End Class
End Namespace
