Imports TELRETOR

Public Class SalesTests

    ''' <summary>An invoice of Jo's for two consultations at 50.00 less 5.00 each, with 4.50 GST each.</summary>
    Friend Shared Sub AddInvoice(key As Guid, glid As Integer, dated As Date, Optional status As Integer = 1)
        ' The positional values put Jo's client key, G(10), and the status into the ledger row.
        ' The 7 matches the user with key 7 that World inserts, and the first test expects Ann
        ' Smith (EMP7) as the invoice's salesperson.
        World.Exec("INSERT INTO GeneralLedger VALUES (@0, @1, 2, @2, @3, 99, 99, @4, 7, NULL, '', NULL)", key, glid, dated, World.G(10), status)
        ' The line is for 2 CONSULT at 50 with 5 off each and 4.5 GST each, so its GST is 2 × 4.5
        ' = 9. The item key G(40) is the CONSULT item that World inserts.
        World.Exec("INSERT INTO InvoicesItems VALUES (@0, @1, @2, 'CONSULT', 'Consultation', 2, 50, 5, 4.5, 9, 0)", Guid.NewGuid(), key, World.G(40))
    End Sub

    ''' <summary>
    ''' Reads the item sales for 1 June to 31 December 2026 and exports their DefaultView over the
    ''' same range. Each test asserts that the returned string is empty.
    ''' </summary>
    Private Shared Function Export() As String
        Return MYOBAPI.ExportItemSales(MYOBAPI.GetItemSales(#2026-6-1#, #2026-12-31#).DefaultView, #2026-6-1#, #2026-12-31#)
    End Function

    <Fact>
    Public Sub ExportItemSalesSendsTheInvoiceWithItsCustomerItemAndSalesperson()
        Using world As New World
            ' The invoice is dated 1 December 2026, after the Practice file's lock date of 1
            ' August 2026, so it is sent.
            AddInvoice(World.G(100), 101, #2026-12-01 10:00#)
            Assert.True(world.Connect())
            Assert.Equal("", Export())

            Dim invoice = world.Records("Sale/Invoice/Item").Single()
            ' The subtotal is 2 × (50 − 5) = 90 and the tax is 2 × 4.5 = 9, so the total is 99.
            ' The amounts go as tax-exclusive.
            Assert.Equal({"I-101", "False", "90", "9", "99"}, {invoice("Number"), invoice("IsTaxInclusive"), invoice("Subtotal"), invoice("TotalTax"), invoice("TotalAmount")}.Select(Function(v) v.ToString()))
            Dim line = invoice("Lines").Single()
            ' The discount goes as a percentage, 5 of 50 = 10, and the line total is the 90 after
            ' the discount.
            Assert.Equal({"CONSULT", "2", "50", "10", "90", "GST"}, {line("Item")("Number"), line("ShipQuantity"), line("UnitPrice"), line("DiscountPercent"), line("Total"), line("TaxCode")("Code")}.Select(Function(v) v.ToString()))
            Assert.Equal("C001", world.Records("Contact/Customer").Single()("DisplayID").ToString())
            Assert.Equal("CONSULT", world.Records("Inventory/Item").Single()("Number").ToString())
            Dim employee = world.Records("Contact/Employee").Single()
            Assert.Equal({"EMP7", "Smith", "Ann"}, {employee("DisplayID"), employee("LastName"), employee("FirstName")}.Select(Function(v) v.ToString()))
            Assert.Equal(employee("UID").ToString(), invoice("Salesperson")("UID").ToString())
            ' The company file holds Cash and Cheque payment details, and the employee must point
            ' at the Cheque one.
            Dim cheque = world.Records("Contact/EmployeePaymentDetails").Single(Function(d) d("PaymentMethod").ToString() = "Cheque")
            Assert.Equal(cheque("UID").ToString(), employee("EmployeePaymentDetails")("UID").ToString())
            ' The UID and RowID written back to the local rows let a later export find the invoice
            ' and its line again, as the next test relies on.
            Assert.Equal(invoice("UID").ToString(), World.Scalar("SELECT MYOBGUID FROM GeneralLedger WHERE GLID = 101").ToString())
            Assert.Equal(line("RowID").ToString(), World.Scalar("SELECT InvoiceItemMYOBRowID FROM InvoicesItems").ToString())
            Assert.Contains("The invoice has been exported to MYOB", World.Scalar("SELECT GLHistory FROM GeneralLedger WHERE GLID = 101"))
        End Using
    End Sub

    <Fact>
    Public Sub AChangedTotalIsSentAgainAndStatusFiveDeletesTheInvoice()
        Using world As New World
            AddInvoice(World.G(100), 101, #2026-12-01 10:00#)
            ' A second line, 1 NURSE at 20 with no GST, brings the grand total to 99 + 20 = 119.
            World.Exec("INSERT INTO InvoicesItems VALUES (@0, @1, @2, 'NURSE', 'Nurse visit', 1, 20, 0, 0, 0, 0)", Guid.NewGuid(), World.G(100), World.G(41))
            World.Exec("UPDATE GeneralLedger SET InvoiceGrandTotal = 119 WHERE GLID = 101")
            Assert.True(world.Connect())
            Assert.Equal("", Export())
            Assert.Equal(2, world.Records("Sale/Invoice/Item").Single()("Lines").Count())
            ' The nurse's line is removed.
            World.Exec("DELETE FROM InvoicesItems WHERE ItemGUID = @0", World.G(41))
            ' Without the nurse line and at a price of 60, the subtotal is 2 × (60 − 5) = 110 and
            ' the GST is 2 × 5.5 = 11, giving 121.
            World.Exec("UPDATE GeneralLedger SET InvoiceGrandTotal = 121 WHERE GLID = 101")
            World.Exec("UPDATE InvoicesItems SET InvoiceItemSellPrice = 60, ItemGSTAmount = 5.5")

            Assert.Equal("", Export())
            Dim invoice = world.Records("Sale/Invoice/Item").Single()
            Assert.Equal("110", invoice("Subtotal").ToString())
            Assert.Equal(invoice("Lines")(0)("RowID").ToString(), World.Scalar("SELECT InvoiceItemMYOBRowID FROM InvoicesItems").ToString())

            ' At status 5 the exported invoice is deleted in the file, and its MYOBGUID goes back
            ' to the empty Guid.
            World.Exec("UPDATE GeneralLedger SET InvoiceStatus = 5")
            Assert.Equal("", Export())
            Assert.Empty(world.Records("Sale/Invoice/Item"))
            Assert.Equal(Guid.Empty.ToString(), World.Scalar("SELECT MYOBGUID FROM GeneralLedger").ToString())
            Assert.Contains("The invoice has been deleted in MYOB", World.Scalar("SELECT GLHistory FROM GeneralLedger"))
        End Using
    End Sub

    <Fact>
    Public Sub InvoicesBeforeTheLockDateOrTheYearStartAreLeftAlone()
        Using world As New World
            ' 15 July 2026 falls before the lock date of 1 August 2026.
            AddInvoice(World.G(100), 101, #2026-07-15#)
            ' 15 June 2026 falls before the year that starts on 1 July 2026 (year 2027, last month
            ' 6). The third invoice is in range but has status 6.
            AddInvoice(World.G(101), 102, #2026-06-15#)
            AddInvoice(World.G(102), 103, #2026-12-01#, status:=6)
            Assert.True(world.Connect())
            ' All three rows are still read, so the skipping is done by the export.
            Assert.Equal(3, MYOBAPI.GetItemSales(#2026-6-1#, #2026-12-31#).Rows.Count)
            Assert.Equal("", Export())
            Assert.Empty(world.Records("Sale/Invoice/Item"))
            ' The skipped invoices raise no notification either.
            Assert.Empty(world.Notes)
        End Using
    End Sub

End Class
