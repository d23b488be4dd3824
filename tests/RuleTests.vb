''' <summary>
''' Tests that option settings change how a revised MRP and SalesPrice are read or refused, that
''' malformed or unmatched input is refused with nothing stored, and that a missing Logger parameter
''' or a repeated revision is refused. Products and revisions are built with Revision and imported
''' with Import. Outcomes are read back with Query.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Each case sets an option and imports one Product. Expected is the refusal message, or
    ''' the detail row's ProductCode:NewMRP|Rate.
    ''' </summary>
    <Theory>
    <InlineData("INSERT OR REPLACE INTO Options VALUES ('UniqueIdentifierOfProduct', 0, '1')", "<ProductCode>ERP-101</ProductCode><MRP>130</MRP><SalesPrice>125</SalesPrice>", "101:130|125")>
    <InlineData("DELETE FROM Options WHERE ParamKey='UniqueIdentifierOfProduct'", "<ProductCode>8901000000101</ProductCode><MRP>130</MRP><SalesPrice>125</SalesPrice>", "101:130|125")>
    <InlineData("INSERT OR REPLACE INTO Options VALUES ('MRPAndSalesPrice', 0, '1')", "<ProductCode>101</ProductCode><MRP>130</MRP><SalesPrice>125</SalesPrice>", "MRP and SalesPrice Should be Same.")>
    <InlineData("INSERT OR REPLACE INTO Options VALUES ('MRPAndSalesPrice', 0, '1')", "<ProductCode>101</ProductCode><MRP>130</MRP><SalesPrice></SalesPrice>", "101:130|130")>
    <InlineData("INSERT OR REPLACE INTO Options VALUES ('MRPAndSalesPrice', 0, '1')", "<ProductCode>101</ProductCode><SalesPrice>125</SalesPrice>", "101:125|125")>
    <InlineData("INSERT OR REPLACE INTO Options VALUES ('MRPAndSalesPrice', 0, '1')", "<ProductCode>101</ProductCode><MRP>125</MRP><SalesPrice>125</SalesPrice>", "101:125|125")>
    <InlineData("INSERT OR REPLACE INTO Options VALUES ('Validation4SalePriceNA', 0, '2')", "<ProductCode>101</ProductCode><MRP>130</MRP>", "SalesPrice Should be mandatory!")>
    Public Sub OptionRules(Options As String, Product As String, Expected As String)
        ' From the cases: UniqueIdentifierOfProduct 1 matches ERP-101 to product 101, and without
        ' it the code 8901000000101 matches 101. With MRPAndSalesPrice 1, prices that differ are
        ' refused, and a blank or missing price takes the other one. Validation4SalePriceNA 2
        ' makes SalesPrice required.
        Using objConnection = NewDatabase(Options)
            Dim objResponse = Import(objConnection, Revision("PR-OPTION", "<Product>" & Product & "</Product>"))
            ' On success the detail row is compared, otherwise the status message, so one Expected
            ' column covers both outcomes.
            Assert.Equal(Expected, If(objResponse.Status = "SUCCESS", Query(objConnection, "SELECT ProductCode || ':' || NewMRP || '|' || Rate FROM PriceRevisionDetail"), objResponse.StatusMessage))
        End Using
    End Sub

    ''' <summary>
    ''' XmlData is a whole document, or the inside of one Product of a revision.
    ''' </summary>
    <Theory>
    <InlineData("<PriceRevisionXML><PriceRevision>", "Invalid XMLData. ")>
    <InlineData("<PriceRevisionXML></PriceRevisionXML>", "No XML nodes found. //PriceRevision expected!")>
    <InlineData("<ProductCode>101</ProductCode><UOMCode>BOX</UOMCode>", "Record not found in UOM table for the AlternateCode : BOX")>
    <InlineData("<ProductCode>999</ProductCode>", "Record not found in Product table")>
    <InlineData("<SalesPrice>125</SalesPrice>", "ProductCode is missing in Product")>
    Public Sub RefusalsKeepNothing(XmlData As String, Message As String)
        ' A fragment is wrapped as one Product with SalesPrice 125 added, so any refusal comes
        ' from the fragment itself.
        If Not XmlData.StartsWith("<PriceRevisionXML>") Then XmlData = Revision("PR-REFUSED", "<Product>" & XmlData & "<SalesPrice>125</SalesPrice></Product>")
        Using objConnection = NewDatabase()
            Dim objResponse = Import(objConnection, XmlData)
            ' StartsWith allows extra text after the expected message.
            Assert.StartsWith("FAILURE|" & Message, objResponse.Status & "|" & objResponse.StatusMessage)
            ' No header row and SalesPrice 110 still in place show that the refused import left
            ' nothing behind.
            Assert.Equal("0|110", Query(objConnection, "SELECT (SELECT COUNT(*) FROM PriceRevisionHeader) || '|' || SalesPrice FROM PendingTransferDetail WHERE ProductCode=101"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingLoggerAndRepeatedRevisionAreRefused()
        Dim strXml As String = File.ReadAllText("PriceRevision.xml")
        Using objConnection = NewDatabase()
            Using objTransaction As DbTransaction = objConnection.BeginTransaction()
                ' The processor is called directly without a Logger entry, and the transaction is
                ' disposed without a commit.
                Dim objResponse = New PriceRevisionProcessor().Process(New Hashtable From {{"Connection", objConnection}, {"Transaction", objTransaction}, {"XMLData", strXml}})
                Assert.Equal("FAILURE|Mandatory object missing in ParamTable : Logger", objResponse.Status & "|" & objResponse.StatusMessage)
            End Using
            Assert.Equal("SUCCESS", Import(objConnection, strXml).Status)
            ' Importing the same document a second time must be refused, leaving one header.
            Dim objRepeated = Import(objConnection, strXml)
            Assert.Equal("FAILURE|PriceRevisionID Already Available! ", objRepeated.Status & "|" & objRepeated.StatusMessage)
            Assert.Equal("1", Query(objConnection, "SELECT COUNT(*) FROM PriceRevisionHeader"))
        End Using
    End Sub

End Class
