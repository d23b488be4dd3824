' Does the SELVABEX host's part for one price revision: opens the database on the SQL Server
' stand-in, runs the import in a transaction, and commits only on SUCCESS.

Module Program

    ''' <summary>
    ''' Returns 2 on wrong usage, 0 when the import reports SUCCESS and its work is committed, and 1
    ''' for any other status, after rolling back.
    ''' </summary>
    Function Main(Args As String()) As Integer
        If Args.Length <> 2 Then
            Console.WriteLine("Usage: dotnet run --project example -- DATABASE XMLFILE")
            Return 2
        End If
        DbProviderFactories.RegisterFactory("System.Data.SqlClient", StandInFactory.Instance)
        ' Checked before Open, because opening a SQLite file creates it; only a new database file
        ' gets the schema and sample rows.
        Dim blnNewDatabase As Boolean = Not File.Exists(Args(0))
        Using objConnection As New StandInConnection("Data Source=" & Args(0))
            objConnection.Open()
            If blnNewDatabase Then
                Using objCommand As DbCommand = objConnection.CreateCommand()
                    objCommand.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Schema.sql")) & File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Sample.sql"))
                    objCommand.ExecuteNonQuery()
                End Using
            End If
            Using objTransaction As DbTransaction = objConnection.BeginTransaction()
                Dim objParamTable As New Hashtable From {
                    {"Connection", objConnection},
                    {"Transaction", objTransaction},
                    {"XMLData", File.ReadAllText(Args(1))},
                    {"Logger", New Logger.GenericLogger(Console.Out)}
                }
                Dim objResponse = New PriceRevisionProcessor().Process(objParamTable)
                Console.WriteLine(objResponse.Status & " : " & objResponse.StatusMessage)
                ' The match is exact and case-sensitive, so any other status, Nothing included,
                ' rolls back.
                If objResponse.Status = "SUCCESS" Then
                    objTransaction.Commit()
                    Return 0
                End If
                objTransaction.Rollback()
                Return 1
            End Using
        End Using
    End Function

End Module
