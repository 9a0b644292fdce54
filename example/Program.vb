' The host's part, and no more: creates the plug-in as an ITOPackingFormat, sets the keys of a
' transfer-out from the command line and prints its packing slip.
' Arguments: StoreCode CustomerCode TransactionDate(yyyy-MM-dd) TransactionNumber TransactionSeries
'            PackNumber Type FilePath
Imports System.Globalization
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.TOPacking.Transaction

Module Program
    Sub Main(args As String())
        Dim Format As ITOPackingFormat = New Belvatra()
        Format.StoreCode = CInt(args(0))
        Format.CustomerCode = CInt(args(1))
        Format.TransactionDate = Date.ParseExact(args(2), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Format.TransactionNumber = CInt(args(3))
        Format.TransactionSeries = args(4)
        Format.PackNumber = args(5)
        Format.Type = args(6)
        Format.FilePath = args(7)
        Dim Result As String = CStr(Format.CreatePrint())
        Console.WriteLine(Result)
        If Result = "1" Then
            Console.WriteLine(IO.Path.Combine(args(7), args(4) & args(3) & ".txt"))
        End If
    End Sub
End Module
