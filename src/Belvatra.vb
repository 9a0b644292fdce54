' Builds a transfer-out packing slip and writes it as an 84-column text file for a printer,
' implementing the packing-format interface. Callers set the properties first, and these only fill
' private fields. CreatePrint then reads those fields and opens a database connection. It fetches
' the header and detail XML through ToPackingHelper, fetches the sending and receiving store
' details through a stored procedure, and writes the slip line by line. It returns "1" when the
' file is written, or an HTML-formatted error message when any step throws, because every failure
' is caught inside the method.
Imports Fennoren.Web.Help
Imports System.Data.Common
Imports System.Xml
Imports System.IO
Imports Fennoren.Web.Util4TOPackingPrint
Imports Fennoren.Shopaid.Interfaces
Public Class Belvatra
    Implements Fennoren.Shopaid.Interfaces.ITOPackingFormat 

    Private Print_StoreCode As Integer
    Private Print_TerminalNumber As Integer
    Private Print_TransactionDate As Date
    Private Print_TransactionNumber As Integer
    Private Print_TransactionSeries As String
    Private Print_CustomerCode As Integer
    Private Print_Type As String
    Private Print_FilePath As String
    Private Print_Mode As String
    Private Print_PackNumber As String
    ''' <summary>
    ''' Success marker returned by CreatePrint; the Catch block overwrites it with the formatted
    ''' error text.
    ''' </summary>
    Private PrintResult As String = "1"
    ''' <summary>
    ''' Used by both ToPackingHelper calls inside CreatePrint and closed in its Finally block.
    ''' </summary>
    Private Con As DbConnection

    ''' <summary>
    ''' Writes the slip file, named from the series and number, and returns PrintResult. No
    ''' exception leaves this method: a failed query, malformed XML, a missing attribute (the
    ''' indexer yields Nothing, so .Value throws) or a file error all end in the Catch block.
    ''' </summary>
    Public Function CreatePrint() As Object Implements Fennoren.Shopaid.Interfaces.ITOPackingFormat.CreatePrint
        Dim HeaderPrint, DetailPrint As String
        Dim CompanyName As String = ""
        Dim storeaddress1, storeaddress2, storeaddress3, PhoneNumber, storeName, TINNumber As String
        Dim CustomerName As String
        Dim CustomerTIN As String
        Dim CustomerAddress, Customeraddress2, customeraddress3 As String
        Dim fs1 As FileStream = Nothing
        Dim sw1 As StreamWriter = Nothing
        Try
            ' Creates the output folder on first use so the FileStream below does not fail on a
            ' missing directory.
            If Directory.Exists(Print_FilePath) = False Then
                Directory.CreateDirectory(Print_FilePath)
            End If

            Con = Helper.GetConnection()
            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If
            Dim PrintWidth As Integer = 84
            Dim Output As String
            Dim xcd As XmlDocument
            Dim xdLine As XmlNodeList
            Dim GrandtotalQty, GrandTotalAmount, TotalMrp As Double
            Dim xd, xdStoreDetails As XmlDocument
            Dim ht As Hashtable
            Dim xnTransferOut As XmlNode
            Dim xnStore As XmlNode
            Dim Result As String

            ' The header query takes the customer code as well as the date, number and store; the
            ' key names are the ones the helper reads, so renaming them breaks the lookup.
            ht = New Hashtable
            ht.Add("fDate", Print_TransactionDate)
            ht.Add("gNumber", Print_TransactionNumber)
            ht.Add("FSCode", Print_StoreCode)
            ht.Add("SCode", Print_CustomerCode)
            HeaderPrint = ToPackingHelper.GetTransferOutPackingCopyHeader4Print(Con, ht, "", "")


            ' A fresh table is needed because the detail query takes a different key set, with
            ' series and pack number in place of the customer code.
            ht = New Hashtable
            ht.Add("gDate", Print_TransactionDate)
            ht.Add("gNumber", Print_TransactionNumber)
            ht.Add("FSCode", Print_StoreCode)
            ht.Add("gSeries", Print_TransactionSeries)
            ht.Add("PackNo", Print_PackNumber)

            DetailPrint = ToPackingHelper.GetTransferOutPackingCopyDetail4Print(Con, ht, 0, "", "")

            ' Any reply without a StoreDetails element is treated as an error message and thrown
            ' with the procedure name appended, so the Catch block returns that text to the
            ' caller.
            Result = Fennoren.Web.Help.Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", CStr(Print_StoreCode))
            If Result.Contains("<StoreDetails>") = True Then
                xdStoreDetails = New XmlDocument
                xdStoreDetails.LoadXml(Result)
                xnStore = xdStoreDetails.DocumentElement.SelectSingleNode("//StoreDetails/Store")
            Else
                Throw New ApplicationException(Result & " - " & "ssp_GetStoreDetails4PrintOut")
            End If
            xnStore = xdStoreDetails.SelectSingleNode("//StoreDetails/Store")
            storeaddress1 = xnStore.Attributes("Address1").Value
            storeaddress2 = xnStore.Attributes("Address2").Value
            storeaddress3 = xnStore.Attributes("Address3").Value
            PhoneNumber = xnStore.Attributes("LandLine").Value
            ' The brand name is used unless it is empty or the literal text "Null"; otherwise the
            ' plain store name heads the slip.
            If xnStore.Attributes("StoreBrandName").Value <> "" And xnStore.Attributes("StoreBrandName").Value <> "Null" Then
                CompanyName = xnStore.Attributes("StoreBrandName").Value
            Else
                CompanyName = xnStore.Attributes("StoreName").Value
            End If
            storeName = xnStore.Attributes("StoreName").Value

            TINNumber = xnStore.Attributes("TINNumber").Value

            ' Customer Address
            Result = Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", CStr(Print_CustomerCode))
            If Result.Contains("<StoreDetails>") = True Then
                xdStoreDetails = New XmlDocument
                xdStoreDetails.LoadXml(Result)
            Else
                Throw New ApplicationException(Result & "-" & "ssp_GetStoreDetails4PrintOut")
            End If
            xnStore = xdStoreDetails.SelectSingleNode("//StoreDetails/Store")
            CustomerAddress = xnStore.Attributes("Address1").Value
            customeraddress2 = xnStore.Attributes("Address2").Value
            customeraddress3 = xnStore.Attributes("Address3").Value
            CustomerName = xnStore.Attributes("StoreName").Value
            CustomerTIN = xnStore.Attributes("TINNumber").Value

            xd = New XmlDocument
            xd.LoadXml(HeaderPrint)

            xcd = New XmlDocument
            xcd.LoadXml(DetailPrint)
            xnTransferOut = xd.DocumentElement.SelectSingleNode("//TransferOutCopy/TransferOut")
            ' Also the file name: series "TO" with number 125 gives TO125.txt, and FileMode.Create
            ' overwrites an earlier slip for the same series and number.
            Output = Print_TransactionSeries & Print_TransactionNumber
            Dim path As String = IO.Path.Combine(Print_FilePath, Output & ".txt")
            fs1 = New FileStream(path, FileMode.Create, FileAccess.Write, FileShare.Write)
            sw1 = New StreamWriter(fs1)
            sw1.WriteLine(Chr(27) & "M")
            sw1.WriteLine()
            ' Centres text in the 84 columns: the pad width is PrintWidth / 2 plus half the text
            ' length, and the Double is rounded when passed to PadLeft. For an 11-character name,
            ' 42 + 5.5 = 47.5 rounds to 48, giving 37 spaces before the name.
            sw1.WriteLine(CompanyName.PadLeft(PrintWidth / 2 + (CompanyName.Length / 2)))

            If storeaddress1 <> "" Then
                sw1.WriteLine(Trim(storeaddress1 & " " & storeaddress2 & " " & storeaddress3).PadLeft((PrintWidth / 2) + (Trim(storeaddress1 & " " & storeaddress2 & " " & storeaddress3).Length / 2)))
            End If
            If PhoneNumber <> "" Then
                sw1.WriteLine(Trim("Phone : " & PhoneNumber).PadLeft(PrintWidth / 2 + (Trim("Phone : " & PhoneNumber).Length / 2)))
            End If

            If TINNumber <> "" Then
                sw1.WriteLine(Trim("TIN Number : " & TINNumber).PadLeft(PrintWidth / 2 + (Trim("TIN Number : " & TINNumber).Length / 2)))
            End If

            ' When the header's validity flag is 1, "-Cancelled" is added after the Type text, so
            ' the slip still prints but is marked.
            If xnTransferOut.Attributes("TransactionValidity").Value = 1 Then
                sw1.WriteLine((Type & "-Cancelled").PadLeft(PrintWidth / 2 + ((Type & "-Cancelled").Length / 2)))
            Else
                sw1.WriteLine(Type.PadLeft(PrintWidth / 2 + (Type.Length / 2)))
            End If

            ' The memo number and date share one line: Write leaves the cursor after the memo
            ' text, and the date follows right-aligned in a 60-character field.
            sw1.Write("Transfer Memo No : " & Output)
            sw1.WriteLine(("Date : " & xnTransferOut.Attributes("TransferOutDate").Value).PadLeft(60))

            sw1.Write("Series           : " & Print_TransactionSeries)
            sw1.WriteLine(("Packing : " & Print_PackNumber & " of " & xnTransferOut.Attributes("PackingListCount").Value).PadLeft(63))

            sw1.WriteLine("From Store       : " & storeName)
            sw1.WriteLine("To Store         : " & CustomerName)
            For i As Integer = 1 To PrintWidth
                sw1.Write("-")
            Next
            sw1.WriteLine("")

            ' The heading widths add up to 84 columns, matching PrintWidth and the dashed rules.
            sw1.Write("EANCode ".PadRight(9))
            sw1.Write("ProdCode ".PadLeft(9))
            sw1.Write("Product Name".PadRight(15))
            sw1.Write("AltCode ".PadRight(8))
            sw1.Write("P.Unit ".PadLeft(6))
            sw1.Write("Qty ".PadLeft(6))
            sw1.Write("Unit ".PadRight(5))
            sw1.Write("MRP ".PadLeft(10))
            sw1.Write("TaxRate ".PadRight(9))
            sw1.WriteLine("Amount".PadLeft(7))
            For i As Integer = 1 To PrintWidth
                sw1.Write("-")
            Next
            sw1.WriteLine("")

            xdLine = xcd.SelectNodes("//TransferOutDetails/TransferOutDetail")
            For Each xn As XmlNode In xdLine
                ' Text columns are cut to their width with Left before padding; numeric columns
                ' are only padded, so a longer value pushes the rest of the row to the right.
                sw1.Write(Left(xn.Attributes("EANCode").Value & " ", 9).PadRight(9))
                sw1.Write((xn.Attributes("ProductCode").Value & " ").PadLeft(9))
                sw1.Write(Left(xn.Attributes("ProductName").Value & " ", 15).PadRight(15))
                sw1.Write(Left(xn.Attributes("AlternateProductCodes").Value & " ", 8).PadRight(8))
                sw1.Write((xn.Attributes("PurchaseUnit").Value & " ").PadLeft(6))
                sw1.Write((xn.Attributes("Quantity").Value & " ").PadLeft(6))
                sw1.Write(Left(xn.Attributes("UnitDescription").Value & " ", 5).PadRight(5))
                sw1.Write((xn.Attributes("MRP").Value & " ").PadLeft(10))
                sw1.Write(Left(xn.Attributes("TaxDescription").Value & " ", 9).PadRight(9))
                sw1.Write((xn.Attributes("Amount").Value & " ").PadLeft(8))
                sw1.WriteLine()

                ' Val reads the leading number of each attribute and gives 0 for non-numeric text,
                ' so a bad value adds nothing instead of throwing. TotalMrp sums quantity times
                ' MRP per line: 3 units at 25.5 add 76.5.
                GrandtotalQty = GrandtotalQty + Val(xn.Attributes("Quantity").Value)
                GrandTotalAmount = GrandTotalAmount + Val(xn.Attributes("Amount").Value)
                TotalMrp = TotalMrp + (Val(xn.Attributes("Quantity").Value) * Val(xn.Attributes("MRP").Value))
            Next
            For i As Integer = 1 To PrintWidth
                sw1.Write("-")
            Next
            sw1.WriteLine("")
            ' The widths 30 + 22 + 32 end the quantity total at column 52 and the amount total at
            ' column 84, the right edge.
            sw1.Write("Total".PadLeft(30))
            sw1.Write(GrandtotalQty.ToString.PadLeft(22))
            sw1.WriteLine(GrandTotalAmount.ToString.PadLeft(32))

            For i As Integer = 1 To PrintWidth
                sw1.Write("-")
            Next
            sw1.WriteLine()
            sw1.WriteLine()
            ' Acknowledgement section for the receiving store; it shows the number without the
            ' series and the current print time, not the transfer date.
            sw1.WriteLine("ACKNOWLEDGEMENT")
            sw1.WriteLine()
            sw1.WriteLine(storeName)
            If storeaddress1 <> "" Then
                sw1.WriteLine(storeaddress1 & " " & storeaddress2 & " " & storeaddress3)
            End If

            sw1.Write("Transfer Memo No   : " & CStr(Print_TransactionNumber))
            sw1.WriteLine(("Date : " & Format(DateTime.Now, "dd/MM/yyyy HH:mm")).PadLeft(60))
            sw1.WriteLine()
            sw1.WriteLine(CustomerName)
            If CustomerAddress <> "" Then
                sw1.WriteLine(CustomerAddress & " " & customeraddress2 & " " & customeraddress3)
            End If
            If CustomerTIN <> "" Then
                sw1.WriteLine("TIN Number : " & CustomerTIN)
            End If
            sw1.WriteLine()
            sw1.WriteLine("MRPValue : " & CStr(TotalMrp))
            sw1.WriteLine()
            sw1.Write("Goods received in good condition")
            sw1.WriteLine("Signature & Seal".PadLeft(52))

            sw1.WriteLine("Remarks :")
            sw1.WriteLine(Chr(27) & Chr(77)) 'code for small font


            For i As Integer = 1 To 10
                sw1.WriteLine("")
            Next
            ' Closing the writer flushes its buffered text to the file; the Finally block closes
            ' both again when a step above fails first.
            sw1.Close()
            fs1.Close()

        Catch ex As Exception
            PrintResult = Helper.FormatErrorMessage(ex, ErrorMsgFormat.HTML)
        Finally
            ' A step that fails above skips the closes in Try: release the slip and the connection here.
            If sw1 IsNot Nothing Then sw1.Close()
            If fs1 IsNot Nothing Then fs1.Close()
            If Con IsNot Nothing Then Con.Close()
        End Try
        Return PrintResult
    End Function

    ''' <summary>
    ''' Output folder for the slip; CreatePrint creates it if it does not exist.
    ''' </summary>
    Public Property FilePath() As String Implements Fennoren.Shopaid.Interfaces.ITOPackingFormat.FilePath
        Get
            Return Print_FilePath
        End Get
        Set(ByVal value As String)
            Print_FilePath = value
        End Set
    End Property

    Public Property Mode() As String Implements Fennoren.Shopaid.Interfaces.ITOPackingFormat.Mode
        Get
            Return Print_Mode
        End Get
        Set(ByVal value As String)
            Print_Mode = value
        End Set
    End Property

    ''' <summary>
    ''' Code of the sending store; passed to both helper queries and to the store-details procedure
    ''' for the letterhead.
    ''' </summary>
    Public Property StoreCode() As Integer Implements Fennoren.Shopaid.Interfaces.ITOPackingFormat.StoreCode
        Get
            Return Print_StoreCode
        End Get
        Set(ByVal value As Integer)
            Print_StoreCode = value
        End Set
    End Property

    Public Property TerminalNumber() As Integer Implements Fennoren.Shopaid.Interfaces.ITOPackingFormat.TerminalNumber
        Get
            Return Print_TerminalNumber
        End Get
        Set(ByVal value As Integer)
            Print_TerminalNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to both helper queries as the transaction date; the printed header date comes from
    ''' the returned XML instead.
    ''' </summary>
    Public Property TransactionDate() As Date Implements Fennoren.Shopaid.Interfaces.ITOPackingFormat.TransactionDate
        Get
            Return Print_TransactionDate
        End Get
        Set(ByVal value As Date)
            Print_TransactionDate = value
        End Set
    End Property

    ''' <summary>
    ''' Combined with the series to form the memo number and the file name, and printed alone in the
    ''' acknowledgement section.
    ''' </summary>
    Public Property TransactionNumber() As Integer Implements Fennoren.Shopaid.Interfaces.ITOPackingFormat.TransactionNumber
        Get
            Return Print_TransactionNumber
        End Get
        Set(ByVal value As Integer)
            Print_TransactionNumber = value
        End Set
    End Property

    Public Property TransactionSeries() As String Implements Fennoren.Shopaid.Interfaces.ITOPackingFormat.TransactionSeries
        Get
            Return Print_TransactionSeries
        End Get
        Set(ByVal value As String)
            Print_TransactionSeries = value
        End Set
    End Property

    ''' <summary>
    ''' Title line of the slip, centred under the store details; CreatePrint reads it through this
    ''' property, not the field.
    ''' </summary>
    Public Property Type() As String Implements Fennoren.Shopaid.Interfaces.ITOPackingFormat.Type
        Get
            Return Print_Type
        End Get
        Set(ByVal value As String)
            Print_Type = value
        End Set
    End Property

    ''' <summary>
    ''' Printed as "Packing : N of M" with the count from the header XML, and also passed to the
    ''' detail query under the PackNo key.
    ''' </summary>
    Public Property PackNumber() As String Implements Fennoren.Shopaid.Interfaces.ITOPackingFormat.PackNumber
        Get
            Return Print_PackNumber
        End Get
        Set(ByVal value As String)
            Print_PackNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Code of the receiving store; passed to the header query and to the store-details procedure
    ''' for the "To Store" and acknowledgement blocks.
    ''' </summary>
    Public Property CustomerCode() As Integer Implements Fennoren.Shopaid.Interfaces.ITOPackingFormat.CustomerCode
        Get
            Return Print_CustomerCode
        End Get
        Set(ByVal value As Integer)
            Print_CustomerCode = value
        End Set
    End Property
End Class
