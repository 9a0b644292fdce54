' Stand-in for the host's transfer-out print library: reads a transfer-out's header and the lines
' of one pack as XML, through the connection it is handed.
Imports System.Data.Common

Namespace Fennoren.Web.Util4TOPackingPrint
    Public Class ToPackingHelper
        ''' <summary>
        ''' The transfer that the keys fDate, gNumber, FSCode and SCode select, as
        ''' &lt;TransferOutCopy&gt;&lt;TransferOut .../&gt;&lt;/TransferOutCopy&gt;. The two
        ''' strings are accepted and not used.
        ''' </summary>
        Public Shared Function GetTransferOutPackingCopyHeader4Print(Con As DbConnection, ht As Hashtable, Text1 As String, Text2 As String) As String
            Return Query(Con, ht,
                "SELECT xmlelement(name ""TransferOutCopy"", (SELECT xmlelement(name ""TransferOut"", xmlattributes(" &
                "h.validity AS ""TransactionValidity"", to_char(h.transfer_date, 'DD/MM/YYYY') AS ""TransferOutDate"", " &
                "(SELECT count(DISTINCT l.pack_no) FROM transfer_out_lines l WHERE l.from_store = h.from_store " &
                "AND l.transfer_date = h.transfer_date AND l.number = h.number) AS ""PackingListCount"")) " &
                "FROM transfer_outs h WHERE h.transfer_date = @fDate AND h.number = @gNumber " &
                "AND h.from_store = @FSCode AND h.to_store = @SCode))::text")
        End Function

        ''' <summary>
        ''' The lines that the keys gDate, gNumber, FSCode, gSeries and PackNo select, as
        ''' &lt;TransferOutDetails&gt; with a &lt;TransferOutDetail .../&gt; for each. The number
        ''' and the two strings are accepted and not used.
        ''' </summary>
        Public Shared Function GetTransferOutPackingCopyDetail4Print(Con As DbConnection, ht As Hashtable, Number As Integer, Text1 As String, Text2 As String) As String
            Return Query(Con, ht,
                "SELECT xmlelement(name ""TransferOutDetails"", xmlagg(xmlelement(name ""TransferOutDetail"", xmlattributes(" &
                "l.ean_code AS ""EANCode"", l.product_code AS ""ProductCode"", l.product_name AS ""ProductName"", " &
                "l.alternate_codes AS ""AlternateProductCodes"", l.purchase_unit AS ""PurchaseUnit"", l.quantity AS ""Quantity"", " &
                "l.unit_description AS ""UnitDescription"", l.mrp AS ""MRP"", l.tax_description AS ""TaxDescription"", " &
                "l.amount AS ""Amount"")) ORDER BY l.line_no))::text " &
                "FROM transfer_out_lines l JOIN transfer_outs h ON h.from_store = l.from_store " &
                "AND h.transfer_date = l.transfer_date AND h.number = l.number " &
                "WHERE h.transfer_date = @gDate AND h.number = @gNumber AND h.from_store = @FSCode " &
                "AND h.series = @gSeries AND l.pack_no = CAST(@PackNo AS integer)")
        End Function

        ' Runs the query on the open connection with every key of ht as a parameter of that name.
        Private Shared Function Query(Con As DbConnection, ht As Hashtable, Sql As String) As String
            Using Cmd As DbCommand = Con.CreateCommand()
                Cmd.CommandText = Sql
                For Each Key As String In ht.Keys
                    Dim Param As DbParameter = Cmd.CreateParameter()
                    Param.ParameterName = Key
                    Param.Value = ht(Key)
                    Cmd.Parameters.Add(Param)
                Next
                Return CStr(Cmd.ExecuteScalar())
            End Using
        End Function
    End Class
End Namespace
