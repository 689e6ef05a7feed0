Imports TELRETOR

Public Class PaymentTests

    Private Shared Sub AddPayment(key As Guid, glid As Integer, amount As Decimal)
        ' Each payment is a GeneralLedger row dated inside the period that Export reads, and its
        ' GLID later shows up in the receipt number as P-GLID.
        World.Exec("INSERT INTO GeneralLedger VALUES (@0, @1, 1, '2026-12-02 09:00', @2, @3, 0, 1, 7, @4, '', NULL)", key, glid, World.G(10), amount, World.G(5))
    End Sub

    Private Shared Sub Apply(payment As Guid, paysFor As Guid, amount As Decimal)
        ' Apply joins a payment to the ledger row it pays, using a fresh random key for the link
        ' row.
        World.Exec("INSERT INTO GeneralLedgerPayment VALUES (@0, @1, @2, @3, 0)", Guid.NewGuid(), payment, paysFor, amount)
    End Sub

    Private Shared Function Export() As String
        ' Both calls use deposit account 1-1110 and the same period, so each Export lists and
        ' sends every payment in that period.
        Dim list = MYOBAPI.GetPayments("1-1110", #2026-12-1#, #2026-12-31#)
        Return MYOBAPI.ExportPayments(list.DefaultView, #2026-12-1#, #2026-12-31#)
    End Function

    <Fact>
    Public Sub APaymentOfAnInvoiceBecomesACustomerPaymentSentAgainWhenItChanges()
        Using world As New World
            SalesTests.AddInvoice(World.G(100), 101, #2026-12-01 10:00#)
            AddPayment(World.G(200), 201, 99)
            ' Payment 201 pays all 99 of invoice 101, so GetPayments reports it as an Invoice
            ' payment into 1-1110.
            Apply(World.G(200), World.G(100), 99)
            Assert.True(world.Connect())
            Dim row = MYOBAPI.GetPayments("1-1110", #2026-12-1#, #2026-12-31#).Rows(0)
            Assert.Equal({"201", "Invoice", "1-1110"}, {row("Payment ID No.").ToString(), row("TransactionType").ToString(), row("Deposit Account").ToString()})

            Assert.Equal("", Export())
            Dim invoice = world.Records("Sale/Invoice/Item").Single()
            Dim payment = world.Records("Sale/CustomerPayment").Single()
            ' The receipt number is P- followed by the GLID, and the whole 99 is received into
            ' 1-1110 in cash from client C001.
            Assert.Equal({"P-201", "99", "1-1110", "Cash", "C001"}, {payment("ReceiptNumber"), payment("AmountReceived"), payment("Account")("DisplayID"), payment("PaymentMethod"), payment("Customer")("DisplayID")}.Select(Function(v) v.ToString()))
            Assert.Equal({invoice("UID").ToString(), "I-101", "99"}, {payment("Invoices")(0)("UID").ToString(), payment("Invoices")(0)("Number").ToString(), payment("Invoices")(0)("AmountApplied").ToString()})
            Assert.Equal(payment("UID").ToString(), World.Scalar("SELECT MYOBGUID FROM GeneralLedger WHERE GLID = 201").ToString())
            ' The payment's UID goes to GeneralLedger.MYOBGUID and the applied invoice line's
            ' RowID goes to GeneralLedgerPayment, which links both for the next export.
            Assert.Equal(payment("Invoices")(0)("RowID").ToString(), World.Scalar("SELECT GeneralLedgerPaymentMYOBRowID FROM GeneralLedgerPayment").ToString())
            ' An unchanged payment is not sent again: the export reports nothing and the file's
            ' payment keeps its UID.
            Assert.Equal("", Export())
            Assert.Equal(payment("UID").ToString(), world.Records("Sale/CustomerPayment").Single()("UID").ToString())

            ' Changing the applied amount to 50 must resend the payment, and Single shows that it
            ' replaces the earlier one under a new UID.
            World.Exec("UPDATE GeneralLedgerPayment SET AmountPaid = 50")
            Assert.Equal("", Export())
            Dim again = world.Records("Sale/CustomerPayment").Single()
            Assert.Equal({"P-201", "50"}, {again("ReceiptNumber").ToString(), again("AmountReceived").ToString()})
            Assert.NotEqual(payment("UID").ToString(), again("UID").ToString())

            ' A changed payment whose new invoice can't be sent keeps the one already in the file.
            SalesTests.AddInvoice(World.G(101), 102, #2026-07-15#)
            Apply(World.G(200), World.G(101), 20)
            ' The new invoice is dated like the one the next test cannot send, so the export
            ' reports it by its number.
            Assert.Equal("Invoice No. 102 is not exist in MYOB.", Export())
            Assert.Equal(again("UID").ToString(), world.Records("Sale/CustomerPayment").Single()("UID").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub APaymentOfAnInvoiceBeforeTheLockDateReportsItOnceAndIsNotSent()
        Using world As New World
            SalesTests.AddInvoice(World.G(100), 101, #2026-07-15#)
            AddPayment(World.G(200), 201, 99)
            Apply(World.G(200), World.G(100), 99)
            Assert.True(world.Connect())
            ' The error string holds this message once, and no customer payment reaches the file.
            Assert.Equal("Invoice No. 101 is not exist in MYOB.", Export())
            Assert.Empty(world.Records("Sale/CustomerPayment"))
        End Using
    End Sub

    <Fact>
    Public Sub ARefundBecomesANegativeServiceInvoiceWithACreditRefund()
        Using world As New World
            ' Payment 202 is applied in full to ledger row 301, which GetPayments then reports as
            ' a Refund.
            World.Exec("INSERT INTO GeneralLedger VALUES (@0, 301, 3, '2026-12-02 08:00', @1, 40, 0, 1, 7, NULL, '', NULL)", World.G(300), World.G(10))
            AddPayment(World.G(200), 202, 40)
            Apply(World.G(200), World.G(300), 40)
            Assert.True(world.Connect())
            Assert.Equal("Refund", MYOBAPI.GetPayments("1-1110", #2026-12-1#, #2026-12-31#).Rows(0)("TransactionType"))

            Assert.Equal("", Export())
            Dim invoice = world.Records("Sale/Invoice/Service").Single()
            ' The refund is sent as a service invoice numbered after the payment, for -40, on
            ' account 1-1110 with tax code FRE.
            Assert.Equal({"P-202", "-40", "1-1110", "FRE"}, {invoice("Number"), invoice("TotalAmount"), invoice("Lines")(0)("Account")("DisplayID"), invoice("Lines")(0)("TaxCode")("Code")}.Select(Function(v) v.ToString()))
            Dim refund = world.Records("Sale/CreditRefund").Single()
            ' A credit refund, numbered R- followed by the GLID of the row it pays (301), takes
            ' the 40 back from that invoice through 1-1110.
            Assert.Equal({"R-301", "40", invoice("UID").ToString(), "1-1110"}, {refund("Number"), refund("Amount"), refund("Invoice")("UID"), refund("Account")("DisplayID")}.Select(Function(v) v.ToString()))
            Assert.Equal(refund("UID").ToString(), World.Scalar("SELECT MYOBGUID FROM GeneralLedger WHERE GLID = 301").ToString())
            ' Ledger row 301 is linked to the credit refund, and payment 202 is linked to the
            ' negative invoice.
            Assert.Equal(invoice("UID").ToString(), World.Scalar("SELECT MYOBGUID FROM GeneralLedger WHERE GLID = 202").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub AnUnappliedPaymentBecomesANegativeServiceInvoice()
        Using world As New World
            AddPayment(World.G(200), 203, 80)
            Assert.True(world.Connect())
            ' Payment 203 is applied to nothing, so it is listed as a plain Payment.
            Assert.Equal("Payment", MYOBAPI.GetPayments("1-1110", #2026-12-1#, #2026-12-31#).Rows(0)("TransactionType"))

            Assert.Equal("", Export())
            Dim invoice = world.Records("Sale/Invoice/Service").Single()
            ' It goes out as a service invoice for -80, numbered P-203, with one line described as
            ' Credit service.
            Assert.Equal({"P-203", "-80", "Credit service"}, {invoice("Number"), invoice("TotalAmount"), invoice("Lines")(0)("Description")}.Select(Function(v) v.ToString()))
            Assert.Equal(invoice("UID").ToString(), World.Scalar("SELECT MYOBGUID FROM GeneralLedger WHERE GLID = 203").ToString())
            ' After reconnecting, a second export must report nothing and add no other invoice,
            ' and the stored UID still names the one already sent.
            Assert.True(world.Connect())
            Assert.Equal("", Export())
            Assert.Equal(invoice("UID").ToString(), world.Records("Sale/Invoice/Service").Single()("UID").ToString())
        End Using
    End Sub

End Class
