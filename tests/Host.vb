''' <summary>
''' Does the host's part for the tests: a new database of src/Schema.sql and example/Sample.sql
''' on the SQL Server stand-in, and one import in a transaction kept only on SUCCESS.
''' </summary>
Module Host

    Function NewDatabase(Optional Sql As String = "") As StandInConnection
        DbProviderFactories.RegisterFactory("System.Data.SqlClient", StandInFactory.Instance)
        Dim objConnection As New StandInConnection("Data Source=:memory:")
        objConnection.Open()
        Query(objConnection, File.ReadAllText("Schema.sql") & File.ReadAllText("Sample.sql") & Sql)
        Return objConnection
    End Function

    Function Import(Connection As DbConnection, XmlData As String) As ProcesserResponse
        Using objTransaction As DbTransaction = Connection.BeginTransaction()
            Dim objResponse As ProcesserResponse = New PriceRevisionProcessor().Process(New Hashtable From {
                {"Connection", Connection}, {"Transaction", objTransaction}, {"XMLData", XmlData}, {"Logger", New Logger.GenericLogger(TextWriter.Null)}})
            If objResponse.Status = "SUCCESS" Then objTransaction.Commit() Else objTransaction.Rollback()
            Return objResponse
        End Using
    End Function

    ''' <summary>
    ''' A revision with the given PriceRevisionID, further Header elements, Products and Stores.
    ''' </summary>
    Function Revision(PriceRevisionID As String, Products As String, Optional Header As String = "", Optional Stores As String = "") As String
        Return "<PriceRevisionXML><PriceRevision><Header><PriceRevisionID>" & PriceRevisionID & "</PriceRevisionID>" & Header &
            "</Header><Products>" & Products & "</Products>" & Stores & "</PriceRevision></PriceRevisionXML>"
    End Function

    ''' <summary>
    ''' Runs Sql outside the import and returns the first column of its first row as text.
    ''' </summary>
    Function Query(Connection As DbConnection, Sql As String) As String
        Using objCommand As DbCommand = Connection.CreateCommand()
            objCommand.CommandText = Sql
            Return Convert.ToString(objCommand.ExecuteScalar())
        End Using
    End Function

End Module
