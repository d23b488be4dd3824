Namespace Global.Fennoren.Shopaid.Data4Sql

    ''' <summary>
    ''' The T-SQL table hint on the SELECT that loads a row. Left unset, no hint is given.
    ''' </summary>
    Public Enum DBRowLockType
        WithNoLock = 1
        WithUpdateLock = 2
    End Enum

    Public Module DBFunctions

        ''' <summary>
        ''' A new command of the connection's own provider. The caller sets its transaction.
        ''' </summary>
        Public Function CreateCommand(Connection As DbConnection) As DbCommand
            Return Connection.CreateCommand()
        End Function

        ''' <summary>
        ''' A parameter of the connection's provider. The name is given without @, so it serves
        ''' both @Name in a text command and the argument Name of a stored procedure. Nothing
        ''' becomes NULL.
        ''' </summary>
        Public Function CreateParameter(Connection As DbConnection, Name As String, Value As Object) As DbParameter
            Dim objParameter As DbParameter = DbProviderFactories.GetFactory(Connection).CreateParameter()
            objParameter.ParameterName = Name
            objParameter.Value = If(Value, DBNull.Value)
            Return objParameter
        End Function

    End Module

    ''' <summary>
    ''' One table row, loaded by a where clause and saved by its key inside the caller's
    ''' transaction. A derived class names its table and key, and declares one property for
    ''' each column it uses, named as the column.
    ''' </summary>
    Public MustInherit Class DataRecord
        Private ReadOnly strTableName As String
        Private ReadOnly strKeyColumn As String
        Private ReadOnly objConnection As DbConnection
        Private ReadOnly objTransaction As DbTransaction
        Private blnLoaded As Boolean

        Protected Sub New(TableName As String, KeyColumn As String, Connection As DbConnection, Transaction As DbTransaction)
            strTableName = TableName
            strKeyColumn = KeyColumn
            objConnection = Connection
            objTransaction = Transaction
        End Sub

        ''' <summary>
        ''' Loads the first row matching WhereClause, whose @names come from Params (DbParameter
        ''' values). Returns False when no row matches.
        ''' </summary>
        Protected Function Load(WhereClause As String, LockType As DBRowLockType, Params As Hashtable) As Boolean
            Dim strHint As String = ""
            If LockType = DBRowLockType.WithNoLock Then strHint = " WITH (NOLOCK)"
            If LockType = DBRowLockType.WithUpdateLock Then strHint = " WITH (UPDLOCK)"
            Using objCommand As DbCommand = NewCommand("SELECT * FROM " & strTableName & strHint & " WHERE " & WhereClause)
                If Params IsNot Nothing Then
                    For Each objParameter As DbParameter In Params.Values
                        objCommand.Parameters.Add(objParameter)
                    Next
                End If
                Using objReader As DbDataReader = objCommand.ExecuteReader()
                    If Not objReader.Read() Then Return False
                    For Each objProperty As PropertyInfo In Columns()
                        Dim objValue As Object = objReader(objProperty.Name)
                        Dim objType As Type = If(Nullable.GetUnderlyingType(objProperty.PropertyType), objProperty.PropertyType)
                        If objValue Is DBNull.Value Then
                            objValue = Nothing
                        ElseIf objType.IsEnum Then
                            objValue = [Enum].ToObject(objType, objValue)
                        Else
                            objValue = Convert.ChangeType(objValue, objType, Globalization.CultureInfo.InvariantCulture)
                        End If
                        objProperty.SetValue(Me, objValue)
                    Next
                End Using
            End Using
            blnLoaded = True
            Return True
        End Function

        ''' <summary>
        ''' Updates the loaded row by its key, or inserts a new row with the columns that hold a
        ''' value, so that a key left Nothing is numbered by the database.
        ''' </summary>
        Public Sub Update()
            Dim lstColumns As New List(Of String)
            Using objCommand As DbCommand = NewCommand("")
                For Each objProperty As PropertyInfo In Columns()
                    Dim objValue As Object = objProperty.GetValue(Me)
                    If blnLoaded OrElse objValue IsNot Nothing Then
                        lstColumns.Add(objProperty.Name)
                        If TypeOf objValue Is [Enum] Then objValue = Convert.ToInt32(objValue)
                        objCommand.Parameters.Add(CreateParameter(objConnection, objProperty.Name, objValue))
                    End If
                Next
                If blnLoaded Then
                    objCommand.CommandText = "UPDATE " & strTableName & " SET " & String.Join(", ", lstColumns.Select(Function(strColumn) strColumn & "=@" & strColumn)) & " WHERE " & strKeyColumn & "=@" & strKeyColumn
                Else
                    objCommand.CommandText = "INSERT INTO " & strTableName & " (" & String.Join(", ", lstColumns) & ") VALUES (@" & String.Join(", @", lstColumns) & ")"
                End If
                objCommand.ExecuteNonQuery()
            End Using
        End Sub

        Private Function NewCommand(CommandText As String) As DbCommand
            Dim objCommand As DbCommand = CreateCommand(objConnection)
            objCommand.Transaction = objTransaction
            objCommand.CommandText = CommandText
            Return objCommand
        End Function

        Private Function Columns() As PropertyInfo()
            Return Me.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
        End Function
    End Class

End Namespace
