' Imports one price revision from an XML message into the database, using the connection and
' transaction that the caller passes in. The steps run in a fixed order. It reads option settings,
' parses the XML, and creates second-quality products through a stored procedure. It then
' validates the whole message, inserts a new revision header (rejecting a duplicate ID), and
' writes one detail row per product, sometimes updating the product master as well. It finishes
' with a stored procedure for stores. Every exception is turned into a FAILURE response, and
' nothing here commits or rolls back the transaction.
Imports System.Data.Common
Imports System.Xml
Imports Fennoren.SELVABEX.Masters
Imports Fennoren.SELVABEXLibrary
Imports Fennoren.Shopaid
Imports Fennoren.Shopaid.Data4Sql
''' <summary>
''' Master processor for price revision messages; its single entry point is Process, which works
''' through the Hashtable contract of IMasterProcesser.
''' </summary>
Public Class PriceRevisionProcessor : Implements IMasterProcesser

    ''' <summary>
    ''' Expects ParamTable to hold "Connection", "Transaction", "XMLData" (the XML text) and
    ''' "Logger". Returns a response whose Status is "SUCCESS" or "FAILURE"; a failure carries the
    ''' exception message as StatusMessage instead of throwing.
    ''' </summary>
    Public Function Process(ParamTable As Hashtable) As ProcesserResponse Implements IMasterProcesser.Process
        Dim newConnection As DbConnection
        Dim newTransaction As DbTransaction
        Dim objDoc As XmlDocument
        Dim objResponse As ProcesserResponse = Nothing
        Dim objHeaderNodes As XmlNodeList
        Dim objItmNode As XmlNode
        Dim objHashTable As Hashtable
        Dim objLogger As Logger.GenericLogger = Nothing
        Dim objCommand As DbCommand
        Dim objNode As XmlNode
        Dim objItmNodes As XmlNodeList
        Dim objPriceRevisionHeader As PriceRevisionHeader
        Dim objPriceRevisionDetail As PriceRevisionDetail
        Dim objPdt As Product
        Dim intCount As Integer
        Dim intPriceRevisionCode As Integer
        Dim strMode As String
        Dim blnNewPRH, blnFound As Boolean
        Dim intNewProdCode As Integer
        Dim objStoreNodes As XmlNodeList
        Dim objSecQltyXML As XmlDocument = Nothing
        Dim objSecQltyItemNode As XmlNode = Nothing
        Dim objSecQltyTempNode As XmlNode = Nothing
        Dim objSecQltyResXML As XmlDocument = Nothing
        Dim strUniqueIdentifierOfProduct As String
        Dim objUOM As UOM
        Dim objBatchSeries As BatchSeries
        Dim objResult As Object
        Dim strStoreBrandCode As String = Nothing
        Dim strMRPAndSalesPrice As String = Nothing
        Dim strValidation4MRPNA As String = Nothing
        Dim strValidation4SalePriceNA As String = Nothing
        Dim strValidation4ItemCostNA As String = Nothing
        Dim logCurrentTime As DateTime

        Try

            ' One timestamp is taken up front and reused for every CreatedDate and ModifiedDate
            ' and for the "effective today" comparison, so all rows written by one call share the
            ' same time.
            logCurrentTime = Now() 'Get the current date along with time
            ' The response is created before the parameter checks, so that the outer Catch can
            ' fill in FAILURE when a check throws.
            objResponse = New ProcesserResponse
            ' Each missing entry throws with a message naming the key, and that message becomes
            ' the FAILURE StatusMessage.
            If ParamTable Is Nothing Then Throw New ApplicationException("ParamTable cannot be nothing")
            If ParamTable.Keys.Count = 0 Then Throw New ApplicationException("ParamTable cannot be empty")
            If ParamTable("Connection") Is Nothing Then Throw New ApplicationException("Mandatory object missing in ParamTable : Connection")
            If ParamTable("Transaction") Is Nothing Then Throw New ApplicationException("Mandatory object missing in ParamTable : Transaction")
            If ParamTable("XMLData") Is Nothing Then Throw New ApplicationException("Mandatory object missing in ParamTable : XMLData")
            If ParamTable("Logger") Is Nothing Then Throw New ApplicationException("Mandatory object missing in ParamTable : Logger")

            objLogger = ParamTable("Logger") ' Get the logger object from param table

            newConnection = ParamTable("Connection")
            newTransaction = ParamTable("Transaction")

            If objLogger IsNot Nothing Then objLogger.Debug("Getting Options")
            Try
                If objLogger IsNot Nothing Then objLogger.Debug("Checking for UniqueIdentifierOfProduct")
                ' Each option is read with the same pattern: a Nothing or empty value leaves the
                ' variable at Nothing, and any other value is kept as text. Later code compares
                ' these values with numbers such as 0, 1 and 2.
                objResult = Web.Help.Helper.GetOptionValue4ParamKey("UniqueIdentifierOfProduct", 0, newConnection, newTransaction)
                If objResult IsNot Nothing Then
                    If objResult.ToString() <> "" Then strUniqueIdentifierOfProduct = objResult
                End If

                If objLogger IsNot Nothing Then objLogger.Debug("Checking for MRPAndSalesPrice")
                objResult = Web.Help.Helper.GetOptionValue4ParamKey("MRPAndSalesPrice", 0, newConnection, newTransaction)
                If objResult IsNot Nothing Then
                    If objResult.ToString() <> "" Then strMRPAndSalesPrice = objResult
                End If
                If objLogger IsNot Nothing Then objLogger.Debug("Checking for Validation4MRPNA")
                objResult = Web.Help.Helper.GetOptionValue4ParamKey("Validation4MRPNA", 0, newConnection, newTransaction)
                If objResult IsNot Nothing Then
                    If objResult.ToString() <> "" Then strValidation4MRPNA = objResult
                End If

                If objLogger IsNot Nothing Then objLogger.Debug("Checking for Validation4SalePriceNA")
                objResult = Web.Help.Helper.GetOptionValue4ParamKey("Validation4SalePriceNA", 0, newConnection, newTransaction)
                If objResult IsNot Nothing Then
                    If objResult.ToString() <> "" Then strValidation4SalePriceNA = objResult
                End If

                If objLogger IsNot Nothing Then objLogger.Debug("Checking for Validation4ItemCostNA")
                objResult = Web.Help.Helper.GetOptionValue4ParamKey("Validation4ItemCostNA", 0, newConnection, newTransaction)
                If objResult IsNot Nothing Then
                    If objResult.ToString() <> "" Then strValidation4ItemCostNA = objResult
                End If

            Catch ex As Exception
                If objLogger IsNot Nothing Then objLogger.Debug("Exception occurred while getting option setting : " & ex.Message)
                ' Any failure while reading options is rethrown as an ApplicationException that
                ' carries only the original message.
                Throw New ApplicationException(ex.Message)
            End Try

            Try
                objDoc = New XmlDocument() 'Assign the XML to the XML document object
                ' Clearing XmlResolver stops LoadXml from resolving external entities or DTDs
                ' referenced in the incoming message.
                objDoc.XmlResolver = Nothing
                objDoc.LoadXml(ParamTable("XMLData"))
                ' //PriceRevision matches at any depth, so a message must contain at least one
                ' such element to be accepted.
                objHeaderNodes = objDoc.DocumentElement.SelectNodes("//PriceRevision")
                ' Picks the Product elements with QualityType = 1 whose string value differs from
                ' every earlier sibling Product and from every Product under a preceding "node"
                ' sibling of the parent. Each distinct second-quality product is therefore sent to
                ' the creation procedure only once.
                objItmNodes = objDoc.DocumentElement.SelectNodes(".//Products/Product[ not(. = (preceding-sibling::Product | ../preceding-sibling::node/Product))  and QualityType = 1] ")
                ' A message without PriceRevision raises AlertException, which the next Catch
                ' passes up unchanged, so its text reaches the response without the "Invalid
                ' XMLData." prefix.
                If objHeaderNodes.Count <= 0 Then
                    Throw New AlertException("No XML nodes found. //PriceRevision expected!") 'Throw exception in case of no nodes found
                Else
                    If objLogger IsNot Nothing Then objLogger.Debug("No. of nodes received : " & objHeaderNodes.Count.ToString())
                End If
            Catch ex As AlertException
                Throw ex
            Catch ex As Exception
                ' XML parse errors and XPath errors are reported with an "Invalid XMLData."
                ' prefix.
                Throw New ApplicationException("Invalid XMLData. " & ex.Message)
            End Try

            ' Runs only when the message has second-quality items. It builds a SecondQualityItems
            ' document with one Item per product, holding MainProductCode, SalesPrice and MRP.
            If objItmNodes IsNot Nothing Then
                If objItmNodes.Count > 0 Then
                    objSecQltyXML = New XmlDocument
                    objSecQltyXML.LoadXml("<SecondQualityItems></SecondQualityItems>")
                    For Each objSecQltyTempNode In objItmNodes
                        objSecQltyItemNode = objSecQltyXML.CreateElement("Item")
                        objNode = objSecQltyXML.CreateElement("MainProductCode")
                        ' ProductCode, SalesPrice and MRP must each be present on a second-quality
                        ' Product; a missing child makes SelectSingleNode return Nothing, and the
                        ' failure surfaces as a FAILURE response.
                        objNode.AppendChild(objSecQltyXML.CreateTextNode(objSecQltyTempNode.SelectSingleNode("ProductCode").InnerText))
                        objSecQltyItemNode.AppendChild(objNode)

                        objNode = objSecQltyXML.CreateElement("SalesPrice")
                        objNode.AppendChild(objSecQltyXML.CreateTextNode(objSecQltyTempNode.SelectSingleNode("SalesPrice").InnerText))
                        objSecQltyItemNode.AppendChild(objNode)

                        objNode = objSecQltyXML.CreateElement("MRP")
                        objNode.AppendChild(objSecQltyXML.CreateTextNode(objSecQltyTempNode.SelectSingleNode("MRP").InnerText))
                        objSecQltyItemNode.AppendChild(objNode)
                        objSecQltyXML.DocumentElement.AppendChild(objSecQltyItemNode)
                    Next
                    Dim strResult As String = ""

                    objLogger.Debug("ssp_CreateSecondQualityProducts Starts")
                    objCommand = Web.Help.Helper.GetCommand
                    With objCommand
                        .CommandText = "ssp_CreateSecondQualityProducts"
                        ' A timeout of 0 lets the creation procedure run without a time limit.
                        .CommandTimeout = 0
                        .CommandType = CommandType.StoredProcedure
                        .Connection = newConnection
                        .Transaction = newTransaction
                        .Parameters.Add(CreateParameter(newConnection, "ParamXML", objSecQltyXML.OuterXml))
                    End With
                    ' The procedure's scalar result is expected to be XML that maps each
                    ' MainProductCode to a SecondQualityProductCode; the product loop uses it
                    ' later.
                    strResult = objCommand.ExecuteScalar()
                    objLogger.Debug("ssp_CreateSecondQualityProducts Ends")
                    ' An empty result, or one that fails to parse, only gets logged.
                    ' objSecQltyResXML then stays Nothing, and the loop below looks up
                    ' second-quality items by their original ProductCode.
                    If strResult <> "" Then
                        Try
                            objSecQltyResXML = New XmlDocument
                            objSecQltyResXML.LoadXml(strResult)
                        Catch ex As Exception
                            objLogger.Debug("Processing SecondQualityItem XML " & ex.Message)
                        End Try
                    End If
                End If
            End If

            If objLogger IsNot Nothing Then objLogger.Debug("ssp_Validation4PriceRevision Begin")

            ' The whole message is validated by a stored procedure before anything is written. An
            ' error raised by the procedure surfaces as an exception and ends the call with
            ' FAILURE.
            objCommand = CreateCommand(newConnection)
            With objCommand
                .Transaction = newTransaction
                .Connection = newConnection
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(CreateParameter(newConnection, "ParamXML", objDoc.DocumentElement.OuterXml))
                .CommandText = "ssp_Validation4PriceRevision"
                .ExecuteNonQuery()
            End With
            If objLogger IsNot Nothing Then objLogger.Debug("ssp_Validation4PriceRevision End")
            ' Only the first Header is used. Products and store codes are gathered across every
            ' PriceRevision element in the message.
            objNode = objDoc.DocumentElement.SelectSingleNode("//PriceRevision/Header") 'Get the Header Node in XML
            objItmNodes = objDoc.DocumentElement.SelectNodes("//PriceRevision/Products/Product")
            objStoreNodes = objDoc.DocumentElement.SelectNodes("//PriceRevision/Stores/StoreCode")
            ' The store count decides two things: whether the revision applies to listed stores or
            ' to all, and whether the product master is updated directly (only when there are no
            ' stores).
            intCount = objStoreNodes.Count
            If objLogger IsNot Nothing Then objLogger.Debug("Processing PriceRevisionHeader")

            Try
                objHashTable = New Hashtable
                objHashTable.Add("AlternateCode", CreateParameter(newConnection, "AlternateCode", objNode("PriceRevisionID").InnerText))
                ' The header lookup by AlternateCode is expected to throw
                ' PriceRevisionHeaderNotFoundException when no row matches. When a row is found,
                ' the next line rejects the message, so only a new PriceRevisionID goes on to the
                ' Catch branch.
                objPriceRevisionHeader = New PriceRevisionHeader("AlternateCode=@AlternateCode", newConnection, newTransaction, True, , objHashTable)
                Throw New ApplicationException("PriceRevisionID Already Available! ")
            Catch exFind As PriceRevisionHeaderNotFoundException
                ' Since an existing header always throws, every call that gets past this block
                ' runs in "New" mode, and that mode is passed to the store procedure at the end.
                strMode = "New"
                If objLogger IsNot Nothing Then objLogger.Debug("INSERT PriceRevisionHeader")
                objPriceRevisionHeader = New PriceRevisionHeader(newConnection, newTransaction)
                '********New PriceRevisionCode
                objCommand = CreateCommand(newConnection)
                With objCommand
                    .Transaction = newTransaction
                    .Connection = newConnection
                    .CommandType = CommandType.Text
                    ' Takes the next code as the highest existing code plus one. For example,
                    ' 41 gives 42, and an empty table gives 1. The read holds an update lock to
                    ' the end of the transaction, so a concurrent import waits for this code.
                    .CommandText = "SELECT ISNULL(Max(PriceRevisionCode),0) As PriceRevisionCode FROM PriceRevisionHeader WITH (UPDLOCK, HOLDLOCK)"
                    intPriceRevisionCode = .ExecuteScalar()
                End With
                ' Worked example: if the highest existing code is 41, this revision gets 42; an
                ' empty table yields 0 and therefore code 1.
                intPriceRevisionCode = intPriceRevisionCode + 1
                objPriceRevisionHeader.PriceRevisionCode = intPriceRevisionCode
                objPriceRevisionHeader.AlternateCode = objNode("PriceRevisionID").InnerText

                ' Reads BatchSeries row ID=1 under an update lock and stamps its LastBatchID on
                ' the header, so the revision records which batch was the latest when it was
                ' created.
                objBatchSeries = New BatchSeries("ID=1", newConnection, newTransaction, True, DBRowLockType.WithUpdateLock)
                objPriceRevisionHeader.LastBatchCode = objBatchSeries.LastBatchID

                ' Any StoreCode in the message makes the revision store-specific; with no
                ' StoreCode elements it applies to all.
                If intCount > 0 Then
                    objPriceRevisionHeader.ApplicableToType = PriceRevisionHeader.ApplicableTo.Store
                Else
                    objPriceRevisionHeader.ApplicableToType = PriceRevisionHeader.ApplicableTo.All
                End If
                ' The header is marked as affecting the product master and as created by "ERP" at
                ' the shared timestamp.
                objPriceRevisionHeader.CreatedBy = "ERP"
                objPriceRevisionHeader.CreatedDate = logCurrentTime
                objPriceRevisionHeader.AffectProductMaster = True

                '****************StoreBrandCode
                If objNode("StoreBrandCode") IsNot Nothing Then
                    If objNode("StoreBrandCode").InnerText <> "" Then
                        objCommand = CreateCommand(newConnection)
                        With objCommand
                            .Transaction = newTransaction
                            .Connection = newConnection
                            .CommandType = CommandType.Text
                            .Parameters.Add(CreateParameter(newConnection, "ParamXML", objDoc.DocumentElement.OuterXml))
                            .CommandText = "SELECT ISNULL(SB.StoreBrandCode,0) AS StoreBrandCode, SB.AlternateCode FROM Store S (NOLOCK) INNER JOIN StoreBrand SB (NOLOCK) ON S.StoreBrand=SB.StoreBrandCode WHERE SB.AlternateCode=@AlternateCode"
                            .Parameters.Add(CreateParameter(newConnection, "AlternateCode", objNode("StoreBrandCode").InnerText))
                            ' ExecuteScalar returns the StoreBrandCode column of the first
                            ' matching row; when nothing matches it returns Nothing, which makes
                            ' StoreBrand 0 below.
                            strStoreBrandCode = .ExecuteScalar()
                        End With
                    End If
                End If
                ' Example: a matched brand whose StoreBrandCode is 5 sets StoreBrand to 5; a
                ' missing, empty or unmatched brand code sets it to 0.
                If strStoreBrandCode <> "" Then
                    objPriceRevisionHeader.StoreBrand = Convert.ToInt32(strStoreBrandCode)
                Else
                    objPriceRevisionHeader.StoreBrand = 0
                End If
            End Try
            ' Every revision imported here is saved as valid.
            objPriceRevisionHeader.Validity = PriceRevisionHeader.ValidityType.Yes
            ' When no PriceRevisionName is given, the PriceRevisionID is used as the name.
            If objNode("PriceRevisionName") IsNot Nothing AndAlso objNode("PriceRevisionName").InnerText <> "" Then
                objPriceRevisionHeader.PriceRevisionName = objNode("PriceRevisionName").InnerText
            Else
                objPriceRevisionHeader.PriceRevisionName = objNode("PriceRevisionID").InnerText
            End If

            '************ValidFrom
            If objNode("EffectiveFrom") IsNot Nothing AndAlso objNode("EffectiveFrom").InnerText <> "" AndAlso objNode("EffectiveFrom").InnerText <> logCurrentTime.ToString("yyyy-MM-dd") Then
                ' Only an EffectiveFrom that is non-empty and whose text differs from today's date
                ' in yyyy-MM-dd form is kept as a future start date. The comparison is on text, so
                ' today's date written in any other format also counts as a different day.
                objPriceRevisionHeader.ValidFrom = objNode("EffectiveFrom").InnerText
            Else
                ' A missing, empty or today-dated EffectiveFrom makes the revision effective
                ' immediately; blnNewPRH marks that case for the transfer procedure and the
                ' product master updates below.
                blnNewPRH = True
                objPriceRevisionHeader.ValidFrom = logCurrentTime.ToString("yyyy-MM-dd")
            End If
            ' Revisions effective today first run ssp_UpdatePendingTransferDetails with the whole
            ' message; its scalar result is only logged.
            If blnNewPRH Then
                If objLogger IsNot Nothing Then objLogger.Debug("ssp_UpdatePendingTransferDetails  Begin")
                Dim strResult As String
                objCommand = CreateCommand(newConnection)
                With objCommand
                    .Transaction = newTransaction
                    .Connection = newConnection
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add(CreateParameter(newConnection, "ParamXML", objDoc.DocumentElement.OuterXml))
                    .CommandText = "ssp_UpdatePendingTransferDetails"
                End With
                strResult = objCommand.ExecuteScalar()
                If objLogger IsNot Nothing Then objLogger.Debug("ssp_UpdatePendingTransferDetails -Result : " & strResult)
                If objLogger IsNot Nothing Then objLogger.Debug("ssp_UpdatePendingTransferDetails End")
            End If
            If objLogger IsNot Nothing Then objLogger.Debug("INSERT PriceRevisionDetail Begin")
            ' Each Product element produces one saved PriceRevisionDetail. An exception on any
            ' item stops the loop and fails the whole call, but details already saved stay in the
            ' caller's transaction.
            For Each objItmNode In objItmNodes
                Dim strProLookup As String = objItmNode.SelectSingleNode("ProductCode").InnerText
                If objSecQltyResXML IsNot Nothing Then
                    If objItmNode.SelectSingleNode("QualityType") IsNot Nothing Then
                        If objItmNode.SelectSingleNode("QualityType").InnerText = "1" Then
                            ' A QualityType 1 item is redirected to the product created for it,
                            ' found by MainProductCode in the procedure's result. If the result
                            ' has no matching Item, SelectSingleNode returns Nothing and the call
                            ' fails.
                            strProLookup = objSecQltyResXML.DocumentElement.SelectSingleNode("//SecondQualityItems/Item[MainProductCode='" & strProLookup & "']/SecondQualityProductCode").InnerText
                        End If
                    End If
                End If
                objHashTable = New Hashtable
                ' For a revision that is effective today and applies to all stores, the product is
                ' loaded without the update-lock option; in every other case the load requests
                ' DBRowLockType.WithUpdateLock.
                If blnNewPRH AndAlso intCount = 0 Then
                    ' The UniqueIdentifierOfProduct option chooses the lookup column: 1 matches
                    ' AlternateProductCodes, 0 matches EANCode, and any other value matches
                    ' ProductCode. The option text is compared with those numbers.
                    If strUniqueIdentifierOfProduct = 1 Then
                        objHashTable.Add("AlternateProductCodes", CreateParameter(newConnection, "AlternateProductCodes", strProLookup))
                        objPdt = New Product("AlternateProductCodes=@AlternateProductCodes", newConnection, newTransaction, True, , objHashTable)
                    ElseIf strUniqueIdentifierOfProduct = 0 Then
                        objHashTable.Add("EANCode", CreateParameter(newConnection, "EANCode", strProLookup))
                        objPdt = New Product("EANCode=@EANCode", newConnection, newTransaction, True, , objHashTable)
                    Else
                        objHashTable.Add("ProductCode", CreateParameter(newConnection, "ProductCode", strProLookup))
                        objPdt = New Product("ProductCode=@ProductCode", newConnection, newTransaction, True, , objHashTable)
                    End If
                Else
                    If strUniqueIdentifierOfProduct = 1 Then
                        objHashTable.Add("AlternateProductCodes", CreateParameter(newConnection, "AlternateProductCodes", strProLookup))
                        objPdt = New Product("AlternateProductCodes=@AlternateProductCodes", newConnection, newTransaction, True, DBRowLockType.WithUpdateLock, objHashTable)
                    ElseIf strUniqueIdentifierOfProduct = 0 Then
                        objHashTable.Add("EANCode", CreateParameter(newConnection, "EANCode", strProLookup))
                        objPdt = New Product("EANCode=@EANCode", newConnection, newTransaction, True, DBRowLockType.WithUpdateLock, objHashTable)
                    Else
                        objHashTable.Add("ProductCode", CreateParameter(newConnection, "ProductCode", strProLookup))
                        objPdt = New Product("ProductCode=@ProductCode", newConnection, newTransaction, True, DBRowLockType.WithUpdateLock, objHashTable)
                    End If
                End If

                blnFound = True
                Try
                    objHashTable = New Hashtable
                    ' The detail is keyed by the internal ProductCode of the loaded product, not
                    ' by the code given in the XML, together with the new revision code.
                    objHashTable.Add("ProductCode", CreateParameter(newConnection, "ProductCode", objPdt.ProductCode))
                    objHashTable.Add("PriceRevisionCode", CreateParameter(newConnection, "PriceRevisionCode", intPriceRevisionCode))
                    ' AlphaBatchID is passed only when the Product has an AlphaBatchId element,
                    ' which the checks below treat as optional.
                    If objItmNode.SelectSingleNode("AlphaBatchId") IsNot Nothing Then objHashTable.Add("AlphaBatchID", CreateParameter(newConnection, "AlphaBatchID", objItmNode.SelectSingleNode("AlphaBatchId").InnerText))

                    If objItmNode.SelectSingleNode("AlphaBatchId") IsNot Nothing Then
                        If objItmNode.SelectSingleNode("AlphaBatchId").InnerText <> "" Then
                            ' A non-empty AlphaBatchId narrows the detail lookup to that batch;
                            ' otherwise the match is on revision and product only. A found detail
                            ' gets only its modified fields stamped.
                            objPriceRevisionDetail = New PriceRevisionDetail("PriceRevisionCode=@PriceRevisionCode AND ProductCode =@ProductCode AND AlphaBatchID=@AlphaBatchID", newConnection, newTransaction, True, DBRowLockType.WithNoLock, objHashTable)
                        Else
                            objPriceRevisionDetail = New PriceRevisionDetail("PriceRevisionCode=@PriceRevisionCode AND ProductCode =@ProductCode", newConnection, newTransaction, True, DBRowLockType.WithNoLock, objHashTable)
                        End If
                    Else
                        objPriceRevisionDetail = New PriceRevisionDetail("PriceRevisionCode=@PriceRevisionCode AND ProductCode =@ProductCode", newConnection, newTransaction, True, DBRowLockType.WithNoLock, objHashTable)
                    End If
                    objPriceRevisionDetail.ModifiedBy = "ERP"
                    objPriceRevisionDetail.ModifiedDate = logCurrentTime
                Catch exFind As PriceRevisionDetailNotFoundException
                    ' No matching detail means a new one. It starts active, with the product's
                    ' code as both ProductCode and MasterCode, and is created by "ERP" at the
                    ' shared timestamp.
                    blnFound = False
                    objPriceRevisionDetail = New PriceRevisionDetail(newConnection, newTransaction)
                    objPriceRevisionDetail.PriceRevisionCode = intPriceRevisionCode
                    objPriceRevisionDetail.ProductCode = objPdt.ProductCode
                    objPriceRevisionDetail.MasterCode = objPdt.ProductCode
                    objPriceRevisionDetail.IsActive = True
                    objPriceRevisionDetail.CreatedBy = "ERP"
                    objPriceRevisionDetail.CreatedDate = logCurrentTime
                    ' A new detail is typed as BarCode only when the item carries a non-empty
                    ' BarCode; otherwise it is typed as ProductCode.
                    If objItmNode.SelectSingleNode("BarCode") IsNot Nothing AndAlso objItmNode.SelectSingleNode("BarCode").InnerText <> "" Then
                        objPriceRevisionDetail.MasterType = PriceRevisionDetail.MasterTypeOpt.BarCode
                    Else
                        objPriceRevisionDetail.MasterType = PriceRevisionDetail.MasterTypeOpt.ProductCode
                    End If
                    If objItmNode.SelectSingleNode("AlphaBatchId") IsNot Nothing Then
                        If objItmNode.SelectSingleNode("AlphaBatchId").InnerText <> "" Then
                            objPriceRevisionDetail.AlphaBatchID = objItmNode.SelectSingleNode("AlphaBatchId").InnerText
                        End If
                    End If
                End Try

                If objLogger IsNot Nothing Then objLogger.Debug("Assigning prices into PriceRevision Details")
                ' When the MRPAndSalesPrice option is 1, MRP and SalesPrice must be equal. The
                ' check compares text, so "100" and "100.00" are treated as different and raise
                ' the error.
                If strMRPAndSalesPrice = 1 Then
                    If objLogger IsNot Nothing Then objLogger.Debug("Checking MRP and SalesPrice same")
                    If objItmNode.SelectSingleNode("MRP") IsNot Nothing Then
                        If objItmNode.SelectSingleNode("MRP").InnerText <> "" Then
                            If objItmNode.SelectSingleNode("SalesPrice") IsNot Nothing Then
                                If objItmNode.SelectSingleNode("SalesPrice").InnerText <> "" Then
                                    If objItmNode.SelectSingleNode("MRP").InnerText <> objItmNode.SelectSingleNode("SalesPrice").InnerText Then
                                        Throw New ApplicationException("MRP and SalesPrice Should be Same.")
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Example under this option: MRP 100 with no SalesPrice sets both NewMRP and
                    ' Rate to 100. MRP 90 with SalesPrice 90 reaches the next block, which also
                    ' sets both to 90.
                    If ((objItmNode.SelectSingleNode("MRP") IsNot Nothing AndAlso objItmNode.SelectSingleNode("MRP").InnerText <> "") And (objItmNode.SelectSingleNode("SalesPrice") Is Nothing OrElse objItmNode.SelectSingleNode("SalesPrice").InnerText = "")) Then
                        If objLogger IsNot Nothing Then objLogger.Debug("Checking MRP has value and Salesprice Empty ")
                        objPriceRevisionDetail.NewMRP = objItmNode.SelectSingleNode("MRP").InnerText
                        objPriceRevisionDetail.Rate = objItmNode.SelectSingleNode("MRP").InnerText
                    End If
                    ' A SalesPrice given with a missing, empty or equal MRP sets both NewMRP and
                    ' Rate to that SalesPrice.
                    If ((objItmNode.SelectSingleNode("SalesPrice") IsNot Nothing AndAlso objItmNode.SelectSingleNode("SalesPrice").InnerText <> "") And (objItmNode.SelectSingleNode("MRP") Is Nothing OrElse objItmNode.SelectSingleNode("MRP").InnerText = "" OrElse objItmNode.SelectSingleNode("MRP").InnerText = objItmNode.SelectSingleNode("SalesPrice").InnerText)) Then
                        If objLogger IsNot Nothing Then objLogger.Debug("Checking MRP Empty and Salesprice has value")
                        objPriceRevisionDetail.NewMRP = objItmNode.SelectSingleNode("SalesPrice").InnerText
                        objPriceRevisionDetail.Rate = objItmNode.SelectSingleNode("SalesPrice").InnerText
                    End If
                Else
                    If objLogger IsNot Nothing Then objLogger.Debug("Checking MRP and SalesPrice not same condition")

                    ' Without that option, MRP and SalesPrice are applied separately, and a value
                    ' of "0" is treated the same as an empty one and is not written.
                    If objItmNode.SelectSingleNode("MRP") IsNot Nothing Then
                        If objItmNode.SelectSingleNode("MRP").InnerText <> "" AndAlso objItmNode.SelectSingleNode("MRP").InnerText <> "0" Then
                            objPriceRevisionDetail.NewMRP = objItmNode.SelectSingleNode("MRP").InnerText
                        End If
                    End If
                    If objItmNode.SelectSingleNode("SalesPrice") IsNot Nothing AndAlso objItmNode.SelectSingleNode("SalesPrice").InnerText <> "" AndAlso objItmNode.SelectSingleNode("SalesPrice").InnerText <> "0" Then
                        objPriceRevisionDetail.Rate = objItmNode.SelectSingleNode("SalesPrice").InnerText
                    Else
                        If objLogger IsNot Nothing Then objLogger.Debug("Checking option Validation4SalePriceNA : " & strValidation4SalePriceNA)
                        ' A missing, empty or "0" SalesPrice is rejected only when
                        ' Validation4SalePriceNA is 2. Otherwise Rate keeps whatever the detail
                        ' already holds.
                        If strValidation4SalePriceNA = 2 Then
                            Throw New ApplicationException("SalesPrice Should be mandatory!")
                        End If
                    End If
                End If
                ' ItemCost updates Cost only when it is non-empty and not "0". MSP and FromMRP are
                ' copied whenever their content is non-empty, including "0".
                If objItmNode.SelectSingleNode("ItemCost") IsNot Nothing Then
                    If objItmNode.SelectSingleNode("ItemCost").InnerText <> "" AndAlso objItmNode.SelectSingleNode("ItemCost").InnerText <> "0" Then
                        objPriceRevisionDetail.Cost = objItmNode.SelectSingleNode("ItemCost").InnerText
                    End If
                End If
                If objItmNode.SelectSingleNode("MSP") IsNot Nothing Then
                    If objItmNode.SelectSingleNode("MSP").InnerXml <> "" Then
                        objPriceRevisionDetail.MSP = objItmNode.SelectSingleNode("MSP").InnerText
                    End If
                End If
                If objItmNode.SelectSingleNode("FromMRP") IsNot Nothing Then
                    If objItmNode.SelectSingleNode("FromMRP").InnerXml <> "" Then
                        objPriceRevisionDetail.BatchMRP = objItmNode.SelectSingleNode("FromMRP").InnerText
                    End If
                End If
                ' AlphaBatchID is set again here so that details found by lookup also receive the
                ' batch from the message.
                If objItmNode.SelectSingleNode("AlphaBatchId") IsNot Nothing Then
                    If objItmNode.SelectSingleNode("AlphaBatchId").InnerText <> "" Then
                        objPriceRevisionDetail.AlphaBatchID = objItmNode.SelectSingleNode("AlphaBatchId").InnerText
                    End If
                End If

                ' LotNumber is copied whenever the element exists, so an empty LotNumber clears
                ' BatchDescription.
                If objItmNode.SelectSingleNode("LotNumber") IsNot Nothing Then
                    objPriceRevisionDetail.BatchDescription = objItmNode.SelectSingleNode("LotNumber").InnerText
                End If
                If objItmNode.SelectSingleNode("UOMCode") IsNot Nothing Then
                    If objItmNode.SelectSingleNode("UOMCode").InnerXml <> "" Then
                        Try
                            objHashTable = New Hashtable
                            objHashTable.Add("AlternateCode", CreateParameter(newConnection, "AlternateCode", objItmNode.SelectSingleNode("UOMCode").InnerText))
                            ' The UOMCode in the message is an alternate code and is translated to
                            ' the internal UOMCode. An unknown code fails the whole call with a
                            ' message naming the code.
                            objUOM = New UOM("AlternateCode=@AlternateCode", newConnection, newTransaction, True, DBRowLockType.WithUpdateLock, objHashTable)
                        Catch exFind As UOMNotFoundException
                            Throw New ApplicationException("Record not found in UOM table for the AlternateCode : " & objItmNode.SelectSingleNode("UOMCode").InnerText)
                        End Try
                        objPriceRevisionDetail.UOMCode = objUOM.UOMCode
                    End If
                End If

                ' A BarCode element, even an empty one, replaces the MasterCode set when the
                ' detail was created.
                If objItmNode.SelectSingleNode("BarCode") IsNot Nothing Then
                    objPriceRevisionDetail.MasterCode = objItmNode.SelectSingleNode("BarCode").InnerText
                End If
                ' For a revision that is effective today and applies to all stores, MRP,
                ' SalesPrice and MSP are also written straight onto the product master, which is
                ' saved and recorded in the master log before the detail is saved.
                If blnNewPRH AndAlso intCount = 0 Then
                    If objItmNode.SelectSingleNode("MRP") IsNot Nothing Then
                        If objItmNode.SelectSingleNode("MRP").InnerText <> "" Then
                            objPdt.MRP = objItmNode.SelectSingleNode("MRP").InnerText
                        End If
                    End If
                    If objItmNode.SelectSingleNode("SalesPrice") IsNot Nothing Then
                        If objItmNode.SelectSingleNode("SalesPrice").InnerText <> "" Then
                            objPdt.SalesPrice = objItmNode.SelectSingleNode("SalesPrice").InnerText
                        End If
                    End If
                    If objItmNode.SelectSingleNode("MSP") IsNot Nothing Then
                        If objItmNode.SelectSingleNode("MSP").InnerXml <> "" Then
                            objPdt.MinimumSalePrice = objItmNode.SelectSingleNode("MSP").InnerText
                        End If
                    End If
                    objPdt.ModifiedBy = "ERP"
                    objPdt.ModifiedDate = logCurrentTime
                    objPdt.Update()
                    intNewProdCode = objPdt.ProductCode
                    Web.Help2.Helper2.WriteMasterLog(4, "ERP", CStr(intNewProdCode), 2, "Product Master", newConnection, newTransaction)
                    If objLogger IsNot Nothing Then objLogger.Debug("ssp_UpdatePendingTransferDetails  Begin")

                End If
                ' Details are saved item by item inside the loop; the header row is saved only
                ' after every item has succeeded.
                objPriceRevisionDetail.Update()
            Next
            If objLogger IsNot Nothing Then objLogger.Debug("INSERT PriceRevisionDetail End")
            ' The header is saved after its details, and both writes happen inside the caller's
            ' transaction.
            objPriceRevisionHeader.Update()
            If objLogger IsNot Nothing Then objLogger.Debug("ssp_UpdatePriceRevision4Store Begin")
            ' The final procedure receives the whole message, the new revision code and the mode,
            ' and applies the revision to stores.
            objCommand = CreateCommand(newConnection)
            With objCommand
                .Transaction = newTransaction
                .Connection = newConnection
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(CreateParameter(newConnection, "ParamXML", objDoc.DocumentElement.OuterXml))
                .Parameters.Add(CreateParameter(newConnection, "PriceRevisionCode", intPriceRevisionCode))
                .Parameters.Add(CreateParameter(newConnection, "Mode", strMode))
                If objNode("StoreBrandCode") IsNot Nothing Then
                    If objNode("StoreBrandCode").InnerText <> "" Then
                        ' StoreBrandCode is passed as the alternate code text from the message,
                        ' not as the StoreBrand value resolved earlier, and it is passed only when
                        ' non-empty.
                        .Parameters.Add(CreateParameter(newConnection, "StoreBrandCode", objNode("StoreBrandCode").InnerText))
                    End If
                End If
                .CommandText = "ssp_UpdatePriceRevision4Store"
                .ExecuteNonQuery()
            End With
            If objLogger IsNot Nothing Then objLogger.Debug("ssp_UpdatePriceRevision4Store End")
            objResponse.Status = "SUCCESS"
            objResponse.StatusMessage = "Data Processed Successfully"
        Catch ex As Exception
            If objLogger IsNot Nothing Then objLogger.Error("Exception : " & ex.Message)
            objResponse.Status = "FAILURE"
            objResponse.StatusMessage = ex.Message
        Finally
            ' Disposes the command that objCommand refers to when the method exits.
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try
        Return objResponse
    End Function

End Class
