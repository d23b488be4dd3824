' The SQL Server stand-in: SQL Server cannot run on these machines, so this small ADO.NET
' provider runs the import's T-SQL on an in-process SQLite database. Register StandInFactory
' with DbProviderFactories under "System.Data.SqlClient" and open a StandInConnection.

''' <summary>
''' The provider factory that the host registers as "System.Data.SqlClient".
''' </summary>
Public Class StandInFactory : Inherits DbProviderFactory
    Public Shared ReadOnly Instance As New StandInFactory

    Public Overrides Function CreateCommand() As DbCommand
        Return New StandInCommand
    End Function
End Class

''' <summary>
''' A SQLite connection whose commands speak the import's T-SQL.
''' </summary>
Public Class StandInConnection : Inherits SqliteConnection
    Public Sub New(ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New StandInCommand With {.Connection = Me}
    End Function
End Class

''' <summary>
''' A SQLite command that drops T-SQL table hints, reads ISNULL as IFNULL, and runs a stored
''' procedure by calling the procedure of that name in Procedures with its parameters by name.
''' </summary>
Public Class StandInCommand : Inherits SqliteCommand
    Private intCommandType As CommandType = CommandType.Text

    Public Overrides Property CommandType As CommandType
        Get
            Return intCommandType
        End Get
        Set(value As CommandType)
            intCommandType = value
        End Set
    End Property

    Public Overrides Property CommandText As String
        Get
            Return MyBase.CommandText
        End Get
        Set(value As String)
            value = Regex.Replace(If(value, ""), "\s*(WITH\s*)?\((\s*,?\s*(\w*LOCK\w*|READPAST))+\s*\)", "", RegexOptions.IgnoreCase)
            MyBase.CommandText = Regex.Replace(value, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        End Set
    End Property

    Public Overrides Function ExecuteNonQuery() As Integer
        If intCommandType <> CommandType.StoredProcedure Then Return MyBase.ExecuteNonQuery()
        RunProcedure()
        Return -1
    End Function

    Public Overrides Function ExecuteScalar() As Object
        If intCommandType <> CommandType.StoredProcedure Then Return MyBase.ExecuteScalar()
        Return RunProcedure()
    End Function

    Private Function RunProcedure() As Object
        Select Case CommandText
            Case "ssp_Validation4PriceRevision"
                Procedures.ssp_Validation4PriceRevision(Me, Argument("ParamXML"))
            Case "ssp_UpdatePendingTransferDetails"
                Return Procedures.ssp_UpdatePendingTransferDetails(Me, Argument("ParamXML"))
            Case "ssp_CreateSecondQualityProducts"
                Return Procedures.ssp_CreateSecondQualityProducts(Me, Argument("ParamXML"))
            Case "ssp_UpdatePriceRevision4Store"
                Procedures.ssp_UpdatePriceRevision4Store(Me, Argument("ParamXML"), Argument("PriceRevisionCode"), Argument("Mode"), Argument("StoreBrandCode"))
            Case Else
                Throw New SqliteException("Could not find stored procedure '" & CommandText & "'.", 2812)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' The value of the parameter of that name, with or without @; Nothing when not given.
    ''' </summary>
    Private Function Argument(Name As String) As Object
        For Each objParameter As SqliteParameter In Parameters
            If objParameter.ParameterName.TrimStart("@"c) = Name AndAlso objParameter.Value IsNot DBNull.Value Then Return objParameter.Value
        Next
        Return Nothing
    End Function
End Class
