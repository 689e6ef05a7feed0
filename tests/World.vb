Imports System.IO
Imports System.Net
Imports DevExpress.Xpo
Imports MySqlConnector
Imports Newtonsoft.Json.Linq
Imports myPractice.Data
Imports myPractice.MPPresenter
Imports TELRETOR

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What each test runs against: a database made anew from the schema, with the practice's
''' codes, accounts, user, clients and items, and a stand-in AccountRight server with the files
''' "Practice" (locked before 1 August 2026, year from 1 July 2026) and "Second Practice" (no
''' GST tax code), beside a demo file and a 2013.2 file.
''' </summary>
Public Class World
    Implements IDisposable

    ''' <summary>
    ''' The constructor strips the Database part to reach the server before backend_test exists.
    ''' </summary>
    Public Const Database = "Server=localhost;User ID=backend;Password=backend;Database=backend_test"
    Public Shared ReadOnly PracticeId As Guid = G(9001)
    Public Shared ReadOnly SecondId As Guid = G(9002)
    ''' <summary>
    ''' Each World starts its own server on a free port, and Dispose stops it.
    ''' </summary>
    Public ReadOnly Server As AccountRightServer
    ''' <summary>
    ''' Connect sets Add as MYOBAPI's notification delegate, so each message lands here.
    ''' </summary>
    Public ReadOnly Notes As New List(Of String)

    ''' <summary>A readable fixed key: G(12) is 00000000-0000-0000-0000-000000000012.</summary>
    Public Shared Function G(n As Integer) As Guid
        ' The number is padded to twelve digits. Any non-negative Integer fits, but a negative one
        ' gives a leading minus sign, which the Guid constructor rejects.
        Return New Guid($"00000000-0000-0000-0000-{n:000000000000}")
    End Function

    ''' <summary>With filed, the Practice file already holds that many customers and then Jo's.</summary>
    Public Sub New(Optional filed As Integer = 0)
        Using connection As New MySqlConnection(Database.Replace("Database=backend_test", ""))
            connection.Open()
            ' One command drops the database, recreates it and runs Schema.sql from the working
            ' directory, so each test starts from empty tables.
            Using command As New MySqlCommand("DROP DATABASE IF EXISTS backend_test; CREATE DATABASE backend_test; USE backend_test; " &
                                              File.ReadAllText("Schema.sql"), connection)
                command.ExecuteNonQuery()
            End Using
        End Using
        ' XPO must use the new database before Connect looks up user 7 through a UnitOfWork.
        XpoDefault.DataLayer = New SimpleDataLayer(New MySqlConnection(Database))
        ' Clears MYOBAPI's shared state left by an earlier test. Connect clears it again.
        MYOBAPI.ClearData()
        Exec("INSERT INTO DBOptions VALUES ('MYOBDepositAccount', '1-1110')")
        Exec("INSERT INTO Users VALUES (7, 'Ann', 'Smith', NULL)")
        Exec("INSERT INTO GSTCode VALUES (@0, 'GST'), (@1, 'FRE')", G(1), G(2))
        Exec("INSERT INTO Account VALUES (@0, '4-1000'), (@1, '9-9999')", G(3), G(4))
        Exec("INSERT INTO PaymentTypes VALUES (@0, 'Cash')", G(5))
        Exec("INSERT INTO State VALUES (@0, 'NSW')", G(6))
        Exec("INSERT INTO Postcode VALUES (@0, '2000', 'Sydney', @1)", G(8), G(6))
        Exec("INSERT INTO Client VALUES (@0, 'C001', 'Jo', 'Bloggs', 1, NULL), (@1, 'C0020000000000099', 'Alexandra-Catherine-Maximilia', " &
             "'Featherstonehaugh-Cholmondeley-Smythe', 3, NULL), (@2, 'C003', 'Al', 'Contact', 2, NULL)", G(10), G(20), G(30))
        Exec("INSERT INTO Address VALUES (@0, @2, '1 Main St', 'Unit 2', @3), (@1, @2, '9 Side Rd', NULL, @3)", G(11), G(12), G(10), G(8))
        Exec("INSERT INTO Email VALUES (@0, @2, 'jo@example.com'), (@1, @2, 'bloggs@example.com')", G(13), G(14), G(10))
        Exec("INSERT INTO Phone VALUES (@0, @2, '02 9000 0001'), (@1, @2, '0400 000 002')", G(15), G(16), G(10))
        ' CONSULT and NURSE book to 4-1000, and XRAY books to 9-9999, which the company files do
        ' not hold. NURSE carries the FRE code G(2), and the others carry GST, G(1).
        Exec("INSERT INTO Items VALUES (@0, 'CONSULT', 'Consultation', 'A standard consultation', @3, @4, 55, 1, 1, NULL), " &
             "(@1, 'NURSE', 'Nurse visit', '', @3, @5, 20, 0, 0, NULL), (@2, 'XRAY', 'X-ray', '', @6, @4, 80, 1, 1, NULL), " &
             "(@7, '', 'Uncoded', '', @3, @4, 1, 1, 1, NULL)", G(40), G(41), G(42), G(3), G(1), G(2), G(4), G(43))

        Dim practice = CompanyFile(PracticeId, "Practice", "2014.1", "2026-08-01T00:00:00", "GST", "FRE")
        If filed > 0 Then
            ' Customers F1 to Fn come first and Jo's C001 comes last, so Jo is already in the
            ' file.
            practice("Records")("Contact/Customer") = JArray.FromObject(Enumerable.Range(1, filed).Select(Function(n) New With {.DisplayID = $"F{n}", .LastName = $"Filed {n}"}).
                Append(New With {.DisplayID = "C001", .LastName = "Bloggs"}))
        End If
        ' Only Practice has a lock date, and Second Practice offers FRE as its only tax code.
        Dim files = New JArray(practice,
                               CompanyFile(SecondId, "Second Practice", "2016.1", Nothing, "FRE"),
                               CompanyFile(G(9003), "Clearwater Pty Ltd", "2015.1", Nothing),
                               CompanyFile(G(9004), "Old Practice", "2013.2", Nothing))
        ' The JSON for the files goes to a temporary file whose path the server is started with.
        Dim path = IO.Path.GetTempFileName()
        File.WriteAllText(path, New JObject(New JProperty("CompanyFiles", files)).ToString())
        Server = AccountRightServer.Start(FreePort(), path)
    End Sub

    ''' <summary>
    ''' Every file gets the same two accounts, a year 2027 ending in month 6, and Cash and Cheque
    ''' payment details. Only the tax codes, the version and the lock date differ; a lockedBefore of
    ''' Nothing leaves no lock.
    ''' </summary>
    Private Shared Function CompanyFile(id As Guid, name As String, version As String, lockedBefore As String, ParamArray taxCodes As String()) As JObject
        Return JObject.FromObject(New With {
            .Id = id, .Name = name, .Country = "AU", .ProductVersion = version,
            .Users = {New With {.Username = "Administrator", .Password = "secret"}},
            .Records = New Dictionary(Of String, Object) From {
                {"GeneralLedger/Account", {New With {.DisplayID = "1-1110", .Name = "Cheque Account"}, New With {.DisplayID = "4-1000", .Name = "Sales"}}},
                {"GeneralLedger/TaxCode", taxCodes.Select(Function(code) New With {.Code = code}).ToArray()},
                {"Company/AccountingProperties", New With {.CurrentFinancialYear = 2027, .LastMonthFinancialYear = 6}},
                {"Company/Preferences", New With {.System = New With {.LockPeriodPriorTo = lockedBefore, .TransactionsCannotBeChangedMustBeReversed = False}}},
                {"Contact/EmployeePaymentDetails", {New With {.PaymentMethod = "Cash"}, New With {.PaymentMethod = "Cheque"}}}}})
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port, and the listener is stopped so the server can
        ' bind to it.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>Runs SQL on the test database; @0, @1... are the values given.</summary>
    Public Shared Sub Exec(sql As String, ParamArray values As Object())
        ' The scalar result is discarded.
        Scalar(sql, values)
    End Sub

    Public Shared Function Scalar(sql As String, ParamArray values As Object()) As Object
        Using connection As New MySqlConnection(Database), command As New MySqlCommand(sql, connection)
            connection.Open()
            For i As Integer = 0 To values.Length - 1
                ' Each value is bound as @0, @1 and so on in the order given, to match the
                ' placeholders.
                command.Parameters.AddWithValue("@" & i, values(i))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Saves the choice of file as the dialog does, then connects as the program does.</summary>
    Public Function Connect(Optional fileId As Guid? = Nothing, Optional password As String = "secret") As Boolean
        Dim chosen As New MPSettings With {.MYOBFileID = If(fileId, PracticeId).ToString(), .MYOBUsername = "Administrator",
                                            .MYOBPassword = password, .MYOBUri = Server.BaseAddress}
        ' A missing fileId compares as Nothing and keeps PracticeId. Only an explicit Guid.Empty
        ' clears the file ID.
        If fileId = Guid.Empty Then chosen.MYOBFileID = ""
        chosen.SaveSettings()
        MYOBAPI.ClearData()
        ' MYOBAPI gets a new MPSettings rather than chosen, so the choice reaches it only by
        ' having been saved.
        MYOBAPI.mpSettings = New MPSettings
        MYOBAPI.MYOBNotificationDelegate = AddressOf Notes.Add
        ' User 7 is the one the constructor inserts.
        MYOBAPI.AppLoggedInUser = New UnitOfWork(XpoDefault.DataLayer).GetObjectByKey(Of Users)(7)
        Return MYOBAPI.ConnectToMYOB()
    End Function

    ''' <summary>The records of a route in the chosen company file, read back from the server.</summary>
    Public Function Records(route As String, Optional fileId As Guid? = Nothing) As JArray
        Using client As New WebClient
            ' The header carries "Administrator:secret" in Base64, the credentials every company
            ' file is built with.
            client.Headers("x-companyfile-credentials") = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Administrator:secret"))
            ' The route is placed after the file ID, which defaults to Practice, and only the
            ' Items array is returned.
            Return JObject.Parse(client.DownloadString($"{Server.BaseAddress}/{If(fileId, PracticeId)}/{route}"))("Items")
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class
