Imports TELRETOR

Public Class ItemTests

    <Fact>
    Public Sub ExportItemsSendsCodedItemsAndReportsAnUnknownIncomeAccount()
        Using world As New World
            Assert.True(world.Connect())
            Dim list = MYOBAPI.GetItems()
            ' GetItems lists the items in this order, while the exported items are sorted before
            ' they are checked below.
            Assert.Equal({"CONSULT", "NURSE", "XRAY"}, list.Rows.Cast(Of DataRow).Select(Function(r) r("Item Code").ToString()))

            Dim errors = MYOBAPI.ExportItems(list.DefaultView, False)
            ' The unknown income account of XRAY gives the only message, and it does not stop
            ' CONSULT and NURSE from being sent.
            Assert.Equal("Item XRAY: Income Account: 9-9999 does not exist In MYOB, Check and edit the Income Account to match with MYOB Account Number.", errors)
            Dim items = world.Records("Inventory/Item")
            Assert.Equal({"CONSULT", "NURSE"}, items.Select(Function(i) i("Number").ToString()).OrderBy(Function(n) n))
            Dim consult = items.Single(Function(i) i("Number") = "CONSULT")
            ' CONSULT goes out with price 55, the GST code, tax inclusive and active, and NURSE
            ' below goes out with FRE, not tax inclusive and inactive.
            Assert.Equal({"Consultation", "4-1000", "GST", "55", "True", "True"},
                         {consult("Name"), consult("IncomeAccount")("DisplayID"), consult("SellingDetails")("TaxCode")("Code"),
                          consult("SellingDetails")("BaseSellingPrice"), consult("SellingDetails")("IsTaxInclusive"), consult("IsActive")}.Select(Function(v) v.ToString()))
            Dim nurse = items.Single(Function(i) i("Number") = "NURSE")
            Assert.Equal({"FRE", "False", "False"}, {nurse("SellingDetails")("TaxCode")("Code"), nurse("SellingDetails")("IsTaxInclusive"), nurse("IsActive")}.Select(Function(v) v.ToString()))
            ' The item's UID is stored in Items.MYOBGUID, found by AccountingItemCode.
            Assert.Equal(consult("UID").ToString(), World.Scalar("SELECT MYOBGUID FROM Items WHERE AccountingItemCode = 'CONSULT'").ToString())

            World.Exec("UPDATE Items SET ItemSellPrice = 65 WHERE AccountingItemCode = 'CONSULT'")
            Assert.True(world.Connect())
            ' After the sell price changes to 65, an export with True must update the same item
            ' and keep its UID.
            MYOBAPI.ExportItems(MYOBAPI.GetItems().DefaultView, True)
            Dim updated = world.Records("Inventory/Item").Single(Function(i) i("Number") = "CONSULT")
            Assert.Equal({consult("UID").ToString(), "65"}, {updated("UID").ToString(), updated("SellingDetails")("BaseSellingPrice").ToString()})
        End Using
    End Sub

End Class
