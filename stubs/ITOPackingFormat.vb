' Stand-in for the host's interface library: the contract through which the host creates a
' transfer-out packing format, sets the transfer's keys and asks it to print.
Namespace Fennoren.Shopaid.Interfaces
    Public Interface ITOPackingFormat
        Function CreatePrint() As Object
        Property FilePath() As String
        Property Mode() As String
        Property StoreCode() As Integer
        Property TerminalNumber() As Integer
        Property TransactionDate() As Date
        Property TransactionNumber() As Integer
        Property TransactionSeries() As String
        Property Type() As String
        Property PackNumber() As String
        Property CustomerCode() As Integer
    End Interface
End Namespace
