Namespace Global.Fennoren.SELVABEX.Masters

    ''' <summary>
    ''' The contract the SELVABEX host calls to import one master XML.
    ''' </summary>
    Public Interface IMasterProcesser
        Function Process(ParamTable As Hashtable) As ProcesserResponse
    End Interface

    ''' <summary>
    ''' The outcome of Process: Status is SUCCESS or FAILURE, StatusMessage tells why.
    ''' </summary>
    Public Class ProcesserResponse
        Public Property Status As String
        Public Property StatusMessage As String
    End Class

End Namespace
