Namespace Global.Fennoren.Shopaid

    ''' <summary>
    ''' A row of the Product master.
    ''' </summary>
    Public Class Product : Inherits Data4Sql.DataRecord
        ''' <summary>
        ''' Load and Update reach the columns only through these declared public properties, by
        ''' name, so each must match a column of Product.
        ''' </summary>
        Public Property ProductCode As Integer
        Public Property EANCode As String
        Public Property AlternateProductCodes As String
        Public Property MRP As Decimal?
        Public Property SalesPrice As Decimal?
        Public Property MinimumSalePrice As Decimal?
        Public Property ModifiedBy As String
        Public Property ModifiedDate As Date?

        Public Sub New(WhereClause As String, Connection As DbConnection, Transaction As DbTransaction, ThrowIfNotFound As Boolean, Optional LockType As Data4Sql.DBRowLockType = Nothing, Optional Params As Hashtable = Nothing)
            MyBase.New("Product", "ProductCode", Connection, Transaction)
            If Not Load(WhereClause, LockType, Params) AndAlso ThrowIfNotFound Then Throw New ProductNotFoundException("Record not found in Product table")
        End Sub
    End Class

    ''' <summary>
    ''' A unit of measure, known to the ERP by its AlternateCode.
    ''' </summary>
    Public Class UOM : Inherits Data4Sql.DataRecord
        Public Property UOMCode As Integer
        Public Property AlternateCode As String

        Public Sub New(WhereClause As String, Connection As DbConnection, Transaction As DbTransaction, ThrowIfNotFound As Boolean, Optional LockType As Data4Sql.DBRowLockType = Nothing, Optional Params As Hashtable = Nothing)
            MyBase.New("UOM", "UOMCode", Connection, Transaction)
            If Not Load(WhereClause, LockType, Params) AndAlso ThrowIfNotFound Then Throw New UOMNotFoundException("Record not found in UOM table")
        End Sub
    End Class

    ''' <summary>
    ''' A batch numbering series. LastBatchID is the last batch number given out.
    ''' </summary>
    Public Class BatchSeries : Inherits Data4Sql.DataRecord
        Public Property ID As Integer
        Public Property LastBatchID As Integer

        Public Sub New(WhereClause As String, Connection As DbConnection, Transaction As DbTransaction, ThrowIfNotFound As Boolean, Optional LockType As Data4Sql.DBRowLockType = Nothing, Optional Params As Hashtable = Nothing)
            MyBase.New("BatchSeries", "ID", Connection, Transaction)
            If Not Load(WhereClause, LockType, Params) AndAlso ThrowIfNotFound Then Throw New BatchSeriesNotFoundException("Record not found in BatchSeries table")
        End Sub
    End Class

    ''' <summary>
    ''' One price revision. AlternateCode holds the ERP's PriceRevisionID.
    ''' </summary>
    Public Class PriceRevisionHeader : Inherits Data4Sql.DataRecord
        ''' <summary>
        ''' Members have no explicit values, so All is stored as 0 and Store as 1. Update writes
        ''' enums as Int32 and Load maps the number back with Enum.ToObject, so reordering these
        ''' members changes what existing rows mean.
        ''' </summary>
        Public Enum ApplicableTo
            All
            Store
        End Enum

        ''' <summary>
        ''' Enum.ToObject does not check membership, so a stored value other than 1 still loads, as
        ''' an unnamed ValidityType.
        ''' </summary>
        Public Enum ValidityType
            Yes = 1
        End Enum

        Public Property PriceRevisionCode As Integer
        Public Property AlternateCode As String
        Public Property PriceRevisionName As String
        Public Property LastBatchCode As Integer
        Public Property ApplicableToType As ApplicableTo
        Public Property StoreBrand As Integer
        Public Property Validity As ValidityType
        Public Property ValidFrom As Date
        Public Property AffectProductMaster As Boolean
        Public Property CreatedBy As String
        Public Property CreatedDate As Date

        ''' <summary>
        ''' Leaves the record unloaded, so Update inserts every property that is not Nothing.
        ''' Value-typed ones such as PriceRevisionCode are never Nothing and are inserted with
        ''' whatever they hold, 0 if never set.
        ''' </summary>
        Public Sub New(Connection As DbConnection, Transaction As DbTransaction)
            MyBase.New("PriceRevisionHeader", "PriceRevisionCode", Connection, Transaction)
        End Sub

        Public Sub New(WhereClause As String, Connection As DbConnection, Transaction As DbTransaction, ThrowIfNotFound As Boolean, Optional LockType As Data4Sql.DBRowLockType = Nothing, Optional Params As Hashtable = Nothing)
            ' Chains to the unloaded constructor so the table and key are named in one place, then
            ' loads.
            Me.New(Connection, Transaction)
            If Not Load(WhereClause, LockType, Params) AndAlso ThrowIfNotFound Then Throw New PriceRevisionHeaderNotFoundException("Record not found in PriceRevisionHeader table")
        End Sub
    End Class

    ''' <summary>
    ''' The new prices of one product in a price revision. ID is numbered by the database.
    ''' </summary>
    Public Class PriceRevisionDetail : Inherits Data4Sql.DataRecord
        ''' <summary>
        ''' Stored as 0 for ProductCode and 1 for BarCode, by the same enum handling as
        ''' PriceRevisionHeader.
        ''' </summary>
        Public Enum MasterTypeOpt
            ProductCode
            BarCode
        End Enum

        ''' <summary>
        ''' Nullable so a new detail can leave it Nothing; Update then omits the column from the
        ''' INSERT and the database numbers it. Other properties left Nothing are omitted the same
        ''' way, while Integer, Boolean and Date ones are always written.
        ''' </summary>
        Public Property ID As Integer?
        Public Property PriceRevisionCode As Integer
        Public Property ProductCode As Integer
        Public Property MasterCode As String
        Public Property MasterType As MasterTypeOpt
        Public Property AlphaBatchID As String
        Public Property BatchDescription As String
        Public Property UOMCode As Integer?
        Public Property NewMRP As Decimal?
        Public Property Rate As Decimal?
        Public Property Cost As Decimal?
        Public Property MSP As Decimal?
        Public Property BatchMRP As Decimal?
        Public Property IsActive As Boolean
        Public Property CreatedBy As String
        Public Property CreatedDate As Date
        Public Property ModifiedBy As String
        Public Property ModifiedDate As Date?

        Public Sub New(Connection As DbConnection, Transaction As DbTransaction)
            MyBase.New("PriceRevisionDetail", "ID", Connection, Transaction)
        End Sub

        Public Sub New(WhereClause As String, Connection As DbConnection, Transaction As DbTransaction, ThrowIfNotFound As Boolean, Optional LockType As Data4Sql.DBRowLockType = Nothing, Optional Params As Hashtable = Nothing)
            Me.New(Connection, Transaction)
            If Not Load(WhereClause, LockType, Params) AndAlso ThrowIfNotFound Then Throw New PriceRevisionDetailNotFoundException("Record not found in PriceRevisionDetail table")
        End Sub
    End Class

    ''' <summary>
    ''' One exception type per table lets a caller tell which lookup found no row; each constructor
    ''' above throws its own with a fixed message.
    ''' </summary>
    Public Class ProductNotFoundException : Inherits ApplicationException
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class UOMNotFoundException : Inherits ApplicationException
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class BatchSeriesNotFoundException : Inherits ApplicationException
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class PriceRevisionHeaderNotFoundException : Inherits ApplicationException
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class PriceRevisionDetailNotFoundException : Inherits ApplicationException
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

End Namespace
