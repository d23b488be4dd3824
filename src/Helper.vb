Namespace Global.Fennoren.Shopaid.Web.Help

    Public Class Helper

        ''' <summary>
        ''' The Options value of ParamKey for the given StoreCode (0 for all stores), read in the
        ''' caller's transaction. Nothing when no such option is set.
        ''' </summary>
        Public Shared Function GetOptionValue4ParamKey(ParamKey As String, StoreCode As Integer, Connection As DbConnection, Transaction As DbTransaction) As Object
            Using objCommand As DbCommand = Data4Sql.CreateCommand(Connection)
                objCommand.Transaction = Transaction
                objCommand.CommandText = "SELECT ParamValue FROM Options (NOLOCK) WHERE ParamKey=@ParamKey AND StoreCode=@StoreCode"
                objCommand.Parameters.Add(Data4Sql.CreateParameter(Connection, "ParamKey", ParamKey))
                objCommand.Parameters.Add(Data4Sql.CreateParameter(Connection, "StoreCode", StoreCode))
                Return objCommand.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' A new command of the SQL Server provider registered with DbProviderFactories. The
        ''' caller sets its connection and transaction.
        ''' </summary>
        Public Shared Function GetCommand() As DbCommand
            Return DbProviderFactories.GetFactory("System.Data.SqlClient").CreateCommand()
        End Function

    End Class

End Namespace

Namespace Global.Fennoren.Shopaid.Web.Help2

    Public Class Helper2

        ''' <summary>
        ''' Records in MasterLog who did what to which master row, and when.
        ''' </summary>
        Public Shared Sub WriteMasterLog(MasterType As Integer, UserName As String, MasterCode As String, ActionType As Integer, MasterName As String, Connection As DbConnection, Transaction As DbTransaction)
            Using objCommand As DbCommand = Data4Sql.CreateCommand(Connection)
                objCommand.Transaction = Transaction
                objCommand.CommandText = "INSERT INTO MasterLog (MasterType, UserName, MasterCode, ActionType, MasterName, LogDate) VALUES (@MasterType, @UserName, @MasterCode, @ActionType, @MasterName, @LogDate)"
                objCommand.Parameters.Add(Data4Sql.CreateParameter(Connection, "MasterType", MasterType))
                objCommand.Parameters.Add(Data4Sql.CreateParameter(Connection, "UserName", UserName))
                objCommand.Parameters.Add(Data4Sql.CreateParameter(Connection, "MasterCode", MasterCode))
                objCommand.Parameters.Add(Data4Sql.CreateParameter(Connection, "ActionType", ActionType))
                objCommand.Parameters.Add(Data4Sql.CreateParameter(Connection, "MasterName", MasterName))
                objCommand.Parameters.Add(Data4Sql.CreateParameter(Connection, "LogDate", Now()))
                objCommand.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
