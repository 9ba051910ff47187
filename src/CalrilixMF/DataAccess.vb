Imports System.Data
Imports System.IO
Imports System.Text
Imports Mono.Data.Sqlite

Namespace DataAccess.DbStructure

    ''' <summary>
    ''' Connectors between the conditions of a where expression. OpenBracket, CloseBracket and
    ''' Conjunction are single tokens; AND_1 opens a group whose conditions are joined by AND and
    ''' END_1 closes it (P_OPEN and P_CLOSE likewise). Two conditions with no connector between them
    ''' are joined by AND.
    ''' </summary>
    Public Enum ExpressionConnector
        OpenBracket = 0
        CloseBracket = 1
        Conjunction = 2
        Disjunction = 3
        ''' <summary>
        ''' These aliases have the same values as OpenBracket and CloseBracket, so ToSql cannot tell
        ''' them apart. AND_1 and P_OPEN each write "(", END_1 and P_CLOSE each write ")", and any
        ''' AND inside a group comes from the implicit join of conditions that sit next to each
        ''' other.
        ''' </summary>
        AND_1 = OpenBracket
        END_1 = CloseBracket
        P_OPEN = OpenBracket
        P_CLOSE = CloseBracket
    End Enum

    ''' <summary>
    ''' ToSql writes " = " for every condition whatever its connector, and all three names here
    ''' share the value 0.
    ''' </summary>
    Public Enum SingularConnector
        Equal = 0
        EQUALS = Equal
        L_EQUAL = Equal
    End Enum

    ''' <summary>
    ''' One condition: a field compared with a value. The value always goes to the database as a
    ''' parameter; isText says it is text, otherwise a number is sent as one.
    ''' </summary>
    Public Class SingularWhere
        Public ReadOnly Field As String
        Public ReadOnly Connector As SingularConnector
        Public ReadOnly Value As Object
        Public ReadOnly IsText As Boolean

        Public Sub New(ByVal field As String, ByVal connector As SingularConnector, ByVal value As Object, ByVal isText As Boolean)
            Me.Field = field
            Me.Connector = connector
            Me.Value = value
            Me.IsText = isText
        End Sub
    End Class

    Public Class WhereExpression
        ''' <summary>
        ''' Holds conditions and connectors in the order they were added. ToSql walks them in that
        ''' order, so the SQL text and the parameter numbering follow the order of the AddWhere and
        ''' AddConnector calls.
        ''' </summary>
        Private ReadOnly m_items As New List(Of Object)

        Public Sub AddConnector(ByVal connector As ExpressionConnector)
            m_items.Add(connector)
        End Sub

        Public Sub AddWhere(ByVal where As SingularWhere)
            m_items.Add(where)
        End Sub

        ''' <summary>The SQL text of the expression; its values are added to the command.</summary>
        Friend Function ToSql(ByVal command As IDbCommand) As String
            Dim sql As New StringBuilder
            ' True after a condition or a closing bracket, and a condition or opening bracket that
            ' follows gets an AND first. On an empty command, AddWhere(a), Conjunction,
            ' OpenBracket, AddWhere(b), Disjunction, AddWhere(c), CloseBracket gives "a = @p0 AND
            ' (b = @p1 OR c = @p2)". Conjunction clears the flag, so the bracket adds no second
            ' AND.
            Dim lastWasOperand As Boolean = False
            For Each item As Object In m_items
                If TypeOf item Is SingularWhere Then
                    Dim where As SingularWhere = CType(item, SingularWhere)
                    If lastWasOperand Then sql.Append(" AND ")
                    ' The value becomes a numbered parameter on the command, so parameters already
                    ' on it shift the numbers. A field name that fails CheckName throws an
                    ' ArgumentException here.
                    sql.Append(DataProxy.CheckName(where.Field)).Append(" = ").Append(DataProxy.AddParameter(command, DataProxy.ToParameter(where.Value, where.IsText)))
                    lastWasOperand = True
                Else
                    Select Case CType(item, ExpressionConnector)
                        Case ExpressionConnector.OpenBracket
                            If lastWasOperand Then sql.Append(" AND ")
                            sql.Append("(")
                            lastWasOperand = False
                        Case ExpressionConnector.CloseBracket
                            sql.Append(")")
                            lastWasOperand = True
                        Case ExpressionConnector.Conjunction
                            sql.Append(" AND ")
                            lastWasOperand = False
                        Case ExpressionConnector.Disjunction
                            sql.Append(" OR ")
                            lastWasOperand = False
                    End Select
                End If
            Next
            Return sql.ToString()
        End Function
    End Class

    ''' <summary>The rows of a query, each value as the database gave it.</summary>
    Public Class Table
        ''' <summary>
        ''' Each row is the array SelectFrom built, with one entry per selected column in select
        ''' order and database NULLs as Nothing.
        ''' </summary>
        Private ReadOnly m_rows As New List(Of Object())

        Friend Sub AddRow(ByVal row As Object())
            m_rows.Add(row)
        End Sub

        Public Function GetRowCount() As Integer
            Return m_rows.Count
        End Function

        Public Function GetElement(ByVal row As Integer, ByVal column As Integer) As Object
            Return m_rows(row)(column)
        End Function
    End Class

    ''' <summary>
    ''' The MF database: SQLite, in the file the setting "MFDatabase" names (by default
    ''' MFEnterprise.db beside the program), made from Schema.sql when first opened. Callers give
    ''' values as SQL literals ('text' or numbers); they reach the database as parameters.
    ''' </summary>
    Public Class DataProxy
        Private Shared m_instance As DataProxy
        ''' <summary>
        ''' Guards the instance and every database call of any DataProxy, so all queries in the
        ''' process run one at a time. Monitor locks are re-entrant, so the constructor's Execute
        ''' can take the lock again inside GetInstance.
        ''' </summary>
        Private Shared ReadOnly m_lock As New Object
        Private ReadOnly m_connectionString As String

        Private Sub New(ByVal file As String)
            m_connectionString = "Data Source=" & file & ";Version=3;"
            ' Runs the whole embedded Schema.sql as one command each time an instance is made: at
            ' first use and again after any change of the MFDatabase setting.
            Using schema As New StreamReader(GetType(DataProxy).Assembly.GetManifestResourceStream("Calrilix.Schema.sql"))
                Execute(schema.ReadToEnd(), Nothing)
            End Using
        End Sub

        Public Shared Function GetInstance() As DataProxy
            SyncLock m_lock
                ' The setting is read on every call, so a changed MFDatabase takes effect on the
                ' next GetInstance. Objects that kept an earlier instance keep using the earlier
                ' file.
                Dim file As String = MFCore.Preferences.GetInstance().GetPreferenceValue("MFDatabase")
                ' Builds the connection string the same way as the constructor, so any difference
                ' in the file path makes a new instance.
                If m_instance Is Nothing OrElse m_instance.m_connectionString <> "Data Source=" & file & ";Version=3;" Then
                    m_instance = New DataProxy(file)
                End If
                Return m_instance
            End SyncLock
        End Function

        Friend Shared Function CheckName(ByVal name As String) As String
            ' Allows only letters, digits and underscores, which keeps quotes, spaces and
            ' semicolons out of the table and column names pasted into the SQL.
            ' Char.IsLetterOrDigit also admits non-ASCII letters and digits.
            For Each c As Char In name
                If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c) Then Throw New ArgumentException("Invalid name: " & name)
            Next
            Return name
        End Function

        Friend Shared Function AddParameter(ByVal command As IDbCommand, ByVal value As Object) As String
            Dim parameter As IDbDataParameter = command.CreateParameter()
            ' Names follow the count already on the command: the first is @p0, the second @p1, and
            ' so on. Parameters must therefore be added to the same command that will run the
            ' text.
            parameter.ParameterName = "@p" & command.Parameters.Count
            ' ADO.NET sends SQL NULL only for DBNull.Value, so a Nothing from ToParameter is
            ' turned into it here.
            parameter.Value = If(value, DBNull.Value)
            command.Parameters.Add(parameter)
            Return parameter.ParameterName
        End Function

        ''' <summary>A literal as callers write it: 'text' (quotes doubled inside), a number or NULL.</summary>
        Friend Shared Function ToParameter(ByVal value As Object, ByVal isText As Boolean) As Object
            ' "'O''Brien'" gives O'Brien, "42" gives the Long 42, "NULL" gives Nothing and "abc"
            ' stays "abc". With isText True, "42" stays the string "42". A byte array passes
            ' through unchanged and is stored as a blob.
            If value Is Nothing Then Return Nothing
            If TypeOf value Is Byte() Then Return value
            Dim text As String = value.ToString()
            If text.Length >= 2 AndAlso text.StartsWith("'") AndAlso text.EndsWith("'") Then Return text.Substring(1, text.Length - 2).Replace("''", "'")
            If isText Then Return text
            If String.Equals(text, "NULL", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim number As Long
            If Long.TryParse(text, number) Then Return number
            Return text
        End Function

        ''' <summary>
        ''' Opens a fresh connection for each call and closes it on return. prepare may set or
        ''' replace the command text and add parameters before the statement runs, and the result is
        ''' the affected row count.
        ''' </summary>
        Private Function Execute(ByVal sql As String, ByVal prepare As Action(Of IDbCommand)) As Integer
            SyncLock m_lock
                Using connection As New SqliteConnection(m_connectionString)
                    connection.Open()
                    Using command As IDbCommand = connection.CreateCommand()
                        command.CommandText = sql
                        If prepare IsNot Nothing Then prepare(command)
                        Return command.ExecuteNonQuery()
                    End Using
                End Using
            End SyncLock
        End Function

        Public Function Insert(ByVal table As String, ByVal fields As List(Of String), ByVal values As List(Of String)) As Integer
            Return Execute(Nothing, Sub(command)
                                        Dim names As New List(Of String)
                                        For i As Integer = 0 To fields.Count - 1
                                            ' values needs at least as many entries as fields.
                                            ' Each is read as a caller literal with isText False,
                                            ' so "'5'" is stored as text and "5" as a number.
                                            names.Add(AddParameter(command, ToParameter(values(i), False)))
                                        Next
                                        command.CommandText = "INSERT INTO " & CheckName(table) & " (" & String.Join(", ", fields.ConvertAll(AddressOf CheckName)) & ") VALUES (" & String.Join(", ", names) & ")"
                                    End Sub)
        End Function

        ''' <summary>Inserts a row and gives its new id.</summary>
        Friend Function InsertGetId(ByVal table As String, ByVal fields As List(Of String), ByVal values As List(Of Object)) As Integer
            ' Values here are typed objects passed straight to AddParameter, not literals: a
            ' quoted string keeps its quotes and byte arrays go in as blobs.
            SyncLock m_lock
                Using connection As New SqliteConnection(m_connectionString)
                    connection.Open()
                    Using command As IDbCommand = connection.CreateCommand()
                        Dim names As New List(Of String)
                        For i As Integer = 0 To fields.Count - 1
                            names.Add(AddParameter(command, values(i)))
                        Next
                        ' Both statements run on one connection, so last_insert_rowid is the rowid
                        ' of this insert. ExecuteScalar returns it as the first value of the
                        ' batch's result, and CInt narrows it from Long.
                        command.CommandText = "INSERT INTO " & CheckName(table) & " (" & String.Join(", ", fields.ConvertAll(AddressOf CheckName)) & ") VALUES (" & String.Join(", ", names) & "); SELECT last_insert_rowid();"
                        Return CInt(command.ExecuteScalar())
                    End Using
                End Using
            End SyncLock
        End Function

        Public Function Update(ByVal table As String, ByVal fields As List(Of String), ByVal values As List(Of String), ByVal where As WhereExpression) As Integer
            Return Execute(Nothing, Sub(command)
                                        Dim sets As New List(Of String)
                                        For i As Integer = 0 To fields.Count - 1
                                            ' SET parameters are added before the WHERE ones, so
                                            ' with one field the new value is @p0 and the
                                            ' conditions start at @p1.
                                            sets.Add(CheckName(fields(i)) & " = " & AddParameter(command, ToParameter(values(i), False)))
                                        Next
                                        ' With no expression, or one that yields empty text, the
                                        ' statement has no WHERE and changes every row of the
                                        ' table.
                                        Dim condition As String = If(where Is Nothing, "", where.ToSql(command))
                                        command.CommandText = "UPDATE " & CheckName(table) & " SET " & String.Join(", ", sets) & If(condition = "", "", " WHERE " & condition)
                                    End Sub)
        End Function

        ''' <summary>The column of the row whose key field holds the key; Nothing when there is no such row.</summary>
        Friend Function SelectValue(ByVal table As String, ByVal keyField As String, ByVal key As Integer, ByVal column As String) As Object
            Dim where As New WhereExpression
            ' The key is sent as a number. With firstRow and maxRows both 0 no LIMIT is written,
            ' so every matching row is read although only the first is returned.
            where.AddWhere(New SingularWhere(keyField, SingularConnector.Equal, key, False))
            Dim rows As Table = SelectFrom(New List(Of String) From {table}, New List(Of String) From {column}, where, 0, 0, Nothing, True)
            ' A NULL in the column also gives Nothing, so callers cannot tell it from a missing
            ' row.
            Return If(rows.GetRowCount() > 0, rows.GetElement(0, 0), Nothing)
        End Function

        ''' <summary>
        ''' Rows of the columns asked, where the expression holds (all rows for none), ordered by
        ''' orderBy (ascending or not), from the row firstRow on and at most maxRows of them (0: all).
        ''' </summary>
        Public Function SelectFrom(ByVal tables As List(Of String), ByVal columns As List(Of String), ByVal where As WhereExpression, ByVal firstRow As Integer, ByVal maxRows As Integer, ByVal orderBy As List(Of String), ByVal ascending As Boolean) As Table
            Dim result As New Table
            SyncLock m_lock
                Using connection As New SqliteConnection(m_connectionString)
                    connection.Open()
                    Using command As IDbCommand = connection.CreateCommand()
                        ' The WHERE parameters are the only ones on this command, so they start at
                        ' @p0. Several tables are joined as a plain comma list, which leaves any
                        ' join condition to the expression.
                        Dim sql As New StringBuilder("SELECT " & String.Join(", ", columns.ConvertAll(AddressOf CheckName)) & " FROM " & String.Join(", ", tables.ConvertAll(AddressOf CheckName)))
                        Dim condition As String = If(where Is Nothing, "", where.ToSql(command))
                        If condition <> "" Then sql.Append(" WHERE ").Append(condition)
                        ' The single direction applies only to the last ordering column; the
                        ' earlier ones keep SQLite's default ascending order.
                        If orderBy IsNot Nothing AndAlso orderBy.Count > 0 Then sql.Append(" ORDER BY ").Append(String.Join(", ", orderBy.ConvertAll(AddressOf CheckName))).Append(If(ascending, " ASC", " DESC"))
                        ' SQLite reads a negative limit as no limit. firstRow 20 with maxRows 0
                        ' gives "LIMIT -1 OFFSET 20", and maxRows 10 with firstRow 0 gives "LIMIT
                        ' 10 OFFSET 0".
                        If maxRows > 0 OrElse firstRow > 0 Then sql.Append(" LIMIT ").Append(If(maxRows > 0, maxRows, -1)).Append(" OFFSET ").Append(firstRow)
                        command.CommandText = sql.ToString()
                        Using reader As IDataReader = command.ExecuteReader()
                            While reader.Read()
                                Dim row(reader.FieldCount - 1) As Object
                                For i As Integer = 0 To reader.FieldCount - 1
                                    row(i) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
                                Next
                                result.AddRow(row)
                            End While
                        End Using
                    End Using
                End Using
            End SyncLock
            Return result
        End Function
    End Class

End Namespace
