' The print job as the host runs it, on the database that stubs/setup-db.sh sets up.
Imports System.Data.Common
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.TOPacking.Transaction
Imports Fennoren.Web.Help
Imports Xunit

''' <summary>
''' Runs the print job end to end against the database. Before each test the constructor resets
''' stores 901 to 903 and their transfers. Print then sets the keys as the host does and reads back
''' any slip file, and each Fact checks the result code and the slip text. A result of "1" comes
''' with a written slip, while an HTML error div comes with no file.
''' </summary>
Public Class PrintTests
    ' Stores 901 (with a brand), 902 (empty brand) and 903 (brand "Null"); transfer 125 from 901 to
    ' 902 with lines in two packs, cancelled transfer 126 from 902 and transfer 127 from 903.
    Private Const TestData As String =
        "DELETE FROM transfer_outs WHERE from_store BETWEEN 901 AND 903; DELETE FROM stores WHERE code BETWEEN 901 AND 903;" &
        "INSERT INTO stores (code, store_name, brand_name) VALUES (901, 'Harbour Street Store', 'Harbour Goods')," &
        " (902, 'Hill Top Store', ''), (903, 'Lake Side Store', 'Null');" &
        "INSERT INTO transfer_outs VALUES (901, '2026-12-01', 125, 'TO', 902, 0), (902, '2026-12-01', 126, 'TO', 901, 1)," &
        " (903, '2026-12-01', 127, 'TO', 901, 0);" &
        "INSERT INTO transfer_out_lines (from_store, transfer_date, number, line_no, pack_no, product_code, product_name," &
        " quantity, mrp, amount) VALUES (901, '2026-12-01', 125, 1, 1, '1001', 'Cotton Towel', 3, 40, 108)," &
        " (901, '2026-12-01', 125, 2, 1, '1002', 'Soap Bar', 2, 15, 27), (901, '2026-12-01', 125, 3, 2, '1003', 'Steel Bucket', 1, 250, 212.5)"

    Public Sub New()
        ' xUnit builds a new instance for each test, so this delete-then-insert script resets the
        ' rows every time, and reruns never meet duplicate keys.
        Run(TestData)
    End Sub

    ''' <summary>
    ''' Each call opens and closes its own connection and returns the first column of the first row,
    ''' such as the max_connections setting as text.
    ''' </summary>
    Private Shared Function Run(Sql As String) As Object
        Using Con As DbConnection = Helper.GetConnection()
            Con.Open()
            Using Cmd As DbCommand = Con.CreateCommand()
                Cmd.CommandText = Sql
                Return Cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ' Prints pack 1 of a transfer of 1 December 2026 in series TO into a new folder, as the host
    ' does; Lines gets the slip's lines, or Nothing when no slip was written.
    Private Shared Function Print(StoreCode As Integer, CustomerCode As Integer, Number As Integer, ByRef Lines As String()) As String
        ' A random folder name means no slip exists there beforehand, so a file found afterwards
        ' was written by this call.
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Dim Format As ITOPackingFormat = New Belvatra()
        Format.StoreCode = StoreCode
        Format.CustomerCode = CustomerCode
        Format.TransactionDate = New Date(2026, 12, 1)
        Format.TransactionNumber = Number
        Format.TransactionSeries = "TO"
        Format.PackNumber = "1"
        Format.Type = "Transfer Out"
        Format.FilePath = Folder
        Dim Result As String = CStr(Format.CreatePrint())
        ' The file name is the series followed by the number, so "TO" and 125 give TO125.txt, the
        ' same path Program prints.
        Dim Slip As String = IO.Path.Combine(Folder, "TO" & Number & ".txt")
        Lines = If(IO.File.Exists(Slip), IO.File.ReadAllLines(Slip), Nothing)
        Return Result
    End Function

    <Fact>
    Public Sub PrintsOnePackWithItsTotals()
        Dim Lines As String() = Nothing
        Assert.Equal("1", Print(901, 902, 125, Lines))
        Assert.Equal("Harbour Goods".PadLeft(48), Lines(2))
        Dim Text As String = String.Join(vbLf, Lines)
        Assert.Contains("Transfer Memo No : TO125", Text)
        ' Lines of transfer 125 fall in pack numbers 1 and 2, so pack 1 is "1 of 2".
        Assert.Contains("Packing : 1 of 2", Text)
        Assert.Contains("Cotton Towel", Text)
        Assert.Contains("Soap Bar", Text)
        Assert.DoesNotContain("Steel Bucket", Text)
        ' Only pack 1 is summed: quantities 3 + 2 give 5 and amounts 108 + 27 give 135, which
        ' leaves out the Steel Bucket of pack 2.
        Assert.Contains("Total".PadLeft(30) & "5".PadLeft(22) & "135".PadLeft(32), Lines)
        ' The MRP value is quantity times MRP summed over pack 1: 3 × 40 + 2 × 15 = 150.
        Assert.Contains("MRPValue : 150", Lines)
    End Sub

    ' Each print must give its connection back, or the server runs out of them.
    <Fact>
    Public Sub PrintsMoreSlipsThanTheServerTakesConnections()
        Dim Lines As String() = Nothing
        ' The count comes from the server's own setting, so the loop prints more slips than the
        ' server has connections, whatever that setting is.
        For i As Integer = 1 To CInt(Run("SHOW max_connections"))
            Assert.Equal("1", Print(901, 902, 125, Lines))
        Next
    End Sub

    <Fact>
    Public Sub PrintsCancelledTransfersAndTheStoreNameForAnEmptyOrNullBrand()
        Dim Lines As String() = Nothing
        ' Transfer 126 has validity 1 and prints as cancelled, while 127 has validity 0 and prints
        ' plainly.
        Assert.Equal("1", Print(902, 901, 126, Lines))
        Assert.Equal("Hill Top Store", Lines(2).Trim())
        Assert.Contains("Transfer Out-Cancelled", Lines.Select(Function(Line) Line.Trim()))
        Assert.Equal("1", Print(903, 901, 127, Lines))
        Assert.Equal("Lake Side Store", Lines(2).Trim())
        Assert.Contains("Transfer Out", Lines.Select(Function(Line) Line.Trim()))
    End Sub

    <Fact>
    Public Sub ReportsAnUnknownReceivingStoreAsHtml()
        Dim Lines As String() = Nothing
        ' Customer 999 is in no store row, so the error text names the code and the stored
        ' function, and no slip is written.
        Dim Result As String = Print(901, 999, 125, Lines)
        Assert.StartsWith("<div class=""error"">", Result)
        Assert.Contains("999", Result)
        Assert.Contains("ssp_GetStoreDetails4PrintOut", Result)
        Assert.Null(Lines)
    End Sub
End Class
