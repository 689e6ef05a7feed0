Imports DevExpress.Xpo
Imports MySqlConnector
Imports myPractice.Data
Imports myPractice.MPPresenter
Imports TELRETOR

''' <summary>
''' Does the calling program's part: the database, the settings, the progress output and the
''' logged-in user, then one job named by the arguments.
''' </summary>
Module Program

    <STAThread>
    Function Main(args As String()) As Integer
        Dim connectionString = If(Environment.GetEnvironmentVariable("BACKEND_DB"), "Server=localhost;Database=backend;User ID=backend;Password=backend")
        XpoDefault.DataLayer = New SimpleDataLayer(New MySqlConnection(connectionString))
        MYOBAPI.mpSettings = New MPSettings
        MYOBAPI.mpSettings.LoadSettings()
        MYOBAPI.MYOBNotificationDelegate = AddressOf Console.WriteLine
        MYOBAPI.AppLoggedInUser = New XPCollection(Of Users)(New UnitOfWork(XpoDefault.DataLayer)).FirstOrDefault()

        Dim job = If(args.Length > 0, args(0), "")
        If job = "choose" Then
            Dim dialog As New CompanyFilesView(MYOBAPI.mpSettings)
            ' Mono raises Load while it makes a visible window, before the form knows its thread;
            ' the handle is made first so that the file list's Invoke reaches the dialog's thread.
            Dim handle = dialog.Handle
            If dialog.ShowDialog() = DialogResult.OK Then
                With MYOBAPI.mpSettings
                    Console.WriteLine($"File: {.MYOBFileID} {.MYOBFileName}{vbCrLf}Server: {.MYOBUri}{vbCrLf}Username: {.MYOBUsername}")
                End With
            End If
            Return 0
        End If
        If Not {"customers", "items", "sales", "payments"}.Contains(job) Then
            Console.WriteLine("Usage: Example choose | customers [all] | items [all] | sales FROM TO | payments ACCOUNT FROM TO")
            Return 2
        End If

        If Not MYOBAPI.ConnectToMYOB() Then
            Console.WriteLine("Could not connect to the chosen company file.")
            Return 1
        End If
        Dim exportAll = args.Length > 1 AndAlso args(1) = "all"
        Dim list As DataTable
        Dim errors As String
        Select Case job
            Case "customers"
                list = MYOBAPI.GetCustomers()
                errors = MYOBAPI.ExportCustomers(list.DefaultView, exportAll)
            Case "items"
                list = MYOBAPI.GetItems()
                errors = MYOBAPI.ExportItems(list.DefaultView, exportAll)
            Case "sales"
                list = MYOBAPI.GetItemSales(CDate(args(1)), CDate(args(2)))
                errors = MYOBAPI.ExportItemSales(list.DefaultView, CDate(args(1)), CDate(args(2)))
            Case Else
                list = MYOBAPI.GetPayments(args(1), CDate(args(2)), CDate(args(3)))
                errors = MYOBAPI.ExportPayments(list.DefaultView, CDate(args(2)), CDate(args(3)))
        End Select
        Console.WriteLine($"Rows: {list.Rows.Count}")
        Console.WriteLine($"Errors: {errors}")
        Return 0
    End Function

End Module
