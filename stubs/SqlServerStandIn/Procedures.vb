' The SQL Server stand-in's stored procedures, written in Visual Basic. Each runs on the
' calling command's connection and transaction.

Public Module Procedures

    ''' <summary>
    ''' Raises an error when the Header has no PriceRevisionID or a Product has no ProductCode.
    ''' </summary>
    Public Sub ssp_Validation4PriceRevision(Command As SqliteCommand, ParamXML As String)
        Dim objDoc As XmlDocument = LoadXml(ParamXML)
        If Text(objDoc.SelectSingleNode("//PriceRevision/Header"), "PriceRevisionID") Is Nothing Then
            Throw New SqliteException("PriceRevisionID is missing in Header", 50000)
        End If
        For Each objProduct As XmlNode In objDoc.SelectNodes("//PriceRevision/Products/Product")
            If Text(objProduct, "ProductCode") Is Nothing Then Throw New SqliteException("ProductCode is missing in Product", 50000)
        Next
    End Sub

    ''' <summary>
    ''' Sets MRP and SalesPrice, where a Product gives them, on the pending transfer lines of
    ''' its product, which for QualityType 1 is the second-quality product made for it.
    ''' Returns the number of lines changed.
    ''' </summary>
    Public Function ssp_UpdatePendingTransferDetails(Command As SqliteCommand, ParamXML As String) As Integer
        Dim intRows As Integer
        For Each objProduct As XmlNode In LoadXml(ParamXML).SelectNodes("//PriceRevision/Products/Product")
            Dim strProducts As String = "SELECT ProductCode FROM Product WHERE " & ProductColumn(Command) & "=@p0"
            If Text(objProduct, "QualityType") = "1" Then strProducts = "SELECT ProductCode FROM Product WHERE MainProductCode IN (" & strProducts & ")"
            intRows += Run(Command, "UPDATE PendingTransferDetail SET MRP=IFNULL(@p1, MRP), SalesPrice=IFNULL(@p2, SalesPrice) WHERE ProductCode IN (" & strProducts & ")",
                           Text(objProduct, "ProductCode"), Text(objProduct, "MRP"), Text(objProduct, "SalesPrice")).ExecuteNonQuery()
        Next
        Return intRows
    End Function

    ''' <summary>
    ''' With Mode New, links the revision to each listed store and to each store of the brand
    ''' whose AlternateCode is StoreBrandCode, each store once.
    ''' </summary>
    Public Sub ssp_UpdatePriceRevision4Store(Command As SqliteCommand, ParamXML As String, PriceRevisionCode As Object, Mode As String, StoreBrandCode As String)
        If Mode <> "New" Then Return
        Dim lstStores As New List(Of Long)
        For Each objStore As XmlNode In LoadXml(ParamXML).SelectNodes("//PriceRevision/Stores/StoreCode")
            lstStores.Add(CLng(objStore.InnerText))
        Next
        If StoreBrandCode IsNot Nothing Then
            Using objReader As SqliteDataReader = Run(Command, "SELECT S.StoreCode FROM Store S INNER JOIN StoreBrand SB ON S.StoreBrand=SB.StoreBrandCode WHERE SB.AlternateCode=@p0", StoreBrandCode).ExecuteReader()
                While objReader.Read()
                    lstStores.Add(objReader.GetInt64(0))
                End While
            End Using
        End If
        For Each lngStore As Long In lstStores.Distinct()
            Run(Command, "INSERT INTO PriceRevisionStore (PriceRevisionCode, StoreCode) VALUES (@p0, @p1)", PriceRevisionCode, lngStore).ExecuteNonQuery()
        Next
    End Sub

    ''' <summary>
    ''' For each Item, reuses the second-quality product made earlier for its main product, or
    ''' makes one: a copy of the main product under the next ProductCode, with the Item's MRP and
    ''' SalesPrice, and with that code as its EANCode and AlternateProductCodes too, so that the
    ''' code returned as SecondQualityProductCode finds it whatever UniqueIdentifierOfProduct is.
    ''' </summary>
    Public Function ssp_CreateSecondQualityProducts(Command As SqliteCommand, ParamXML As String) As String
        Dim objResult As XmlDocument = LoadXml("<SecondQualityItems></SecondQualityItems>")
        For Each objItem As XmlNode In LoadXml(ParamXML).SelectNodes("//SecondQualityItems/Item")
            Dim strMainProductCode As String = Text(objItem, "MainProductCode")
            Dim objMainProduct As Object = Run(Command, "SELECT ProductCode FROM Product WHERE " & ProductColumn(Command) & "=@p0", strMainProductCode).ExecuteScalar()
            If objMainProduct Is Nothing Then Throw New SqliteException("Product not found : " & strMainProductCode, 50000)
            Dim objCode As Object = Run(Command, "SELECT ProductCode FROM Product WHERE MainProductCode=@p0", objMainProduct).ExecuteScalar()
            If objCode Is Nothing Then
                objCode = Run(Command, "SELECT MAX(ProductCode) + 1 FROM Product").ExecuteScalar()
                Run(Command, "INSERT INTO Product (ProductCode, EANCode, AlternateProductCodes, MRP, SalesPrice, MinimumSalePrice, MainProductCode) " &
                    "SELECT @p0, @p0, @p0, @p1, @p2, MinimumSalePrice, ProductCode FROM Product WHERE ProductCode=@p3",
                    objCode, Text(objItem, "MRP"), Text(objItem, "SalesPrice"), objMainProduct).ExecuteNonQuery()
            End If
            Dim objResultItem As XmlNode = objResult.DocumentElement.AppendChild(objResult.CreateElement("Item"))
            objResultItem.AppendChild(objResult.CreateElement("MainProductCode")).InnerText = strMainProductCode
            objResultItem.AppendChild(objResult.CreateElement("SecondQualityProductCode")).InnerText = objCode.ToString()
        Next
        Return objResult.OuterXml
    End Function

    ''' <summary>
    ''' The Product column that the ERP's product codes name, by option UniqueIdentifierOfProduct:
    ''' 1 AlternateProductCodes, unset or 0 EANCode, anything else ProductCode.
    ''' </summary>
    Private Function ProductColumn(Command As SqliteCommand) As String
        Dim objValue As Object = Run(Command, "SELECT ParamValue FROM Options WHERE ParamKey=@p0 AND StoreCode=0", "UniqueIdentifierOfProduct").ExecuteScalar()
        Select Case If(objValue, "").ToString().Trim()
            Case "1"
                Return "AlternateProductCodes"
            Case "", "0"
                Return "EANCode"
            Case Else
                Return "ProductCode"
        End Select
    End Function

    ''' <summary>
    ''' A command on the caller's connection and transaction, with Values bound to @p0, @p1, ...
    ''' </summary>
    Private Function Run(Command As SqliteCommand, Sql As String, ParamArray Values() As Object) As SqliteCommand
        Dim objCommand As New SqliteCommand(Sql, Command.Connection, Command.Transaction)
        For intIndex As Integer = 0 To Values.Length - 1
            objCommand.Parameters.AddWithValue("@p" & intIndex, If(Values(intIndex), DBNull.Value))
        Next
        Return objCommand
    End Function

    Private Function LoadXml(Xml As String) As XmlDocument
        Dim objDoc As New XmlDocument With {.XmlResolver = Nothing}
        objDoc.LoadXml(Xml)
        Return objDoc
    End Function

    ''' <summary>
    ''' The text of the named child, Nothing when the node or child is missing or empty.
    ''' </summary>
    Private Function Text(Node As XmlNode, Name As String) As String
        Dim strText As String = Node?.SelectSingleNode(Name)?.InnerText
        If strText = "" Then Return Nothing
        Return strText
    End Function

End Module
