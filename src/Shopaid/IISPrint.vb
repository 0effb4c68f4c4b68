Namespace Global.Fennoren.Shopaid.Interfaces

    ''' <summary>
    ''' A print format of the internal sales bill. The caller gets the format by name from
    ''' ISFormatFactory, sets the bill's key and the folder, and calls CreatePrint.
    ''' </summary>
    Public Interface IISPrint
        Property StoreCode() As Integer
        Property TerminalNumber() As Integer
        Property TransactionDate() As Date
        Property TransactionNumber() As Integer
        Property TransactionSeries() As String
        Property Type() As String
        Property FilePath() As String
        Property Mode() As String
        ''' <summary>Writes the bill's text file; returns "1", or the message of what failed.</summary>
        Function CreatePrint() As Object
    End Interface

End Namespace
