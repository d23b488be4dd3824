''' <summary>
''' Tests that importing a price revision document records its header and detail rows and reprices
''' the product master only when the revision applies to all stores from today. Each test builds a
''' fresh database, imports XML through Import, and checks the stored rows by reading them back with
''' Query as one delimited string. The three tests cover a revision that takes effect at once, one
''' limited to stores and a brand from a later date, and one whose quality-type product gets a
''' derived product that is reused by later revisions.
''' </summary>
Public Class PriceRevisionTests

    <Fact>
    Public Sub RevisionForAllStoresTodayRepricesTheMaster()
        Using objConnection = NewDatabase()
            Dim objResponse = Import(objConnection, File.ReadAllText("PriceRevision.xml"))

            Assert.Equal("SUCCESS", objResponse.Status)
            ' The expected header is code 1, alternate code ERP-PR-0001, batch 500,
            ' ApplicableToType 0, StoreBrand 0 and Validity 1. substr keeps only the date part of
            ' ValidFrom, so the comparison with today holds whatever time is stored.
            Assert.Equal("1|ERP-PR-0001|December price revision|500|0|0|1|" & Date.Today.ToString("yyyy-MM-dd"),
                         Query(objConnection, "SELECT PriceRevisionCode || '|' || AlternateCode || '|' || PriceRevisionName || '|' || LastBatchCode || '|' || ApplicableToType || '|' || StoreBrand || '|' || Validity || '|' || substr(ValidFrom, 1, 10) FROM PriceRevisionHeader"))
            ' IFNULL turns absent optional columns into empty fields, so product 102, which has no
            ' cost, MSP, batch or UOM, still gives a fixed string.
            Assert.Equal("101|101|125|115|90|105|B101|LOT-7|1;102|8901000000102|65|60|||||",
                         Query(objConnection, "SELECT group_concat(ProductCode || '|' || MasterCode || '|' || NewMRP || '|' || Rate || '|' || IFNULL(Cost, '') || '|' || IFNULL(MSP, '') || '|' || IFNULL(AlphaBatchID, '') || '|' || IFNULL(BatchDescription, '') || '|' || IFNULL(UOMCode, ''), ';') FROM PriceRevisionDetail"))
            ' Product 101 takes MinimumSalePrice 105 from the detail MSP. Product 102 keeps 50
            ' because its MSP is empty.
            Assert.Equal("101|125|115|105;102|65|60|50", Query(objConnection, "SELECT group_concat(ProductCode || '|' || MRP || '|' || SalesPrice || '|' || MinimumSalePrice, ';') FROM Product"))
            Assert.Equal("101|125|115;102|65|60", Query(objConnection, "SELECT group_concat(ProductCode || '|' || MRP || '|' || SalesPrice, ';') FROM PendingTransferDetail"))
            ' One Product Master log entry is expected for each repriced product, listed by
            ' MasterCode.
            Assert.Equal("101,102", Query(objConnection, "SELECT group_concat(MasterCode) FROM MasterLog WHERE MasterName='Product Master'"))
        End Using
    End Sub

    <Fact>
    Public Sub RevisionForStoresAndBrandLaterLeavesTheMaster()
        ' Seven days ahead, so the revision is not yet in force on the day of the import.
        Dim strLater As String = Date.Today.AddDays(7).ToString("yyyy-MM-dd")
        Using objConnection = NewDatabase()
            Dim objResponse = Import(objConnection, Revision("PR-STORES", "<Product><ProductCode>101</ProductCode><MRP>130</MRP><SalesPrice>125</SalesPrice></Product>",
                "<StoreBrandCode>BRAND-A</StoreBrandCode><EffectiveFrom>" & strLater & "</EffectiveFrom>", "<Stores><StoreCode>11</StoreCode></Stores>"))

            Assert.Equal("SUCCESS", objResponse.Status)
            ' Giving stores and a brand sets both ApplicableToType and StoreBrand to 1.
            Assert.Equal("1|1|PR-STORES|" & strLater, Query(objConnection, "SELECT ApplicableToType || '|' || StoreBrand || '|' || PriceRevisionName || '|' || substr(ValidFrom, 1, 10) FROM PriceRevisionHeader"))
            Assert.Equal("130|125", Query(objConnection, "SELECT NewMRP || '|' || Rate FROM PriceRevisionDetail WHERE ProductCode=101"))
            ' Only store 11 is in the XML, but two stores are expected. The inner ORDER BY sorts
            ' the rows first, so the joined string does not depend on insertion order.
            Assert.Equal("11,12", Query(objConnection, "SELECT group_concat(StoreCode) FROM (SELECT StoreCode FROM PriceRevisionStore ORDER BY StoreCode)"))
            ' A revision that is not yet in force leaves master and pending-transfer prices at
            ' 120/110/120.
            Assert.Equal("120|110|120", Query(objConnection, "SELECT P.MRP || '|' || P.SalesPrice || '|' || T.MRP FROM Product P, PendingTransferDetail T WHERE P.ProductCode=101 AND T.ProductCode=101"))
            Assert.Equal("0", Query(objConnection, "SELECT COUNT(*) FROM MasterLog"))
        End Using
    End Sub

    <Fact>
    Public Sub SecondQualityProductIsMadeOnceAndPriced()
        Dim strProducts As String = "<Product><ProductCode>101</ProductCode><QualityType>1</QualityType><MRP>80</MRP><SalesPrice>70</SalesPrice></Product>" &
            "<Product><ProductCode>102</ProductCode><MRP>65</MRP><SalesPrice>60</SalesPrice></Product>"
        Using objConnection = NewDatabase()
            Assert.Equal("SUCCESS", Import(objConnection, Revision("PR-SQ-1", strProducts)).Status)
            ' QualityType 1 on product 101 creates product 103, linked through MainProductCode,
            ' which carries the revised 80/70.
            Assert.Equal("103|101|80|70", Query(objConnection, "SELECT ProductCode || '|' || MainProductCode || '|' || MRP || '|' || SalesPrice FROM Product WHERE MainProductCode IS NOT NULL"))
            ' The detail row names the derived 103, not 101.
            Assert.Equal("103|80|70;102|65|60", Query(objConnection, "SELECT group_concat(ProductCode || '|' || NewMRP || '|' || Rate, ';') FROM PriceRevisionDetail"))

            Assert.Equal("SUCCESS", Import(objConnection, Revision("PR-SQ-2", "<Product><ProductCode>101</ProductCode><QualityType>1</QualityType><MRP>75</MRP><SalesPrice>65</SalesPrice></Product>")).Status)
            ' Repricing 101 as quality type again must reuse 103 rather than add another derived
            ' product.
            Assert.Equal("1", Query(objConnection, "SELECT COUNT(*) FROM Product WHERE MainProductCode=101"))
            Assert.Equal("103|75", Query(objConnection, "SELECT ProductCode || '|' || NewMRP FROM PriceRevisionDetail WHERE PriceRevisionCode=2"))
        End Using
    End Sub

End Class
