' Records an electronic copy of each printed receipt in MySQL, sending every statement through
' CDBUtil.sqlExecute on a connection the caller supplies. The rows it writes are the printed
' lines, the fonts used by each print, the time of each print, one summary row per transaction and
' one summary row per full-tax invoice. Receipt rows are keyed by TransactionID and ComputerID,
' and line and font rows also by PrintReceiptType and PrintNo. The StringFor... helpers build
' value tuples that a caller can join and pass to the ...InGroup methods as one multi-row insert.
' Apart from the print-time save, deleting and inserting are separate calls, so the caller must
' delete before re-saving, and the Update... methods later change counters and flags on the
' summary rows.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSTypeClass.Transaction
Imports POSTypeClass

''' <summary>
''' All members are Shared and the class keeps no state, so statements on the same objCnn run in
''' exactly the order the caller invokes these methods.
''' </summary>
Public Class POSEJournalSQL

    ''' <summary>
    ''' Clears every printed line of one transaction on one computer, whatever its print type or
    ''' print number.
    ''' </summary>
    Public Shared Function DeleteReceiptInEReceiptDetail(ByVal dbUtil As CDBUtil, _
                                                         ByVal objCnn As MySqlConnection, _
                                                         ByVal transID As Integer, _
                                                         ByVal transComID As Integer) As Integer

        ' Passing -1 for both filters makes the full overload add neither the PrintReceiptType nor
        ' the PrintNo condition.
        Return DeleteReceiptInEReceiptDetail(dbUtil, objCnn, transID, transComID, -1, -1)

    End Function

    ''' <summary>
    ''' A negative printReceiptType or printNo switches that filter off, while zero is a real value
    ''' to match. For example, ComputerID 5, TransactionID 100, printReceiptType 2 and printNo -1
    ''' yield "Delete From EPrintReceiptDetail Where ComputerID = 5 AND TransactionID = 100 AND
    ''' PrintReceiptType = 2", which removes every print number of type 2 for that receipt.
    ''' </summary>
    Public Shared Function DeleteReceiptInEReceiptDetail(ByVal dbUtil As CDBUtil, _
                                                         ByVal objCnn As MySqlConnection, _
                                                         ByVal transID As Integer, _
                                                         ByVal transComID As Integer, _
                                                         ByVal printReceiptType As Integer, _
                                                         ByVal printNo As Integer) As Integer

        Dim Ret As Integer

        ' ComputerID and TransactionID are always in the condition, so a single call can only
        ' remove rows belonging to one transaction.
        Dim sql As String = "Delete From EPrintReceiptDetail Where ComputerID = " & transComID & _
                            " AND TransactionID = " & transID
        ' The print type condition is appended only for values of zero or more, narrowing the
        ' delete to one kind of receipt print.
        If (printReceiptType >= 0) Then
            sql = sql & " AND PrintReceiptType = " & printReceiptType
        End If
        ' The print number condition narrows further, for example to a single reprint, and is
        ' independent of the type filter.
        If (printNo >= 0) Then
            sql = sql & " AND PrintNo = " & printNo
        End If
        ' Both filters can be combined, so type 1 with print number 0 removes just that one
        ' print's lines.
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret
    End Function

    ''' <summary>
    ''' Inserts many printed lines in one statement. groupOfDetail is appended straight after
    ''' VALUES, so it must already hold one or more parenthesised tuples separated by commas, such
    ''' as "(...), (...)".
    ''' </summary>
    Public Shared Function SaveReceiptInEReceiptDetailInGroup(ByVal dbUtil As CDBUtil, _
                                                              ByVal objCnn As MySqlConnection, _
                                                                ByVal groupOfDetail As String) As Integer

        Dim Ret As Integer
        Dim sql As String

        ' Each tuple must give 15 values in this column order, which is exactly what
        ' StringForSaveReceiptInEReceiptDetail produces; a tuple from the font helper would not
        ' fit here.
        sql = "Insert INTO EPrintReceiptDetail(TransactionID, ComputerID, PrintReceiptType, PrintNo, " & _
              "LineOrder, LeftText, CenterText, RightText, NameText, LineType, " & _
              "IsUnderLine, FontType, StartPosition, EndPosition, NoNewLineAfterPrint) VALUES" + groupOfDetail

        ' The whole batch goes to the server as one statement, so the caller decides how many
        ' lines to join before calling.
        dbUtil.sqlExecute(sql, objCnn)
        Return Ret
    End Function

    ''' <summary>
    ''' Short form for lines with no explicit positions: StartPosition, EndPosition and
    ''' NoNewLineAfterPrint are all written as 0.
    ''' </summary>
    Public Shared Function StringForSaveReceiptInEReceiptDetail(ByVal transID As Integer, _
                                                ByVal transComID As Integer, _
                                                ByVal printReceiptType As Integer, _
                                                ByVal printNo As Integer, _
                                                ByVal lineOrder As Integer,
                                                ByVal leftText As String, _
                                                ByVal centerText As String, _
                                                ByVal rightText As String, _
                                                ByVal nameText As String, _
                                                ByVal lineType As Integer, _
                                                ByVal isUnderLine As Integer, _
                                                ByVal fontType As Integer) As String

        Return StringForSaveReceiptInEReceiptDetail(transID, _
                                                transComID, _
                                                printReceiptType, _
                                                printNo, _
                                                lineOrder, _
                                                leftText, _
                                                centerText, _
                                                rightText, _
                                                nameText, _
                                                lineType, _
                                                isUnderLine, _
                                                fontType, _
                                                0, _
                                                0, _
                                                0)

    End Function

    ''' <summary>
    ''' Builds one value tuple for EPrintReceiptDetail without touching the database. Callers join
    ''' several of these for SaveReceiptInEReceiptDetailInGroup, and the single-row save reuses it
    ''' too.
    ''' </summary>
    Public Shared Function StringForSaveReceiptInEReceiptDetail(ByVal transID As Integer, _
                                                ByVal transComID As Integer, _
                                                ByVal printReceiptType As Integer, _
                                                ByVal printNo As Integer, _
                                                ByVal lineOrder As Integer, _
                                                ByVal leftText As String, _
                                                ByVal centerText As String, _
                                                ByVal rightText As String, _
                                                ByVal nameText As String, _
                                                ByVal lineType As Integer, _
                                                ByVal isUnderLine As Integer, _
                                                ByVal fontType As Integer, _
                                                ByVal startPos As Integer, _
                                                ByVal endPos As Integer, _
                                                ByVal noNewLineAfterPrint As Integer) As String

        ' Integers are concatenated bare and the four text fields are passed through
        ' ReplaceSuitableStringForSQL and then wrapped in single quotes. For example, transID 100,
        ' computer 5, type 1, print 0, lineOrder 3, lineType 0, underline 0, font 1 with default
        ' positions gives a tuple that starts "(100, 5, 1, 0, 3, '" and ends "', 0, 0, 1, 0, 0,
        ' 0)". The value order must stay in step with the column lists of both insert statements.
        Dim str As String = "(" & transID & ", " & _
                            transComID & ", " & _
                            printReceiptType & ", " & _
                            printNo & ", " & _
                            lineOrder & ", '" & _
                            pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(leftText) & "', '" & _
                            pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(centerText) & "', '" & _
                            pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(rightText) & "', '" & _
                            pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(nameText) & "', " & _
                            lineType & ", " & _
                            isUnderLine & ", " & _
                            fontType & ", " & _
                            startPos & ", " & _
                            endPos & ", " & _
                            noNewLineAfterPrint & ")"

        ' Only the tuple is returned; the caller adds the commas between tuples and the INSERT
        ' text.
        Return str

    End Function

    ''' <summary>
    ''' Single-line save with zero for the three position columns, delegating to the full overload.
    ''' </summary>
    Public Shared Function SaveReceiptInEReceiptDetail(ByVal dbUtil As CDBUtil, _
                                                ByVal objCnn As MySqlConnection, _
                                                ByVal transID As Integer, _
                                                ByVal transComID As Integer, _
                                                ByVal printReceiptType As Integer, _
                                                 ByVal printNo As Integer, _
                                                ByVal lineOrder As Integer,
                                                ByVal leftText As String, _
                                                ByVal centerText As String, _
                                                ByVal rightText As String, _
                                                ByVal nameText As String, _
                                                ByVal lineType As Integer, _
                                                ByVal isUnderLine As Integer, _
                                                ByVal fontType As Integer) As Integer

        Return SaveReceiptInEReceiptDetail(dbUtil, _
                                           objCnn, _
                                           transID, _
                                           transComID, _
                                           printReceiptType, _
                                           printNo, _
                                           lineOrder, _
                                           leftText, _
                                           centerText, _
                                           rightText, _
                                           nameText, _
                                           lineType, _
                                           isUnderLine, _
                                           fontType, _
                                           0, _
                                           0, _
                                           0)

    End Function

    ''' <summary>
    ''' Inserts one printed line by reusing the tuple builder, so single and batched saves produce
    ''' identical rows.
    ''' </summary>
    Public Shared Function SaveReceiptInEReceiptDetail(ByVal dbUtil As CDBUtil, _
                                                ByVal objCnn As MySqlConnection, _
                                                ByVal transID As Integer, _
                                                ByVal transComID As Integer, _
                                                ByVal printReceiptType As Integer, _
                                                 ByVal printNo As Integer, _
                                                ByVal lineOrder As Integer, _
                                                ByVal leftText As String, _
                                                ByVal centerText As String, _
                                                ByVal rightText As String, _
                                                ByVal nameText As String, _
                                                ByVal lineType As Integer, _
                                                ByVal isUnderLine As Integer, _
                                                ByVal fontType As Integer, _
                                                ByVal startPos As Integer, _
                                                ByVal endPos As Integer, _
                                                ByVal noNewLineAfterPrint As Integer) As Integer

        Dim Ret As Integer
        Dim sql As String

        ' Same 15 columns in the same order as the batched insert; only the spacing of the text
        ' differs.
        sql = "Insert INTO EPrintReceiptDetail(TransactionID, ComputerID, PrintReceiptType, PrintNo, " & _
              "LineOrder, LeftText,  CenterText, RightText, NameText, LineType, " & _
              "IsUnderLine, FontType, StartPosition, EndPosition, " & _
              "NoNewLineAfterPrint) VALUES" + _
              StringForSaveReceiptInEReceiptDetail(transID, _
                                                   transComID, _
                                                   printReceiptType, _
                                                   printNo, _
                                                   lineOrder, _
                                                   leftText, _
                                                   centerText, _
                                                   rightText, _
                                                   nameText, _
                                                   lineType, _
                                                   isUnderLine, _
                                                   fontType, _
                                                   startPos, _
                                                   endPos, _
                                                   noNewLineAfterPrint)

        ' No earlier rows are removed here, so saving the same key again adds another line row
        ' unless the caller first runs DeleteReceiptInEReceiptDetail.
        dbUtil.sqlExecute(sql, objCnn)
        Return Ret
    End Function


    ''' <summary>
    ''' Clears every font row of one transaction on one computer by passing -1 for both optional
    ''' filters.
    ''' </summary>
    Public Shared Function DeleteReceiptInEReceiptFontType(ByVal dbUtil As CDBUtil, _
                                                           ByVal objCnn As MySqlConnection, _
                                                           ByVal transID As Integer, _
                                                           ByVal transComID As Integer) As Integer

        ' -1 disables the PrintReceiptType and PrintNo conditions in the overload below.
        Return DeleteReceiptInEReceiptFontType(dbUtil, _
                                               objCnn, _
                                               transID, _
                                               transComID, _
                                               -1, _
                                               -1)

    End Function

    ''' <summary>
    ''' Same filter rules as the line-detail delete, applied to the font table: negative means "any"
    ''' and zero or more is matched exactly.
    ''' </summary>
    Public Shared Function DeleteReceiptInEReceiptFontType(ByVal dbUtil As CDBUtil, _
                                                           ByVal objCnn As MySqlConnection, _
                                                           ByVal transID As Integer, _
                                                           ByVal transComID As Integer, _
                                                           ByVal printReceiptType As Integer, _
                                                           ByVal printNo As Integer) As Integer

        Dim Ret As Integer

        ' The computer and transaction conditions are always present, so the delete never reaches
        ' other transactions.
        Dim sql As String = "Delete From EPrintReceiptDetailFontType Where ComputerID = " & transComID & _
                            " AND TransactionID = " & transID

        ' Narrows the delete to one print type when printReceiptType is zero or more.
        If (printReceiptType >= 0) Then
            sql = sql & " AND PrintReceiptType = " & printReceiptType
        End If
        ' Narrows the delete to one print number when printNo is zero or more.
        If (printNo >= 0) Then
            sql = sql & " AND PrintNo = " & printNo
        End If

        ' The font and line tables are cleared by separate calls, so re-saving a print generally
        ' needs both deletes first.
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret
    End Function

    ''' <summary>
    ''' Batched font insert: groupOfDetail must be comma-joined six-value tuples from
    ''' StringForSaveReceiptInEReceiptFontType, appended directly after VALUES.
    ''' </summary>
    Public Shared Function SaveReceiptInEReceiptFontTypeInGroup(ByVal dbUtil As CDBUtil, _
                                                                ByVal objCnn As MySqlConnection, _
                                                                ByVal groupOfDetail As String) As Integer

        Dim Ret As Integer
        Dim sql As String

        ' The column order here has to match the tuple builder: four key values, FontType, then
        ' FontName.
        sql = "Insert INTO EPrintReceiptDetailFontType(TransactionID, ComputerID, PrintReceiptType, PrintNo, " & _
              "FontType, FontName) VALUES" + groupOfDetail

        ' All font rows in the batch are written in this one statement.
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret

    End Function

    ''' <summary>
    ''' Builds one font tuple. Only fontName is quoted, after passing through
    ''' ReplaceSuitableStringForSQL. For example, transID 100, computer 5, type 1, print 0 and font
    ''' 2 give a tuple that starts "(100, 5, 1, 0, 2, '".
    ''' </summary>
    Public Shared Function StringForSaveReceiptInEReceiptFontType(ByVal transID As Integer, _
                                                ByVal transComID As Integer, _
                                                ByVal printReceiptType As Integer, _
                                                ByVal printNo As Integer, _
                                                ByVal fontType As Integer, _
                                                ByVal fontName As String) As String

        Dim str As String = "(" & transID & ", " & _
                            transComID & ", " & _
                            printReceiptType & ", " & _
                            printNo & ", " & _
                            fontType & ", '" & _
                            pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(fontName) & "')"

        ' Returned for joining; no database work is done here.
        Return str

    End Function


    ''' <summary>
    ''' Inserts a single font row with the same tuple the batch path uses; it does not delete an
    ''' existing row with the same key first.
    ''' </summary>
    Public Shared Function SaveReceiptInEReceiptFontType(ByVal dbUtil As CDBUtil, _
                                        ByVal objCnn As MySqlConnection, _
                                        ByVal transID As Integer, _
                                        ByVal transComID As Integer, _
                                        ByVal printReceiptType As Integer, _
                                        ByVal printNo As Integer, _
                                        ByVal fontType As Integer, _
                                        ByVal fontName As String) As Integer

        Dim Ret As Integer
        Dim sql As String

        sql = "Insert INTO EPrintReceiptDetailFontType(TransactionID, ComputerID, PrintReceiptType, PrintNo, " & _
              "FontType, FontName) VALUES" + _
              StringForSaveReceiptInEReceiptFontType(transID, _
                                                     transComID, _
                                                     printReceiptType, _
                                                     printNo, _
                                                     fontType, _
                                                     fontName)

        ' One font row per call; callers with many fonts can use the batched method instead.
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret
    End Function

    ''' <summary>
    ''' Keeps at most one print-time row per transaction, computer, print type and print number,
    ''' because it deletes any row with that key before inserting. Re-saving the same print
    ''' therefore replaces its time instead of adding another row.
    ''' </summary>
    Public Shared Function SaveReceiptInEReceiptPrintTime(ByVal dbUtil As CDBUtil, _
                                                          ByVal objCnn As MySqlConnection, _
                                                          ByVal transID As Integer, _
                                                          ByVal transComID As Integer, _
                                                          ByVal shopID As Integer, _
                                                          ByVal printReceiptType As Integer, _
                                                          ByVal printNo As Integer, _
                                                          ByVal printDateTime As String) As Integer

        Dim Ret As Integer
        Dim sql As String

        ' ShopID is not part of the delete condition, so an older row for the same key is replaced
        ' even if it carries a different shop.
        sql = "Delete From EPrintReceiptDetailPrintTime Where TransactionID = " & transID & _
              " AND ComputerID = " & transComID & _
              " AND  PrintReceiptType = " & printReceiptType & _
              " AND PrintNo = " & printNo

        ' The delete must run before the insert; in the reverse order the new row would be deleted
        ' immediately.
        dbUtil.sqlExecute(sql, objCnn)


        ' printDateTime is appended without quotes, so the caller must pass a complete SQL value
        ' such as an already-quoted literal or a date expression.
        sql = "Insert INTO EPrintReceiptDetailPrintTime(TransactionID, ComputerID, PrintReceiptType, " & _
              "PrintNo, ShopID, PrintDateTime) VALUES(" & _
              transID & ", " & transComID & ", " & printReceiptType & ", " & _
                    printNo & ", " & _
                    shopID & ", " & _
                    printDateTime & ")"

        ' The two statements are sent separately on objCnn, and nothing here groups them into one
        ' unit.
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret
    End Function


    ''' <summary>
    ''' Removes the single summary row of a transaction; the summary table has no print type or
    ''' print number, so only the two key columns are matched.
    ''' </summary>
    Public Shared Function DeleteReceiptInEReceiptTransactionDetail(ByVal dbUtil As CDBUtil, _
                                                                    ByVal objCnn As MySqlConnection, _
                                                                    ByVal transID As Integer, _
                                                                    ByVal transComID As Integer) As Integer

        Dim Ret As Integer

        ' Needed before SaveReceiptInEReceiptTransactionDetail when a summary is rewritten,
        ' because that method only inserts.
        Dim sql As String = "Delete From EPrintReceiptTransactionDetail Where ComputerID = " & transComID & _
                            " AND TransactionID = " & transID
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret
    End Function

    ''' <summary>
    ''' Writes the one-row summary of a receipt. The parameters list paidTime before saleDate, but
    ''' the values follow the column order, SaleDate then PaidTime, so the two are placed
    ''' accordingly.
    ''' </summary>
    Public Shared Function SaveReceiptInEReceiptTransactionDetail(ByVal dbUtil As CDBUtil, _
                                                                  ByVal objCnn As MySqlConnection, _
                                                                  ByVal transID As Integer, _
                                                                  ByVal transComID As Integer, _
                                                                  ByVal shopID As Integer, _
                                                                  ByVal paidTime As String, _
                                                                  ByVal saleDate As String, _
                                                                  ByVal receiptNo As String, _
                                                                  ByVal totalItem As Integer, _
                                                                  ByVal totalPrice As Decimal, _
                                                                  ByVal totalDiscount As Decimal, _
                                                                  ByVal transVAT As Decimal, _
                                                                  ByVal transExcludeVAT As Decimal, _
                                                                  ByVal serviceCharge As Decimal, _
                                                                  ByVal serviceChargeVAT As Decimal, _
                                                                  ByVal grandTotalPrice As Decimal, _
                                                                  ByVal receiptDocType As Integer, _
                                                                  ByVal updateDate As String) As Integer

        Dim Ret As Integer
        Dim sql As String
        ' Amounts are written with the invariant culture, so the decimal point stays a point.
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        '(TransactionID, ComputerID, ShopID, SaleDate, PaidTime, ReceiptNumber, TotalItem, 
        ' TotalPrice, TotalDiscount, TransactionVAT, 
        ' TransactionExcludeVAT, ServiceCharge, ServiceChargeVAT, GrandTotalPrice, NoOfReprintBill, IsVoidReceipt,
        ' HasFullTaxInvoice, ReceiptDocType, UpdateDate )

        sql = "Insert INTO EPrintReceiptTransactionDetail(TransactionID, ComputerID, ShopID, SaleDate, PaidTime, " & _
              "ReceiptNumber, TotalItem, TotalPrice, TotalDiscount, TransactionVAT, " & _
              "TransactionExcludeVAT, ServiceCharge, ServiceChargeVAT, GrandTotalPrice, NoOfReprintBill, IsVoidReceipt, " & _
              "HasFullTaxInvoice, ReceiptDocType, UpdateDate ) VALUES(" & _
              transID & ", " & _
              transComID & ", " & _
              shopID & ", " & _
              saleDate & ", " & _
              paidTime & ", " & _
              "'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(receiptNo) & "', " & _
              totalItem & ", " & _
              totalPrice.ToString(ci) & ", " & _
              totalDiscount.ToString(ci) & ", " & _
              transVAT.ToString(ci) & ", " & _
              transExcludeVAT.ToString(ci) & ", " & _
              serviceCharge.ToString(ci) & ", " & _
              serviceChargeVAT.ToString(ci) & ", " & _
              grandTotalPrice.ToString(ci) & ", " & _
              "0, " & _
              "0, " & _
              "0, " & _
              receiptDocType & ", " & _
              updateDate & ")"

        ' NoOfReprintBill, IsVoidReceipt and HasFullTaxInvoice always start at 0 and are changed
        ' later by the Update... methods. HasRedeemReceipt is not set here. saleDate, paidTime and
        ' updateDate go in unquoted, and receiptNo is the only value quoted, so the three dates
        ' must arrive as complete SQL values.
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret
    End Function


    ''' <summary>
    ''' Deletes a full-tax invoice summary by its own key, FullTaxInvoiceID plus
    ''' FullTaxInvoiceComputerID, which is separate from the receipt's TransactionID key.
    ''' </summary>
    Public Shared Function DeleteFullTaxInEReceiptFullTaxDetail(ByVal dbUtil As CDBUtil, _
                                                                ByVal objCnn As MySqlConnection, _
                                                                ByVal fullTaxID As Integer, _
                                                                ByVal fullTaxComputerID As Integer) As Integer

        Dim Ret As Integer

        ' The summary delete is needed before re-saving an invoice, because the insert method does
        ' not remove an older row.
        Dim sql As String = "Delete From EPrintFullTaxInvoiceDetail Where FullTaxInvoiceComputerID = " & fullTaxComputerID & _
                            " AND FullTaxInvoiceID = " & fullTaxID
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret
    End Function

    ''' <summary>
    ''' Inserts the summary of a full-tax invoice with the reprint counter at 0; its status comes
    ''' from the caller and can later be changed with UpdateFullTaxStatusInEReceiptFullTaxDetail.
    ''' </summary>
    Public Shared Function SaveReceiptInEReceiptFullTaxDetail(ByVal dbUtil As CDBUtil, _
                                                              ByVal objCnn As MySqlConnection, _
                                                              ByVal fullTaxID As Integer, _
                                                              ByVal fullTaxComputerID As Integer, _
                                                              ByVal shopID As Integer, _
                                                              ByVal invoiceDate As String, _
                                                              ByVal fullTaxReceiptNo As String, _
                                                              ByVal totalSalePrice As Decimal, _
                                                              ByVal totalDiscount As Decimal, _
                                                              ByVal transVAT As Decimal, _
                                                              ByVal transExcludeVAT As Decimal, _
                                                              ByVal serviceCharge As Decimal, _
                                                              ByVal serviceChargeVAT As Decimal, _
                                                              ByVal paymentAmount As Decimal, _
                                                              ByVal paymentVAT As Decimal, _
                                                              ByVal fullTaxStatus As Integer, _
                                                              ByVal updateDate As String) As Integer

        Dim Ret As Integer
        Dim sql As String

        ' The receipt number is the only quoted value. Every other value is numeric or a
        ' ready-made SQL expression; amounts are written with the invariant culture.
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        ' The 16 columns and 16 values line up one to one, with the literal 0 placed at
        ' NoOfReprintBill; adding a column means adding a value at the same position.
        sql = "Insert INTO EPrintFullTaxInvoiceDetail(FullTaxInvoiceID, FullTaxInvoiceComputerID, ShopID, InvoiceDate, FullTaxInvoiceReceiptNumber, TotalSalePrice, " & _
              "TotalDiscount, TransactionVAT, TransactionExcludeVAT, ServiceCharge, ServiceChargeVAT, PaymentAmount, PaymentVAT, " & _
              "NoOfReprintBill, FullTaxStatus, UpdateDate) VALUES(" & _
              fullTaxID & ", " & _
              fullTaxComputerID & ", " & _
              shopID & ", " & _
              invoiceDate & ", " & _
              "'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(fullTaxReceiptNo) & "', " & _
              totalSalePrice.ToString(ci) & ", " & _
              totalDiscount.ToString(ci) & ", " & _
              transVAT.ToString(ci) & ", " & _
              transExcludeVAT.ToString(ci) & ", " & _
              serviceCharge.ToString(ci) & ", " & _
              serviceChargeVAT.ToString(ci) & ", " & _
              paymentAmount.ToString(ci) & ", " & _
              paymentVAT.ToString(ci) & ", " & _
              "0, " & _
              fullTaxStatus & ", " & _
              updateDate & ")"

        ' One insert per call, so calling again with the same key adds another row unless the
        ' matching delete is run first.
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret
    End Function

    ''' <summary>
    ''' Writes the reprint count as given and does not increment it, so the caller supplies the new
    ''' total. After a second reprint, for example, it passes 2.
    ''' </summary>
    Public Shared Function UpdateNoOfReprintBillInEReceiptTransactionDetail(ByVal dbUtil As CDBUtil, _
                                                                            ByVal objCnn As MySqlConnection, _
                                                                            ByVal transID As Integer, _
                                                                            ByVal transComID As Integer, _
                                                                            ByVal noOfReprint As Integer, _
                                                                            ByVal updateDate As String) As Integer

        Dim Ret As Integer

        ' updateDate is spliced unquoted like the other dates, and the WHERE clause on both key
        ' columns limits the update to one receipt; if no summary row exists yet, nothing changes.
        Dim sql As String = "Update EPrintReceiptTransactionDetail Set NoOfReprintBill = " & noOfReprint & _
                            ", UpdateDate = " & updateDate & _
                            " Where TransactionID = " & transID & " AND ComputerID = " & transComID

        ' Run this only after SaveReceiptInEReceiptTransactionDetail has created the row, or the
        ' count is lost.
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret
    End Function

    ''' <summary>
    ''' Sets the void flag on the receipt summary that was inserted with 0, using whatever value the
    ''' caller passes.
    ''' </summary>
    Public Shared Function UpdateVoidReceiptInEReceiptTransactionDetail(ByVal dbUtil As CDBUtil, _
                                                        ByVal objCnn As MySqlConnection, _
                                                        ByVal transID As Integer, _
                                                        ByVal transComID As Integer, _
                                                        ByVal isVoidReceipt As Integer, _
                                                        ByVal updateDate As String) As Integer

        Dim Ret As Integer

        ' Only the flag and UpdateDate change; the totals saved at insert time stay as they were.
        Dim sql As String = "Update EPrintReceiptTransactionDetail Set IsVoidReceipt = " & isVoidReceipt & _
                            ", UpdateDate = " & updateDate & _
                            " Where TransactionID = " & transID & " AND ComputerID = " & transComID

        ' If the summary row has not been saved yet, this update affects no row.
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret
    End Function

    ''' <summary>
    ''' Records whether a full-tax invoice was issued for the receipt, overwriting the 0 written by
    ''' the insert.
    ''' </summary>
    Public Shared Function UpdateHasFullTaxInEReceiptTransactionDetail(ByVal dbUtil As CDBUtil, _
                                                    ByVal objCnn As MySqlConnection, _
                                                    ByVal transID As Integer, _
                                                    ByVal transComID As Integer, _
                                                    ByVal hasFullTax As Integer, _
                                                    ByVal updateDate As String) As Integer

        Dim Ret As Integer

        ' The invoice itself lives in EPrintFullTaxInvoiceDetail; this only flags the receipt
        ' summary row.
        Dim sql As String = "Update EPrintReceiptTransactionDetail Set HasFullTaxInvoice = " & hasFullTax & _
                            ", UpdateDate = " & updateDate & _
                            " Where TransactionID = " & transID & " AND ComputerID = " & transComID

        ' Matching is by TransactionID and ComputerID alone, as in the other receipt-summary
        ' updates.
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret
    End Function


    ''' <summary>
    ''' Changes the status of an existing invoice summary, keyed by invoice ID and invoice computer
    ''' ID, and stamps UpdateDate.
    ''' </summary>
    Public Shared Function UpdateFullTaxStatusInEReceiptFullTaxDetail(ByVal dbUtil As CDBUtil, _
                                                    ByVal objCnn As MySqlConnection, _
                                                    ByVal fullTaxID As Integer, _
                                                    ByVal fullTaxComputerID As Integer, _
                                                    ByVal fullTaxStatus As Integer, _
                                                    ByVal updateDate As String) As Integer

        Dim Ret As Integer

        ' The status value is written exactly as passed, without any check against the current
        ' status.
        Dim sql As String = "Update EPrintFullTaxInvoiceDetail Set FullTaxStatus = " & fullTaxStatus & _
                            ", UpdateDate = " & updateDate & _
                            " Where FullTaxInvoiceID = " & fullTaxID & " AND FullTaxInvoiceComputerID = " & fullTaxComputerID

        ' No row is affected when the invoice has not been saved.
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret
    End Function

    ''' <summary>
    ''' Sets the invoice reprint count to the given total, like the receipt-summary version, so the
    ''' caller computes the new number.
    ''' </summary>
    Public Shared Function UpdateNoOfReprintBillInEReceiptFullTaxDetail(ByVal dbUtil As CDBUtil, _
                                                            ByVal objCnn As MySqlConnection, _
                                                            ByVal fullTaxID As Integer, _
                                                            ByVal fullTaxComputerID As Integer, _
                                                            ByVal noReprint As Integer, _
                                                            ByVal updateDate As String) As Integer

        Dim Ret As Integer

        ' The column is written NoOfRePrintBill here and NoOfReprintBill in the insert; MySQL
        ' column names are not case-sensitive, so both refer to the same column.
        Dim sql As String = "Update EPrintFullTaxInvoiceDetail Set NoOfRePrintBill = " & noReprint & _
                            ", UpdateDate = " & updateDate & _
                            " Where FullTaxInvoiceID = " & fullTaxID & " AND FullTaxInvoiceComputerID = " & fullTaxComputerID

        ' Only the counter and UpdateDate change, and only for the matching invoice.
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret

    End Function

    ''' <summary>
    ''' The only method here that writes HasRedeemReceipt, which the summary insert leaves out.
    ''' </summary>
    Public Shared Function UpdateHasPTTRedeemReceiptInEReceiptTransactionDetail(ByVal dbUtil As CDBUtil, _
                                                    ByVal objCnn As MySqlConnection, _
                                                    ByVal transID As Integer, _
                                                    ByVal transComID As Integer, _
                                                    ByVal hasRedeemReceipt As Integer, _
                                                    ByVal updateDate As String) As Integer

        Dim Ret As Integer

        ' The value and updateDate are spliced in like the other updates, with updateDate
        ' unquoted.
        Dim sql As String = "Update EPrintReceiptTransactionDetail Set HasRedeemReceipt = " & hasRedeemReceipt & _
                            ", UpdateDate = " & updateDate & _
                            " Where TransactionID = " & transID & " AND ComputerID = " & transComID

        ' The row must already exist from SaveReceiptInEReceiptTransactionDetail for this update
        ' to have any effect.
        dbUtil.sqlExecute(sql, objCnn)

        Return Ret
    End Function

End Class
