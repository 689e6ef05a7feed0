Imports myPractice.Data
Imports TELRETOR

Public Class CustomerTests

    <Fact>
    Public Sub ExportCustomersSendsTheExportableClientsAndStoresTheirUID()
        Using world As New World
            Assert.True(world.Connect())
            Dim list = MYOBAPI.GetCustomers()
            ' The second card ID has 17 characters here, and the file is searched for its first
            ' 15, C00200000000000, when the export is checked below.
            Assert.Equal({"C001", "C0020000000000099"}, list.Rows.Cast(Of DataRow).Select(Function(r) r("Card ID")).OrderBy(Function(id) id))

            ' ExportCustomers returns its problems as text, one per client, so an empty string
            ' means every listed client was sent.
            Assert.Equal("", MYOBAPI.ExportCustomers(list.DefaultView, False))
            Dim customers = world.Records("Contact/Customer")
            Dim jo = customers.Single(Function(c) c("DisplayID") = "C001")
            Assert.Equal({"Bloggs", "Jo", "GST"}, {jo("LastName"), jo("FirstName"), jo("SellingDetails")("TaxCode")("Code")}.Select(Function(v) v.ToString()))
            ' The first address holds the street, the email and both phones, and a second address
            ' with its own street and email is expected right after it.
            Dim first = jo("Addresses")(0)
            Assert.Equal({"1 Main St Unit 2", "Sydney", "2000", "NSW", "jo@example.com", "02 9000 0001", "0400 000 002"},
                         {first("Street"), first("City"), first("PostCode"), first("State"), first("Email"), first("Phone1"), first("Phone2")}.Select(Function(v) v.ToString()))
            Assert.Equal({"9 Side Rd", "bloggs@example.com"}, {jo("Addresses")(1)("Street").ToString(), jo("Addresses")(1)("Email").ToString()})
            Dim cut = customers.Single(Function(c) c("DisplayID") = "C00200000000000")
            ' The names are expected at 30 and 20 characters, and the first name ends on the
            ' hyphen where it stops.
            Assert.Equal({"Featherstonehaugh-Cholmondeley", "Alexandra-Catherine-"}, {cut("LastName").ToString(), cut("FirstName").ToString()})
            ' The UID that the file gave the customer must be written back to the client's
            ' MYOBGUID, which links the two for later exports.
            Assert.Equal(jo("UID").ToString(), World.Scalar("SELECT MYOBGUID FROM Client WHERE FriendlyClientID = 'C001'").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub OnlyExportAllUpdatesCustomersAlreadyInTheFile()
        Using world As New World
            Assert.True(world.Connect())
            MYOBAPI.ExportCustomers(MYOBAPI.GetCustomers().DefaultView, False)
            World.Exec("UPDATE Client SET FirstName = 'Joanne' WHERE FriendlyClientID = 'C001'")
            Assert.True(world.Connect())
            ' Exporting again with False must leave the changed first name unsent, and only the
            ' export with True afterwards replaces Jo with Joanne.
            MYOBAPI.ExportCustomers(MYOBAPI.GetCustomers().DefaultView, False)
            Assert.Equal("Jo", world.Records("Contact/Customer").Single(Function(c) c("DisplayID") = "C001")("FirstName").ToString())
            Assert.Equal("", MYOBAPI.ExportCustomers(MYOBAPI.GetCustomers().DefaultView, True))
            Dim customers = world.Records("Contact/Customer")
            ' There are still two customers after three exports, so the updates reuse the cards
            ' already in the file.
            Assert.Equal(2, customers.Count)
            Assert.Equal("Joanne", customers.Single(Function(c) c("DisplayID") = "C001")("FirstName").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub ClientsAreReportedAndNotSentToAFileWithoutTheGSTTaxCode()
        Using world As New World
            Assert.True(world.Connect(World.SecondId))
            Dim errors = MYOBAPI.ExportCustomers(MYOBAPI.GetCustomers().DefaultView, False)
            Assert.Contains("Client C001: GST Code: GST does not exist", errors)
            Assert.Contains("Client C0020000000000099: GST Code: GST does not exist", errors)
            ' The second file has no GST code, so each client is reported by its ID and nothing
            ' reaches that file.
            Assert.Empty(world.Records("Contact/Customer", World.SecondId))
        End Using
    End Sub

    <Fact>
    Public Sub ACustomerOnALaterPageOfTheFileIsLinkedNotSentAgain()
        Using world As New World(filed:=1000)
            Assert.True(world.Connect())
            Assert.Equal("", MYOBAPI.ExportCustomers(MYOBAPI.GetCustomers().DefaultView, False))
            ' Reading from the 1001st record on must give exactly the two clients, so nothing was
            ' added twice past the file's first page.
            Dim jo = world.Records("Contact/Customer?$top=5&$skip=1000")
            Assert.Equal({"C001", "C00200000000000"}, jo.Select(Function(c) c("DisplayID").ToString()))
            Assert.Equal(jo(0)("UID").ToString(), World.Scalar("SELECT MYOBGUID FROM Client WHERE FriendlyClientID = 'C001'").ToString())
        End Using
    End Sub

End Class
