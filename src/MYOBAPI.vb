' Pushes customers, items, item invoices, customer payments, credit refunds and credit payments
' from the local practice database into an accounting company file through the MYOB AccountRight
' SDK. It also writes the remote GUIDs and line RowIDs back onto the local records. All state is
' shared. ConnectToMYOB picks the company file, credentials and financial-year bounds, the Load
' methods page whole remote lists into in-memory caches, and the Get/Create methods match a local
' record to a cached remote one (by stored GUID where one is kept, then by a derived number or
' display ID) before inserting, updating or deleting it. Grid rows come from stored procedures
' through DataTableBuilder, and the matching XPO objects are re-read and committed through the
' shared Uow. The Export methods gather error text per record, drop repeated messages, and report
' progress through MYOBNotificationDelegate.
Imports MYOB.AccountRight.SDK
Imports MYOB.AccountRight.SDK.Contracts
Imports MYOB.AccountRight.SDK.Contracts.Version2
Imports MYOB.AccountRight.SDK.Contracts.Version2.Contact
Imports MYOB.AccountRight.SDK.Contracts.Version2.Sale
Imports MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger
Imports MYOB.AccountRight.SDK.Contracts.Version2.Inventory
Imports MYOB.AccountRight.SDK.Services
Imports MYOB.AccountRight.SDK.Services.Sale
Imports MYOB.AccountRight.SDK.Services.Contact
Imports MYOB.AccountRight.SDK.Services.Inventory
Imports MYOB.AccountRight.SDK.Services.Company
Imports MYOB.AccountRight.SDK.Services.GeneralLedger
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering
Imports myPractice.Data
Imports myPractice.MPPresenter
Imports System.Net
Imports GeneralLedger = myPractice.Data.GeneralLedger
Imports Account = MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger.Account
Imports Address = MYOB.AccountRight.SDK.Contracts.Version2.Contact.Address

''' <summary>
''' Every member is Shared, so the whole class acts as one process-wide connection plus cache. A
''' connection, its caches and the Uow session persist across export calls until ClearData resets
''' them.
''' </summary>
Public Class MYOBAPI


#Region " Class Variables "

    ''' <summary>
    ''' Holds LoadSettings, MYOBFileID, MYOBCloud, MYOBUri, MYOBUsername and MYOBPassword, which
    ''' drive the connection. It has to be assigned before ConnectToMYOB runs, because that method
    ''' calls LoadSettings on it by default.
    ''' </summary>
    Public Shared mpSettings As MPSettings
    ''' <summary>
    ''' Once this is True, ConnectToMYOB returns straight away without contacting the file. Inside
    ''' this class only ClearData sets it back to False after a successful connect.
    ''' </summary>
    Public Shared MYOBConnected As Boolean = False
    Public Shared MYOBFinancialYear As Integer = 0
    ''' <summary>
    ''' Display ID of the deposit account, read from DBOptions during each connect. It is the
    ''' account used for customer payments, credit-service lines and credit refunds. ClearData
    ''' leaves it alone, but ConnectToMYOB blanks it and reloads it whenever it binds to a file.
    ''' </summary>
    Private Shared MYOBDepositAccNo As String = ""
    Private Shared _configMyob As IApiConfiguration
    ''' <summary>
    ''' Token holder for a cloud file, passed as the third argument to each service built here. It
    ''' is Nothing for a local file, because GetFileServiceWithAuthentication clears it in that
    ''' mode.
    ''' </summary>
    Private Shared _oAuthKeyService As OAuthKeyService = Nothing
    Public Shared _companyFile As CompanyFile
    Private Shared _credentials As ICompanyFileCredentials
    ''' <summary>
    ''' Remote caches. Nothing means not loaded yet; each Load method fills its cache only while it
    ''' is Nothing. The Get/Create methods add newly inserted records to these lists, so later
    ''' lookups in the same session find them without reloading.
    ''' </summary>
    Private Shared _myobCustomers As List(Of Customer)
    Private Shared _myobEmployees As List(Of Employee)
    Private Shared _myobItems As List(Of Item)
    Private Shared _myobItemInvoices As List(Of ItemInvoice)
    Private Shared _myobServiceInvoices As List(Of ServiceInvoice)
    Private Shared _myobCustomerPayments As List(Of CustomerPayment)
    Private Shared _myobCreditRefunds As List(Of CreditRefund)
    Private Shared _customerService As CustomerService
    Private Shared _employeeService As EmployeeService
    Private Shared _itemInvoiceService As ItemInvoiceService
    Private Shared _serviceInvoiceService As ServiceInvoiceService
    Private Shared _creditRefundService As CreditRefundService
    Private Shared _itemService As ItemService
    Private Shared _customerPaymentService As CustomerPaymentService
    ''' <summary>
    ''' Page size for every paged load. With 1000, page 3 is requested with $top=1000 and
    ''' $skip=2000.
    ''' </summary>
    Private Shared _pageSize As Integer = 1000
    ''' <summary>
    ''' A single cursor shared by every Load method. Each loader resets it to 1 before its first
    ''' page, so loads have to run one after another.
    ''' </summary>
    Private Shared _currentPage As Integer = 1
    ''' <summary>
    ''' Local XPO collections bound to Uow. Export methods rebuild them, and they are rebuilt again
    ''' after inserts, so records committed during an export are visible to the next lookup.
    ''' </summary>
    Private Shared _xpcClients As XPCollection(Of Client)
    Private Shared _xpcItems As XPCollection(Of Items)
    Private Shared _xpcUsers As XPCollection(Of Users)
    Private Shared _xpcInvoices As XPCollection(Of GeneralLedger)
    Private Shared _xpcPayments As XPCollection(Of GeneralLedger)
    Private Shared _xpcRefunds As XPCollection(Of GeneralLedger)
    Private Shared _xpcGSTCodes As XPCollection(Of GSTCode)
    ''' <summary>
    ''' Progress callback that receives text such as "Exporting the Invoice No.: 5012". It is
    ''' invoked without a null check, so it has to be set before any export and set again after
    ''' ClearData, which blanks it.
    ''' </summary>
    Public Shared MYOBNotificationDelegate As MYOBNotificationCallback1
    ''' <summary>
    ''' User whose UserFirstLastName is written into the GL history entries after each invoice,
    ''' payment or refund export. It has to be set before those exports run.
    ''' </summary>
    Public Shared AppLoggedInUser As Users = Nothing
    Private Shared _uow As UnitOfWork
    ''' <summary>
    ''' First day of the current financial year. It is the Date lower bound in the invoice, payment
    ''' and refund cache queries, and invoices dated before it are left unchanged.
    ''' </summary>
    Private Shared _myobFinYearStartDate As Date
    Private Shared _myobFinYearEndDate As Date
    ''' <summary>
    ''' The file's lock date, or the financial-year start when the file has none. Invoices dated
    ''' before it are neither created nor changed.
    ''' </summary>
    Private Shared _myobLockPeriodPriorTo As Date
    ''' <summary>
    ''' When True, invoices with status 5 or 6 are never deleted from the file. When False, they are
    ''' deleted only if they have no payment.
    ''' </summary>
    Private Shared _myobTransactionsCannotBeChangedMustBeReversed As Boolean
    ''' <summary>
    ''' Tax codes fetched once per connection through MYOBTaxcodes. The value is Nothing until that
    ''' property is first read after connecting.
    ''' </summary>
    Private Shared _myobTaxCodes As PagedCollection(Of TaxCode)
    Private Shared _myobEmpPaymentDetails As PagedCollection(Of EmployeePaymentDetails)
    Public Const DeveloperKey As String = "YOUR_DEVELOPER_KEY"
    Public Const DeveloperSecret As String = "YOUR_DEVELOPER_SECRET"
    Public Const CloudDeveloperKey As String = "YOUR_CLOUD_DEVELOPER_KEY" 'MP App Key
    Public Const CloudDeveloperSecret As String = "YOUR_CLOUD_DEVELOPER_SECRET" 'MP App Secret
    ''' <summary>
    ''' Accounts fetched once per connection through MYOBAccounts, and searched by DisplayID in both
    ''' GetMYOBAccountLink overloads.
    ''' </summary>
    Private Shared _myobAccounts As PagedCollection(Of Account)
    Public Shared DateFormat As String

#End Region

#Region " Properties"
    ''' <summary>
    ''' Makes sure a connection exists, then fetches the tax codes with a single GetRange call and
    ''' keeps the result until ClearData. If connecting fails, whatever is cached (Nothing on first
    ''' use) is returned as it is.
    ''' </summary>
    Public Shared ReadOnly Property MYOBTaxcodes() As PagedCollection(Of TaxCode)
        Get
            If ConnectToMYOB() AndAlso _myobTaxCodes Is Nothing Then
                _myobTaxCodes = New TaxCodeService(_configMyob, Nothing, _oAuthKeyService).GetRange(_companyFile, Nothing, _credentials, Nothing)
            End If
            Return _myobTaxCodes
        End Get

    End Property
    ''' <summary>
    ''' Works the same way as MYOBTaxcodes, but for the file's accounts. The cache is filled on the
    ''' first read after a successful connect.
    ''' </summary>
    Public Shared ReadOnly Property MYOBAccounts() As PagedCollection(Of Account)
        Get
            If ConnectToMYOB() AndAlso _myobAccounts Is Nothing Then
                _myobAccounts = New AccountService(_configMyob, Nothing, _oAuthKeyService).GetRange(_companyFile, Nothing, _credentials, Nothing)
            End If
            Return _myobAccounts
        End Get

    End Property
#End Region

#Region " Connect To MYOB "

    ''' <summary>
    ''' Binds to the company file whose ID matches the MYOBFileID setting. It then reads the
    ''' financial year, lock date, reversal flag and deposit account. Any exception is swallowed and
    ''' reported as False. Pass reloadSettings False to keep settings already held in memory.
    ''' </summary>
    Public Shared Function ConnectToMYOB(Optional ByVal reloadSettings As Boolean = True) As Boolean
        If MYOBConnected Then Return True
        If reloadSettings Then mpSettings.LoadSettings()
        Dim companyFiles As CompanyFile()
        Try
            ' In cloud mode, listing the files can trigger a token request through
            ' GetFileServiceWithAuthentication. If GetRange throws, the reset below never runs and
            ' the catch reports not connected.
            companyFiles = GetFileServiceWithAuthentication().GetRange()
            ' The file username and password are wrapped once here, and the same credentials
            ' object is passed with every later call.
            _credentials = New CompanyFileCredentials(mpSettings.MYOBUsername, mpSettings.MYOBPassword)
            _companyFile = Nothing
            MYOBConnected = False
            MYOBFinancialYear = 0
            MYOBDepositAccNo = ""

            ' With no file chosen there is nothing to bind to. Returning here leaves MYOBConnected
            ' False, so the next call tries again.
            If mpSettings.MYOBFileID = "" Then Return False

            For Each C As CompanyFile In companyFiles
                ' Compares the Guid.ToString text (lowercase, hyphenated) with the stored setting
                ' as an exact string. If no file matches, the loop ends with MYOBConnected still
                ' False.
                If C.Id.ToString() = mpSettings.MYOBFileID Then
                    _companyFile = C
                    Dim preferences = New AccountingPropertiesService(_configMyob, Nothing, _oAuthKeyService).Get(_companyFile, _companyFile.Id, _credentials, Nothing)

                    If preferences IsNot Nothing Then
                        MYOBFinancialYear = preferences.CurrentFinancialYear
                        ' The year starts the month after the last month of the previous year. For
                        ' example, CurrentFinancialYear 2024 with LastMonthFinancialYear 6 gives
                        ' 2023-06-01 plus one month, which is 2023-07-01. With month 12 it gives
                        ' 2024-01-01.
                        _myobFinYearStartDate = New Date(MYOBFinancialYear - 1, preferences.LastMonthFinancialYear, 1).AddMonths(1)
                        ' Last day of the last month. For 2024 with month 6, DaysInMonth gives 30,
                        ' so the end date is 2024-06-30.
                        _myobFinYearEndDate = New Date(MYOBFinancialYear, preferences.LastMonthFinancialYear, Date.DaysInMonth(MYOBFinancialYear, preferences.LastMonthFinancialYear))
                        Dim companyPreference = New CompanyPreferencesService(_configMyob, Nothing, _oAuthKeyService).Get(_companyFile, _credentials, Nothing)

                        If companyPreference IsNot Nothing Then
                            ' Without a lock date, the financial-year start doubles as the
                            ' cut-off, so the date checks in GetMYOBItemInvoice still have a
                            ' bound.
                            If companyPreference.System.LockPeriodPriorTo.HasValue Then
                                _myobLockPeriodPriorTo = companyPreference.System.LockPeriodPriorTo.Value
                            Else
                                _myobLockPeriodPriorTo = _myobFinYearStartDate
                            End If

                            _myobTransactionsCannotBeChangedMustBeReversed = companyPreference.System.TransactionsCannotBeChangedMustBeReversed
                        End If
                    End If

                    ' The value is always blank here, because it was cleared above. If the
                    ' DBOptions row is missing, the index in GetMYOBDepositAccNo throws. That
                    ' exception lands in the catch and leaves the connection down.
                    If MYOBDepositAccNo = "" Then MYOBDepositAccNo = GetMYOBDepositAccNo()
                    MYOBConnected = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            MYOBConnected = False
        End Try
        Return MYOBConnected
    End Function

    ''' <summary>
    ''' Builds the API configuration for either a cloud or a local file and stores it in
    ''' _configMyob. Every service created later reuses that configuration, so this has to run
    ''' (through ConnectToMYOB) before any Load or Get method.
    ''' </summary>
    Public Shared Function GetFileServiceWithAuthentication() As CompanyFileService
        If mpSettings.MYOBCloud Then
            Dim configuration = New ApiConfiguration(CloudDeveloperKey, CloudDeveloperSecret, "http://desktop",
                                                     "https://api.myob.com/accountright", True)
            ' The token holder is kept across calls, so valid tokens are reused rather than
            ' requested again on every connect.
            If _oAuthKeyService Is Nothing Then
                _oAuthKeyService = New OAuthKeyService
            End If

            ' Fresh tokens are requested when no file has been chosen yet, when no tokens are
            ' held, or when they have expired. A blank MYOBFileID therefore forces a new
            ' authorization code even if the held tokens are still valid.
            If mpSettings.MYOBFileID = "" OrElse _oAuthKeyService.OAuthResponse Is Nothing OrElse _oAuthKeyService.OAuthResponse.HasExpired Then

                Dim authService = New OAuthService(configuration)
                _oAuthKeyService.OAuthResponse = authService.GetTokens(OAuthLogin.GetAuthorizationCode(configuration))
            End If

            Dim fileService = New CompanyFileService(configuration, Nothing, _oAuthKeyService)
            _configMyob = configuration
            Return fileService
        Else
            ' A blank URI is replaced with a default local one. The default is written back onto
            ' the settings object, so later reads see it too.
            If String.IsNullOrWhiteSpace(mpSettings.MYOBUri) Then
                mpSettings.MYOBUri = "http://localhost:8080/accountright"
            End If
            Dim configuration = New ApiConfiguration(mpSettings.MYOBUri)
            ' Local files use no token holder. Clearing it means every service constructed
            ' afterwards receives Nothing for its token argument.
            _oAuthKeyService = Nothing
            Dim service As CompanyFileService = New CompanyFileService(configuration)
            _configMyob = configuration
            Return service
        End If
    End Function
#End Region

#Region " Customers "

    ''' <summary>
    ''' Runs MP_MYOBCUSTOMERS for the export grid. Its rows must carry a "Card ID" column, because
    ''' ExportCustomers reads that column.
    ''' </summary>
    Private Shared Function Customers() As DataTable
        Dim SQL As String = "EXEC MP_MYOBCUSTOMERS"
        Dim dataReporting As DataTableBuilder = New DataTableBuilder
        Return dataReporting.GetDataTableReport(SQL)
    End Function

    ''' <summary>
    ''' Starts a fresh unit of work before loading the rows. Exports that follow will load and
    ''' commit their XPO objects through this new session.
    ''' </summary>
    Public Shared Function GetCustomers() As DataTable
        Uow = New UnitOfWork(XpoDefault.DataLayer)
        Return Customers()
    End Function
    ''' <summary>
    ''' Export Customers List to MYOB
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <param name="exportAll"></param>
    ''' <returns>Error lines</returns>
    ''' <remarks></remarks>
    Public Shared Function ExportCustomers(dv As DataView, exportAll As Boolean) As String
        Dim errors As New System.Text.StringBuilder("")
        Dim dt As DataTable = dv.ToTable
        If dt.Rows.Count <= 0 Then Return "No Customers exist in the list"
        Dim recordError As String = ""


        ' The whole remote customer list is paged in once and then reused for every row below.
        If _myobCustomers Is Nothing Then LoadMYOBCustomers()


        For Each dr As DataRow In dt.Rows
            recordError = ""
            ' The Card ID is matched against Client.FriendlyClientID. A card with no matching
            ' local client is skipped without error text.
            GetMYOBCustomer(dr("Card ID").ToString, exportAll, recordError)
            If recordError.Trim <> "" AndAlso errors.ToString.Contains(recordError.Trim) = False Then errors.AppendLine(recordError)
        Next
        Return errors.ToString.Trim
    End Function

#End Region

#Region " Items "

    ''' <summary>
    ''' Runs MP_MYOBITEMS for the export grid. ExportItems then reads each row's ItemGUID column.
    ''' </summary>
    Private Shared Function Items() As DataTable
        Dim SQL As String = "EXEC MP_MYOBITEMS"
        Dim dataReporting As DataTableBuilder = New DataTableBuilder
        Return dataReporting.GetDataTableReport(SQL)
    End Function

    Public Shared Function GetItems() As DataTable
        Uow = New UnitOfWork(XpoDefault.DataLayer)
        Return Items()
    End Function

    ''' <summary>
    ''' Export Items List to MYOB
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <param name="exportAll"></param>
    ''' <returns>Error lines</returns>
    ''' <remarks></remarks>
    Public Shared Function ExportItems(dv As DataView, exportAll As Boolean) As String
        Dim errors As New System.Text.StringBuilder("")
        Dim dt As DataTable = dv.ToTable
        If dt.Rows.Count <= 0 Then Return "No Items exist in the list"

        If _itemService Is Nothing Then _itemService = New ItemService(_configMyob, Nothing, _oAuthKeyService)
        If _myobItems Is Nothing Then LoadMYOBItems()
        ' Only items with a non-empty AccountingItemCode are loaded. A row whose item has no code
        ' looks up Nothing, and GetMYOBItem then returns Nothing without any error text.
        _xpcItems = New XPCollection(Of Items)(Uow, CriteriaOperator.Parse("Not IsNullOrEmpty(AccountingItemCode)"))

        For Each dr As DataRow In dt.Rows
            Dim recordError As String = ""
            GetMYOBItem(_xpcItems.Lookup(dr("ItemGUID")), exportAll, recordError)
            If recordError.Trim <> "" AndAlso errors.ToString.Contains(recordError.Trim) = False Then errors.AppendLine(recordError.Trim)
        Next
        Return errors.ToString.Trim
    End Function

#End Region

#Region " Item Sales "

    ''' <summary>
    ''' Dates are passed as ODBC timestamp escapes, and the end date is moved forward one day. For
    ''' example, EndDate 2024-03-31 becomes {ts '2024-04-01 00:00:00'}, so the whole last day falls
    ''' inside the range.
    ''' </summary>
    Private Shared Function ItemSales(ByVal startDate As Date, ByVal endDate As Date) As DataTable
        Dim SQL As String = "EXEC MP_MYOBITEMSALES {0}, {1}"
        Dim dataReporting As DataTableBuilder = New DataTableBuilder

        Dim sDate = String.Format("{{ts '{0}'}}", startDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
        Dim eDate = String.Format("{{ts '{0}'}}", DateAdd(DateInterval.Day, 1, endDate).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))

        Return dataReporting.GetDataTableReport(String.Format(SQL, sDate, eDate))
    End Function

    Public Shared Function GetItemSales(ByVal StartDate As Date, ByVal EndDate As Date) As DataTable
        Uow = New UnitOfWork(XpoDefault.DataLayer)
        Return ItemSales(StartDate, EndDate)
    End Function

    ''' <summary>
    ''' Exports each grid row's GL transaction as an item invoice. The rows are resolved against
    ''' type-2 transactions from StartDate up to, but not including, the day after EndDate.
    ''' </summary>
    Public Shared Function ExportItemSales(ByVal dv As DataView, ByVal StartDate As Date, ByVal EndDate As Date) As String
        Dim errors As New System.Text.StringBuilder("")
        Dim dt As DataTable = dv.ToTable
        If dt.Rows.Count <= 0 Then Return "No Sales exist in the list"

        _xpcInvoices = New XPCollection(Of GeneralLedger)(Uow, (GeneralLedger.Fields.GLTransactionDateTime >= StartDate) And
                     (GeneralLedger.Fields.GLTransactionDateTime < EndDate.AddDays(1)) And
                     (GeneralLedger.Fields.GLTransactionTypeID = 2))

        If _myobItems Is Nothing Then LoadMYOBItems()
        ' Loading the item and invoice caches before the loop means each row is matched in memory
        ' rather than with its own paged fetch.
        If _myobItemInvoices Is Nothing Then LoadMYOBItemInvoices()

        Dim recordError As String = ""
        For Each dr As DataRow In dt.Rows
            recordError = ""
            ' A GLGUID outside the range or of another type looks up Nothing. GetMYOBItemInvoice
            ' returns Nothing at once for that row and adds no error.
            Dim gl As GeneralLedger = _xpcInvoices.Lookup(dr("GLGUID"))
            ' GetMYOBItemInvoice rethrows non-404 errors from its first fetch outside its own Try,
            ' and this loop has no Try either, so such an error ends the whole export.
            GetMYOBItemInvoice(gl, recordError)
            If recordError.Trim <> "" AndAlso errors.ToString.Contains(recordError.Trim) = False Then errors.AppendLine(recordError.Trim)
        Next
        Return errors.ToString.Trim
    End Function

    ''' <summary>
    ''' Pages every item invoice into the cache. Paging stops once a page comes back with no
    ''' NextPageLink. The cache reflects the file at load time until ClearData empties it.
    ''' </summary>
    Public Shared Sub LoadMYOBItemInvoices()
        If _itemInvoiceService Is Nothing Then
            _itemInvoiceService = New ItemInvoiceService(_configMyob, Nothing, _oAuthKeyService)
        End If

        If _myobItemInvoices Is Nothing Then
            _currentPage = 1
            _myobItemInvoices = New List(Of ItemInvoice)
            ' The query string carries the financial-year start as the Date bound (for example
            ' 2023-07-01), orders by Date, and sets $skip from the shared page cursor.
            Dim filter As String = String.Format("filter=Date ge '{0}'&$top={1}&$skip={2}&$orderby=Date", _myobFinYearStartDate.ToString("yyyy-MM-dd"), _pageSize, _pageSize * (_currentPage - 1))
            Dim invoices = _itemInvoiceService.GetRange(_companyFile, filter, credentials:=_credentials)
            For Each i In invoices.Items
                _myobItemInvoices.Add(i)
            Next

            While Not IsNothing(invoices.NextPageLink)
                _currentPage = _currentPage + 1
                filter = String.Format("filter=Date ge '{0}'&$top={1}&$skip={2}&$orderby=Date", _myobFinYearStartDate.ToString("yyyy-MM-dd"), _pageSize, _pageSize * (_currentPage - 1))
                invoices = _itemInvoiceService.GetRange(_companyFile, filter, credentials:=_credentials)
                For Each i In invoices.Items
                    _myobItemInvoices.Add(i)
                Next
            End While
        End If
    End Sub

    ''' <summary>
    ''' Finds, creates, updates or deletes the remote item invoice for one GL transaction, and
    ''' returns the remote invoice (Nothing when there is none or it was deleted). Errors inside the
    ''' main Try are appended to recordError. Line RowIDs are stored on InvoicesItems so payment
    ''' lines can refer to them later.
    ''' </summary>
    Public Shared Function GetMYOBItemInvoice(ByVal mpGeneralLedger As GeneralLedger, ByRef recordError As String, Optional ByVal notificationMsg As String = "") As ItemInvoice
        Dim myobInvoice As ItemInvoice = Nothing
        If mpGeneralLedger Is Nothing Then Return myobInvoice

        If _itemInvoiceService Is Nothing Then _itemInvoiceService = New ItemInvoiceService(_configMyob, Nothing, _oAuthKeyService)
        If _myobItemInvoices Is Nothing Then LoadMYOBItemInvoices()

        ' A stored GUID is trusted first. A 404 clears the result so the number lookup below takes
        ' over, while any other communication error is rethrown to the caller.
        If mpGeneralLedger.MYOBGUID <> Guid.Empty Then
            Try
                myobInvoice = _itemInvoiceService.[Get](_companyFile, mpGeneralLedger.MYOBGUID, credentials:=_credentials)
            Catch e As ApiCommunicationException
                If (e.StatusCode = HttpStatusCode.NotFound) Then
                    myobInvoice = Nothing
                Else
                    Throw e
                End If
            End Try
        End If

        If myobInvoice Is Nothing Then
            mpGeneralLedger.MYOBGUID = Guid.Empty
            ' The number is "I-" plus the GLID, cut to 8 characters. GLID 5012 gives "I-5012", and
            ' GLID 1234567 gives "I-123456". The customer UID must match too, so a client with no
            ' stored MYOBGUID matches no invoice.
            myobInvoice = _myobItemInvoices.FirstOrDefault(Function(r) r.Number.ToString = Left("I-" & mpGeneralLedger.GLID.ToString(), 8) AndAlso r.Customer.UID = mpGeneralLedger.Client.MYOBGUID)
            ' An invoice numbered with the bare GLID is also accepted. The number check further
            ' down then renames it to the "I-" form.
            If myobInvoice Is Nothing Then myobInvoice = _myobItemInvoices.FirstOrDefault(Function(r) r.Number.ToString = mpGeneralLedger.GLID.ToString() AndAlso r.Customer.UID = mpGeneralLedger.Client.MYOBGUID)
        End If

        Try
            Dim modifiedInvoice As Boolean
            Dim oldTotalAmount As Decimal

            If myobInvoice IsNot Nothing Then
                mpGeneralLedger.MYOBGUID = myobInvoice.UID
                ' Accounting line i is paired with InvoicesItems(i) by position, so both lists
                ' must keep the same order for the stored RowIDs to be correct; a line removed
                ' locally leaves the extra accounting lines unpaired until the invoice is rebuilt.
                For i As Integer = 0 To Math.Min(myobInvoice.Lines.Count, mpGeneralLedger.InvoicesItems.Count) - 1
                    If mpGeneralLedger.InvoicesItems(i).InvoiceItemMYOBRowID <> myobInvoice.Lines(i).RowID Then
                        mpGeneralLedger.InvoicesItems(i).InvoiceItemMYOBRowID = myobInvoice.Lines(i).RowID
                    End If
                Next
                ' Commits the GUID and RowID pairings before any early return, so they are saved
                ' even when nothing is sent.
                Uow.CommitChanges()

                ' Invoices dated before the financial-year start or the lock date are returned as
                ' found. Their RowIDs are synced, but nothing is sent.
                If myobInvoice.Date < _myobFinYearStartDate Or myobInvoice.Date < _myobLockPeriodPriorTo Then Return myobInvoice

                ' No change is needed when the totals agree to the cent, the status is not 5 or 6,
                ' and the number already has the "I-" form. For example, 110.004 and 110.00 both
                ' round to 110.00.
                If Math.Round(mpGeneralLedger.InvoiceGrandTotal, 2) = Math.Round(myobInvoice.TotalAmount, 2) AndAlso
                   mpGeneralLedger.InvoiceStatus <> 5 AndAlso mpGeneralLedger.InvoiceStatus <> 6 Then
                    If myobInvoice.Number = Left("I-" & mpGeneralLedger.GLID.ToString, 8) Then Return myobInvoice
                End If
            Else
                ' With no remote invoice, a status 5 or 6 transaction needs nothing and returns
                ' Nothing. So does one dated before the financial-year start or the lock date.
                If mpGeneralLedger.InvoiceStatus = 5 Or mpGeneralLedger.InvoiceStatus = 6 Then Return myobInvoice
                If mpGeneralLedger.GLTransactionDateTime.Date < _myobFinYearStartDate Or mpGeneralLedger.GLTransactionDateTime.Date < _myobLockPeriodPriorTo Then Return myobInvoice
            End If

            If notificationMsg <> "" Then
                notificationMsg &= Environment.NewLine & "Exporting the Invoice No.: " & mpGeneralLedger.GLID.ToString
            Else
                notificationMsg = "Exporting the Invoice No.: " & mpGeneralLedger.GLID.ToString
            End If
            modifiedInvoice = False
            MYOBNotificationDelegate.Invoke(notificationMsg)

            If myobInvoice Is Nothing Then myobInvoice = New ItemInvoice()
            ' A new invoice has a TotalAmount of 0, so oldTotalAmount is 0 and the update test at
            ' 451 only applies to invoices that already existed.
            oldTotalAmount = myobInvoice.TotalAmount

            ' Lines are rebuilt only when the totals differ. An existing invoice with a matching
            ' total keeps its lines and may only be renumbered below.
            If Math.Round(mpGeneralLedger.InvoiceGrandTotal, 2) <> Math.Round(myobInvoice.TotalAmount, 2) Then
                myobInvoice.InvoiceType = InvoiceLayoutType.Item
                myobInvoice.Number = Left("I-" & mpGeneralLedger.GLID.ToString, 8)
                myobInvoice.Date = mpGeneralLedger.GLTransactionDateTime.ToString
                myobInvoice.Customer = GetMYOBCustomerLink(mpGeneralLedger.Client.FriendlyClientID, recordError, notificationMsg)
                ' Any positive GST on the lines marks the prices as tax-exclusive, so tax is added
                ' on top. If every line has zero GST, the invoice is marked tax-inclusive.
                If mpGeneralLedger.InvoicesItems.Sum(Function(r) r.InvoiceItemGSTTotal) > 0 Then
                    myobInvoice.IsTaxInclusive = False
                Else
                    myobInvoice.IsTaxInclusive = True
                End If

                Dim subTotal As Decimal = 0
                Dim totalTax As Decimal = 0
                Dim linesArray As ArrayList = New ArrayList()

                For Each invoiceItem As InvoicesItems In mpGeneralLedger.InvoicesItems
                    ' The item link can create a missing remote item through GetMYOBItem. The tax
                    ' code is resolved from the item's GST code, and any failure in either is
                    ' appended to recordError.
                    Dim line As ItemInvoiceLine = New ItemInvoiceLine() With {
                        .Type = InvoiceLineType.Transaction,
                        .ShipQuantity = Math.Round(invoiceItem.ItemQuantity, 2),
                        .Item = GetMYOBItemLink(invoiceItem.ItemGUID, recordError, notificationMsg),
                        .Description = Left((invoiceItem.InvoiceItemCode & " " & invoiceItem.InvoiceItemDescription).Trim, 255),
                        .UnitPrice = Math.Round(invoiceItem.InvoiceItemSellPrice, 2),
                        .TaxCode = GetMYOBTaxCodeLink(GetGSTCodeGUID(invoiceItem.ItemGUID), recordError)
                    }
                    ' ItemDiscount is turned into a percentage of the unit price. For example,
                    ' price 50.00 with discount 5.00 gives 10.00 percent. A zero or negative price
                    ' gives 0 percent rather than dividing by zero.
                    Dim discount As Decimal = Math.Round(invoiceItem.ItemDiscount, 2)
                    If invoiceItem.InvoiceItemSellPrice > 0 Then
                        line.DiscountPercent = Math.Round(discount / Math.Round(invoiceItem.InvoiceItemSellPrice, 2) * 100, 2, MidpointRounding.AwayFromZero)
                    Else
                        line.DiscountPercent = 0
                    End If
                    ' The line total is quantity times price, less the discount percentage. For
                    ' example, quantity 2 at 50.00 less 10 percent gives 100.00 - 10.00 = 90.00.
                    line.Total = Math.Round(line.ShipQuantity * Math.Round(invoiceItem.InvoiceItemSellPrice, 2) -
                                            line.ShipQuantity * Math.Round(invoiceItem.InvoiceItemSellPrice, 2) * (line.DiscountPercent / 100), 2, MidpointRounding.AwayFromZero)
                    linesArray.Add(line)
                    ' Per-unit GST is rounded to the cent, then multiplied by the quantity. For
                    ' example, GST 4.50 times quantity 2 adds 9.00, so with the 90.00 line the
                    ' invoice total is 99.00.
                    totalTax += Math.Round(Math.Round(invoiceItem.ItemGSTAmount, 2) * invoiceItem.ItemQuantity, 2)
                    subTotal += line.Total
                Next

                ' The lines keep the order of InvoicesItems. The RowID pairing by position, both
                ' above and after the save, depends on that order.
                myobInvoice.Lines = DirectCast(linesArray.ToArray(GetType(ItemInvoiceLine)), ItemInvoiceLine())
                myobInvoice.Subtotal = Math.Round(subTotal, 2)
                myobInvoice.TotalTax = Math.Round(totalTax, 2)
                myobInvoice.TotalAmount = Math.Round(myobInvoice.Subtotal + myobInvoice.TotalTax, 2)
                ' The salesperson comes from the practitioner's user record. GetMYOBEmployeeLink
                ' may create a remote employee for it.
                myobInvoice.Salesperson = GetMYOBEmployeeLink(mpGeneralLedger.GLPractitionerID)
            End If

            ' Renumbering on its own marks the invoice as modified, so a bare-GLID invoice with a
            ' correct total is still sent as an update.
            If myobInvoice.Number <> Left("I-" & mpGeneralLedger.GLID.ToString, 8) Then
                myobInvoice.Number = Left("I-" & mpGeneralLedger.GLID.ToString, 8)
                modifiedInvoice = True
            End If

            If myobInvoice.UID = Guid.Empty Then
                ' IgnoreWarnings lets the insert go through when the file only raises warnings.
                Dim invoiceMYOBId As String = _itemInvoiceService.Insert(_companyFile, myobInvoice, _credentials, ErrorLevel.IgnoreWarnings)
                If invoiceMYOBId IsNot Nothing Then
                    ' The insert returns the new resource location, and the text after its last
                    ' slash is parsed as the invoice GUID.
                    mpGeneralLedger.MYOBGUID = New Guid(invoiceMYOBId.Substring(invoiceMYOBId.LastIndexOf("/") + 1))
                    myobInvoice.UID = mpGeneralLedger.MYOBGUID
                    ' Fetched again for the RowIDs the file gave the lines.
                    myobInvoice = _itemInvoiceService.[Get](_companyFile, mpGeneralLedger.MYOBGUID, credentials:=_credentials)

                    ' Pairs RowIDs by position. InvoicesItems needs at least as many entries as
                    ' the returned lines, or the index throws and is reported as an error.
                    For i As Integer = 0 To myobInvoice.Lines.Count - 1
                        If mpGeneralLedger.InvoicesItems(i).InvoiceItemMYOBRowID <> myobInvoice.Lines(i).RowID Then
                            mpGeneralLedger.InvoicesItems(i).InvoiceItemMYOBRowID = myobInvoice.Lines(i).RowID
                        End If
                    Next

                    ' The history entry and GUID are committed before the invoice is added to the
                    ' cache. A payment exported in the same run then finds the invoice without
                    ' reloading.
                    mpGeneralLedger.GLHistory = TransactionHistoryFormatter.TransactionEdited(mpGeneralLedger.GLHistory, AppLoggedInUser.UserFirstLastName, mpGeneralLedger.GLAmount.ToString, "The invoice has been exported to MYOB")
                    Uow.CommitChanges()
                    _myobItemInvoices.Add(myobInvoice)
                End If
            Else
                ' The invoice is updated when the local total differs from the total it had before
                ' the rebuild, or when it was renumbered. It is fetched again afterwards to pick
                ' up the new RowIDs.
                If Math.Round(mpGeneralLedger.InvoiceGrandTotal, 2) <> Math.Round(oldTotalAmount, 2) Or modifiedInvoice Then
                    _itemInvoiceService.Update(_companyFile, myobInvoice, _credentials, ErrorLevel.IgnoreWarnings)
                    myobInvoice = _itemInvoiceService.[Get](_companyFile, mpGeneralLedger.MYOBGUID, credentials:=_credentials)

                    For i As Integer = 0 To myobInvoice.Lines.Count - 1
                        If mpGeneralLedger.InvoicesItems(i).InvoiceItemMYOBRowID <> myobInvoice.Lines(i).RowID Then
                            mpGeneralLedger.InvoicesItems(i).InvoiceItemMYOBRowID = myobInvoice.Lines(i).RowID
                        End If
                    Next

                    mpGeneralLedger.GLHistory = TransactionHistoryFormatter.TransactionEdited(mpGeneralLedger.GLHistory, AppLoggedInUser.UserFirstLastName, mpGeneralLedger.GLAmount.ToString, "The invoice has been exported to MYOB")
                End If

                ' A status 5 or 6 invoice is deleted only when no payment has been recorded on it
                ' and the file allows changes. The local GUID is cleared, and Nothing is returned.
                If mpGeneralLedger.InvoiceStatus = 5 Or mpGeneralLedger.InvoiceStatus = 6 Then
                    If Not myobInvoice.LastPaymentDate.HasValue AndAlso Not _myobTransactionsCannotBeChangedMustBeReversed Then
                        _itemInvoiceService.Delete(_companyFile, myobInvoice.UID, _credentials, ErrorLevel.IgnoreWarnings)
                        ' Removes the cache entry whichever object was held, because after the
                        ' fetch at 453 the invoice in hand may not be the one stored in the list.
                        _myobItemInvoices.Remove(myobInvoice)
                        _myobItemInvoices.Remove(_myobItemInvoices.FirstOrDefault(Function(r) r.Number.ToString = Left("I-" & mpGeneralLedger.GLID.ToString(), 8) AndAlso r.Customer.UID = mpGeneralLedger.Client.MYOBGUID))
                        mpGeneralLedger.MYOBGUID = Guid.Empty
                        myobInvoice = Nothing
                        mpGeneralLedger.GLHistory = TransactionHistoryFormatter.TransactionEdited(mpGeneralLedger.GLHistory, AppLoggedInUser.UserFirstLastName, mpGeneralLedger.GLAmount.ToString, "The invoice has been deleted in MYOB")
                    End If
                End If
                ' A single commit saves the GUID, the RowIDs and the history text for both the
                ' update and the delete paths.
                Uow.CommitChanges()
            End If

        Catch ex As ApiValidationException
            Dim sb As New System.Text.StringBuilder("")
            For Each err As [Error] In ex.Errors
                sb.AppendLine($"{err.AdditionalDetails}: {err.Message}")
            Next
            recordError &= $"Invoice No. {mpGeneralLedger.GLID}{Environment.NewLine}{sb.ToString.Trim}{Environment.NewLine}"
        Catch ex As ApiCommunicationException
            Dim AdditionalDetails As String = ""
            If ex.InnerException IsNot Nothing Then AdditionalDetails = ex.InnerException.Message & Environment.NewLine
            recordError &= $"Invoice No. {mpGeneralLedger.GLID}{Environment.NewLine}{AdditionalDetails}{Environment.NewLine}"
        Catch ex As Exception
            recordError &= $"Invoice No. {mpGeneralLedger.GLID}{Environment.NewLine}{ex.Message}{Environment.NewLine}"
        End Try

        Return myobInvoice
    End Function

#End Region

#Region " Export GL Payments "

    ''' <summary>
    ''' Pages every customer payment into the cache, using the same Date bound and paging as the
    ''' invoice loader. CreateMYOBCustomerPayment searches this cache by receipt number.
    ''' </summary>
    Public Shared Sub LoadMYOBCustomerPayments()
        If _customerPaymentService Is Nothing Then
            _customerPaymentService = New CustomerPaymentService(_configMyob, Nothing, _oAuthKeyService)
        End If

        If _myobCustomerPayments Is Nothing Then
            _currentPage = 1
            _myobCustomerPayments = New List(Of CustomerPayment)

            Dim filter As String = String.Format("filter=Date ge '{0}'&$top={1}&$skip={2}&$orderby=Date", _myobFinYearStartDate.ToString("yyyy-MM-dd"), _pageSize, _pageSize * (_currentPage - 1))
            Dim paymentPage = _customerPaymentService.GetRange(_companyFile, filter, credentials:=_credentials)
            For Each p In paymentPage.Items
                _myobCustomerPayments.Add(p)
            Next

            While Not IsNothing(paymentPage.NextPageLink)
                _currentPage = _currentPage + 1
                filter = String.Format("filter=Date ge '{0}'&$top={1}&$skip={2}&$orderby=Date", _myobFinYearStartDate.ToString("yyyy-MM-dd"), _pageSize, _pageSize * (_currentPage - 1))
                paymentPage = _customerPaymentService.GetRange(_companyFile, filter, credentials:=_credentials)
                For Each p In paymentPage.Items
                    _myobCustomerPayments.Add(p)
                Next
            End While
        End If
    End Sub

    ''' <summary>
    ''' Pages credit refunds into the cache. CreateMYOBRefundPayment searches it by "R-" number and
    ''' customer.
    ''' </summary>
    Public Shared Sub LoadMYOBCreditRefunds()
        If _creditRefundService Is Nothing Then
            _creditRefundService = New CreditRefundService(_configMyob, Nothing, _oAuthKeyService)
        End If

        If _myobCreditRefunds Is Nothing Then
            _currentPage = 1
            _myobCreditRefunds = New List(Of CreditRefund)

            Dim filter As String = String.Format("filter=Date ge '{0}'&$top={1}&$skip={2}&$orderby=Date", _myobFinYearStartDate.ToString("yyyy-MM-dd"), _pageSize, _pageSize * (_currentPage - 1))
            Dim refunds = _creditRefundService.GetRange(_companyFile, filter, credentials:=_credentials)
            For Each r In refunds.Items
                _myobCreditRefunds.Add(r)
            Next

            While Not IsNothing(refunds.NextPageLink)
                _currentPage = _currentPage + 1
                filter = String.Format("filter=Date ge '{0}'&$top={1}&$skip={2}&$orderby=Date", _myobFinYearStartDate.ToString("yyyy-MM-dd"), _pageSize, _pageSize * (_currentPage - 1))
                refunds = _creditRefundService.GetRange(_companyFile, filter, credentials:=_credentials)
                For Each r In refunds.Items
                    _myobCreditRefunds.Add(r)
                Next
            End While
        End If
    End Sub

    ''' <summary>
    ''' Pages service invoices into the cache. Both credit paths search it by "P-" number and
    ''' customer.
    ''' </summary>
    Public Shared Sub LoadMYOBServiceInvoices()
        If _serviceInvoiceService Is Nothing Then
            _serviceInvoiceService = New ServiceInvoiceService(_configMyob, Nothing, _oAuthKeyService)
        End If

        If _myobServiceInvoices Is Nothing Then
            _currentPage = 1
            _myobServiceInvoices = New List(Of ServiceInvoice)
            Dim filter As String = String.Format("filter=Date ge '{0}'&$top={1}&$skip={2}&$orderby=Date", _myobFinYearStartDate.ToString("yyyy-MM-dd"), _pageSize, _pageSize * (_currentPage - 1))
            Dim invoices = _serviceInvoiceService.GetRange(_companyFile, filter, credentials:=_credentials)
            For Each i In invoices.Items
                _myobServiceInvoices.Add(i)
            Next

            While Not IsNothing(invoices.NextPageLink)
                _currentPage = _currentPage + 1
                filter = String.Format("filter=Date ge '{0}'&$top={1}&$skip={2}&$orderby=Date", _myobFinYearStartDate.ToString("yyyy-MM-dd"), _pageSize, _pageSize * (_currentPage - 1))
                invoices = _serviceInvoiceService.GetRange(_companyFile, filter, credentials:=_credentials)
                For Each i In invoices.Items
                    _myobServiceInvoices.Add(i)
                Next
            End While
        End If
    End Sub
    ''' <summary>
    ''' Export GL Payments to MYOB
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <returns>Error lines</returns>
    ''' <remarks></remarks>
    Public Shared Function ExportPayments(ByVal dv As DataView, ByVal StartDate As Date, ByVal EndDate As Date) As String
        Dim errors As New System.Text.StringBuilder("")
        Dim dt As DataTable = dv.ToTable
        If dt.Rows.Count <= 0 Then Return "No Payments exist in the list"
        Dim recordError As String = ""


        ' Payment rows are resolved only among type-1 transactions inside the chosen date range.
        _xpcPayments = New XPCollection(Of GeneralLedger)(Uow, (GeneralLedger.Fields.GLTransactionDateTime >= StartDate) And
                     (GeneralLedger.Fields.GLTransactionDateTime < EndDate.AddDays(1)) And
                     (GeneralLedger.Fields.GLTransactionTypeID = 1))

        _xpcInvoices = New XPCollection(Of GeneralLedger)(Uow, (GeneralLedger.Fields.GLTransactionDateTime >= _myobFinYearStartDate) And
                        (GeneralLedger.Fields.GLTransactionTypeID = 2))

        _xpcRefunds = New XPCollection(Of GeneralLedger)(Uow, (GeneralLedger.Fields.GLTransactionDateTime >= _myobFinYearStartDate) And
                        (GeneralLedger.Fields.GLTransactionTypeID = 3))

        _xpcItems = New XPCollection(Of Items)(Uow, CriteriaOperator.Parse("Not IsNullOrEmpty(AccountingItemCode)"))

        ' Every cache the three paths need is loaded up front, so one export run works against a
        ' single snapshot of the file.
        If _myobItems Is Nothing Then LoadMYOBItems()
        If _myobItemInvoices Is Nothing Then LoadMYOBItemInvoices()
        If _myobServiceInvoices Is Nothing Then LoadMYOBServiceInvoices()
        If _myobCustomerPayments Is Nothing Then LoadMYOBCustomerPayments()
        If _myobCreditRefunds Is Nothing Then LoadMYOBCreditRefunds()


        Dim gl As GeneralLedger = Nothing
        Dim recordNotification As String = ""


        For Each dr As DataRow In dt.Rows
            recordNotification = "Exporting the Payment No.: " & dr("Payment ID No.").ToString
            MYOBNotificationDelegate.Invoke(recordNotification)
            recordError = ""
            ' The grid value is parsed into a Guid for the key lookup. A row that is not a type-1
            ' transaction in range is skipped without error.
            gl = _xpcPayments.Lookup(New Guid(dr("GLGUID").ToString))
            If gl Is Nothing Then Continue For
            If dr("TransactionType").ToString.ToLower = "refund" Then
                ' The refund and credit paths return their error text, which replaces recordError.
                ' The invoice path appends to recordError by reference instead.
                recordError = CreateMYOBRefundPayment(gl, recordError, recordNotification)
                If recordError.Trim <> "" AndAlso errors.ToString.Contains(recordError.Trim) = False Then errors.AppendLine(recordError.Trim)
            ElseIf dr("TransactionType").ToString.ToLower = "invoice" Then
                CreateMYOBCustomerPayment(gl, recordError, recordNotification)
                If recordError.Trim <> "" AndAlso errors.ToString.Contains(recordError.Trim) = False Then errors.AppendLine(recordError.Trim)
            ElseIf dr("TransactionType").ToString.ToLower = "payment" Then
                recordError = CreateMYOBPayment(gl, recordError, recordNotification)
                If recordError.Trim <> "" AndAlso errors.ToString.Contains(recordError.Trim) = False Then errors.AppendLine(recordError.Trim)
            End If
        Next
        Return errors.ToString.Trim
    End Function

    ''' <summary>
    ''' Exports one payment as a customer payment that applies amounts to its invoices. Each invoice
    ''' is exported first through GetMYOBItemInvoice. An existing payment whose total no longer
    ''' agrees is replaced by deleting it and inserting a new one. Errors go into recordError.
    ''' </summary>
    Public Shared Function CreateMYOBCustomerPayment(ByVal mpGeneralLedger As GeneralLedger, ByRef recordError As String, Optional ByVal notificationMsg As String = "") As CustomerPayment
        Dim MyobCustomerPayment As CustomerPayment = Nothing
        Try

            MYOBNotificationDelegate.Invoke("Exporting the Payment No.: " & mpGeneralLedger.GLID.ToString)
            If _customerPaymentService Is Nothing Then _customerPaymentService = New CustomerPaymentService(_configMyob, Nothing, _oAuthKeyService)

            If mpGeneralLedger.MYOBGUID <> Guid.Empty Then
                Try
                    MyobCustomerPayment = _customerPaymentService.[Get](_companyFile, mpGeneralLedger.MYOBGUID, credentials:=_credentials)
                Catch e As ApiCommunicationException
                    If (e.StatusCode = HttpStatusCode.NotFound) Then
                        MyobCustomerPayment = Nothing
                    Else
                        Throw e
                    End If
                End Try
            End If

            If MyobCustomerPayment Is Nothing Then
                mpGeneralLedger.MYOBGUID = Guid.Empty
                ' The receipt number is "P-" plus the GLID, cut to 8 characters (GLID 777 gives
                ' "P-777"). The bare GLID is also accepted, and the customer UID has to match.
                MyobCustomerPayment = _myobCustomerPayments.FirstOrDefault(Function(r) r.ReceiptNumber.ToString = Left("P-" & mpGeneralLedger.GLID.ToString(), 8) AndAlso r.Customer.UID = mpGeneralLedger.Client.MYOBGUID)
                If MyobCustomerPayment Is Nothing Then MyobCustomerPayment = _myobCustomerPayments.FirstOrDefault(Function(r) r.ReceiptNumber.ToString = mpGeneralLedger.GLID.ToString() AndAlso r.Customer.UID = mpGeneralLedger.Client.MYOBGUID)
            End If

            Dim oldExportPayment As Boolean = False
            Dim MYOBPaidAmount As Decimal = 0
            ' Sums the allocations that point at type-2 transactions, each rounded to the cent.
            ' For example, 100.00 and 50.25 give 150.25, the total the remote payment must already
            ' have to be left alone.
            For Each Lines As GeneralLedgerPayment In mpGeneralLedger.GeneralLedgerInvoices
                If Lines.GLPaymentForGLGUID.GLTransactionTypeID = 2 Then MYOBPaidAmount += Math.Round(Lines.AmountPaid, 2)
            Next

            If MyobCustomerPayment IsNot Nothing Then
                mpGeneralLedger.MYOBGUID = MyobCustomerPayment.UID

                ' A RowID is stored only when the allocation at the same position targets an
                ' invoice and the remote line carries that invoice's "I-" number.
                For i As Integer = 0 To MyobCustomerPayment.Invoices.Count - 1
                    If mpGeneralLedger.GeneralLedgerInvoices(i).GLPaymentForGLGUID.GLTransactionTypeID = 2 AndAlso _
                                mpGeneralLedger.GeneralLedgerInvoices(i).GeneralLedgerPaymentMYOBRowID <> MyobCustomerPayment.Invoices(i).RowID Then
                        If MyobCustomerPayment.Invoices(i).Number = Left("I-" & mpGeneralLedger.GeneralLedgerInvoices(i).GLPaymentForGLGUID.GLID.ToString, 8) Then
                            mpGeneralLedger.GeneralLedgerInvoices(i).GeneralLedgerPaymentMYOBRowID = MyobCustomerPayment.Invoices(i).RowID
                        End If
                    End If
                Next
                Uow.CommitChanges()

                ' An exact decimal match returns the payment as it is. Any difference sends it
                ' down the replacement path.
                If MyobCustomerPayment.AmountReceived = MYOBPaidAmount Then
                    Return MyobCustomerPayment
                Else
                    oldExportPayment = True
                End If
            End If

            Dim oldPaymentUID As Guid = Guid.Empty
            If MyobCustomerPayment IsNot Nothing Then
                If oldExportPayment Then
                    ' The old payment is deleted below, only once its replacement is ready to send.
                    oldPaymentUID = MyobCustomerPayment.UID
                    MyobCustomerPayment = Nothing
                End If
            End If

            Dim MyobInvoice As ItemInvoice = Nothing
            If MyobCustomerPayment Is Nothing Then MyobCustomerPayment = New CustomerPayment()

            MyobCustomerPayment.DepositTo = DepositTo.Account
            MyobCustomerPayment.ReceiptNumber = Left("P-" & mpGeneralLedger.GLID.ToString, 8)
            MyobCustomerPayment.Date = mpGeneralLedger.GLTransactionDateTime.ToString
            MyobCustomerPayment.Customer = GetMYOBCustomerLink(mpGeneralLedger.Client.FriendlyClientID, recordError, notificationMsg)
            MyobCustomerPayment.Account = GetMYOBAccountLink(MYOBDepositAccNo, recordError)
            ' The payment method is the local payment type's name, or blank when the type GUID
            ' matches no row.
            MyobCustomerPayment.PaymentMethod = GetMPPaymentType(mpGeneralLedger.GLPaymentTypeGUID)

            Dim linesArray As ArrayList = New ArrayList()
            Dim line As CustomerPaymentLine = Nothing
            ' The allocations that became lines, in the order of the lines.
            Dim paidInvoices As New List(Of GeneralLedgerPayment)
            For Each mpPayment In mpGeneralLedger.GeneralLedgerInvoices
                ' Allocations to status 5 or 6 invoices, and to transactions that are not
                ' invoices, get no line.
                If mpPayment.GLPaymentForGLGUID.InvoiceStatus <> 5 AndAlso mpPayment.GLPaymentForGLGUID.InvoiceStatus <> 6 AndAlso _
                   mpPayment.GLPaymentForGLGUID.GLTransactionTypeID = 2 Then
                    Dim errors As String = ""
                    ' Each invoice is sent or refreshed before it is referenced. Its own errors
                    ' are collected in a separate string, so they can be told apart from
                    ' payment-level errors.
                    MyobInvoice = GetMYOBItemInvoice(mpPayment.GLPaymentForGLGUID, errors, notificationMsg)
                    If MyobInvoice Is Nothing Then
                        recordError &= "Invoice No. " & mpPayment.GLPaymentForGLGUID.GLID.ToString & " is not exist in MYOB." & Environment.NewLine
                        ' Stopping here leaves the remaining allocations unprocessed. The
                        ' non-empty recordError then blocks the whole payment, and any old payment
                        ' is kept.
                        Exit For
                    Else
                        If errors.Trim <> "" Then
                            recordError &= errors.Trim & Environment.NewLine
                            Exit For
                        Else
                            MYOBNotificationDelegate.Invoke("Exporting the Payment No.: " & mpGeneralLedger.GLID.ToString)
                            line = New CustomerPaymentLine() With
                                {
                                    .Type = CustomerPaymentLineType.Invoice,
                                    .Number = MyobInvoice.Number,
                                    .AmountApplied = Math.Round(mpPayment.AmountPaid, 2),
                                    .UID = MyobInvoice.UID
                                }

                            linesArray.Add(line)
                            paidInvoices.Add(mpPayment)
                        End If
                    End If
                End If
            Next

            MyobCustomerPayment.Invoices = DirectCast(linesArray.ToArray(GetType(CustomerPaymentLine)), CustomerPaymentLine())
            ' The amount received is the sum of the lines' AmountApplied. For example, lines of
            ' 100.00 and 50.25 give 150.25.
            MyobCustomerPayment.AmountReceived = 0

            For Each invoiceLine As CustomerPaymentLine In MyobCustomerPayment.Invoices
                MyobCustomerPayment.AmountReceived += invoiceLine.AmountApplied
            Next

            ' recordError also holds any text from the customer and deposit-account lookups above,
            ' so a missing customer or account blocks the send as well.
            If recordError.Trim = "" Then
                ' The old payment is removed with WarningsAsErrors just before the replacement is
                ' inserted, so a warning stops the deletion.
                If oldExportPayment Then _customerPaymentService.Delete(_companyFile, oldPaymentUID, _credentials, ErrorLevel.WarningsAsErrors)
                If MyobCustomerPayment.UID = Guid.Empty Then
                    Dim paymentMYOBId As String = _customerPaymentService.Insert(_companyFile, MyobCustomerPayment, _credentials, ErrorLevel.IgnoreWarnings)
                    If paymentMYOBId IsNot Nothing Then
                        mpGeneralLedger.MYOBGUID = New Guid(paymentMYOBId.Substring(paymentMYOBId.LastIndexOf("/") + 1))
                        ' Fetch the payment again to get the RowIDs the file assigned. They are
                        ' paired by position with the allocations that became lines.
                        MyobCustomerPayment = _customerPaymentService.[Get](_companyFile, mpGeneralLedger.MYOBGUID, credentials:=_credentials)

                        ' Pairs RowIDs with paidInvoices by position. That list holds exactly the
                        ' allocations that became lines, in line order.
                        For i As Integer = 0 To MyobCustomerPayment.Invoices.Count - 1
                            If paidInvoices(i).GeneralLedgerPaymentMYOBRowID <> MyobCustomerPayment.Invoices(i).RowID Then
                                paidInvoices(i).GeneralLedgerPaymentMYOBRowID = MyobCustomerPayment.Invoices(i).RowID
                            End If
                        Next

                        mpGeneralLedger.GLHistory = TransactionHistoryFormatter.TransactionEdited(mpGeneralLedger.GLHistory, MYOBAPI.AppLoggedInUser.UserFirstLastName, mpGeneralLedger.GLAmount.ToString, "The payment has been exported to MYOB")
                        Uow.CommitChanges()
                        _myobCustomerPayments.Add(MyobCustomerPayment)

                        ' Rebuilds the payment collection from the financial-year start rather
                        ' than the chosen range. Later rows in the same export are looked up in
                        ' this wider set.
                        _xpcPayments = New XPCollection(Of GeneralLedger)(Uow, (GeneralLedger.Fields.GLTransactionDateTime >= _myobFinYearStartDate) And
                                        (GeneralLedger.Fields.GLTransactionTypeID = 1))
                        recordError = ""
                    End If
                End If
            Else
                ' Normalizes the collected errors to one trailing newline, so ExportPayments can
                ' compare and append them.
                recordError = recordError.Trim & Environment.NewLine
            End If
        Catch ex As ApiValidationException
            Dim sb As New System.Text.StringBuilder("")
            For Each err As [Error] In ex.Errors
                sb.AppendLine($"{err.AdditionalDetails}: {err.Message}")
            Next
            recordError &= sb.ToString.Trim & Environment.NewLine
        Catch ex As ApiCommunicationException
            Dim AdditionalDetails As String = ex.Message & Environment.NewLine
            If ex.InnerException IsNot Nothing Then AdditionalDetails = ex.InnerException.Message & Environment.NewLine
            recordError &= AdditionalDetails & Environment.NewLine
        Catch ex As Exception
            recordError &= ex.Message & Environment.NewLine
        End Try

        Return MyobCustomerPayment
    End Function


    ''' <summary>
    ''' Exports a refund payment. It first makes a negative service invoice numbered "P-" plus the
    ''' GLID, whose lines credit each refund target. Then it creates one credit refund per target,
    ''' numbered "R-" plus the target's GLID and linked to that service invoice. It returns the
    ''' error text.
    ''' </summary>
    Private Shared Function CreateMYOBRefundPayment(ByVal mpPayment As GeneralLedger, ByRef errors As String, Optional ByVal notificationMsg As String = "") As String

        Try
            If mpPayment Is Nothing Then Return ""
            If _serviceInvoiceService Is Nothing Then _serviceInvoiceService = New ServiceInvoiceService(_configMyob, Nothing, _oAuthKeyService)
            If _myobServiceInvoices Is Nothing Then LoadMYOBServiceInvoices()

            Dim serviceInvoice As ServiceInvoice = Nothing
            serviceInvoice = _myobServiceInvoices.FirstOrDefault(Function(r) r.Number.ToString = Left("P-" & mpPayment.GLID.ToString(), 8) AndAlso r.Customer.UID = mpPayment.Client.MYOBGUID)
            If serviceInvoice Is Nothing Then serviceInvoice = _myobServiceInvoices.FirstOrDefault(Function(r) r.Number.ToString = mpPayment.GLID.ToString() AndAlso r.Customer.UID = mpPayment.Client.MYOBGUID)

            Dim totalServiceAmount As Decimal = 0
            Dim modifiedInvoice As Boolean = False
            ' Only type-3 targets not in status 5 or 6 count. For example, refund targets of 40.00
            ' and 80.00 give a total of 120.00.
            For Each line As GeneralLedgerPayment In mpPayment.GeneralLedgerInvoices
                If line.GLPaymentForGLGUID IsNot Nothing AndAlso line.GLPaymentForGLGUID.InvoiceStatus <> 5 AndAlso line.GLPaymentForGLGUID.InvoiceStatus <> 6 AndAlso _
                    line.GLPaymentForGLGUID.GLTransactionTypeID = 3 Then
                    totalServiceAmount += Math.Round(line.GLPaymentForGLGUID.GLAmount, 2)
                End If
            Next

            Dim ServiceError As String = ""
            If serviceInvoice Is Nothing Then
                serviceInvoice = New ServiceInvoice
                serviceInvoice.Number = Left("P-" & mpPayment.GLID.ToString, 8)
                serviceInvoice.Date = mpPayment.GLTransactionDateTime.ToString
                serviceInvoice.Customer = GetMYOBCustomerLink(mpPayment.Client.FriendlyClientID, ServiceError, notificationMsg)
            End If

            ' The comparison is done on text. A remote total of -120.00 renders as "-120.00" and
            ' matches, so it is left alone. A new invoice's 0 renders as "0" and never matches, so
            ' its lines are built.
            If Math.Round(serviceInvoice.TotalAmount, 2).ToString <> "-" & totalServiceAmount.ToString Then
                Dim linesArray As ArrayList = New ArrayList()
                Dim line As ServiceInvoiceLine = Nothing

                For Each mpPaymentLines In mpPayment.GeneralLedgerInvoices
                    If mpPaymentLines.GLPaymentForGLGUID IsNot Nothing AndAlso _
                        mpPaymentLines.GLPaymentForGLGUID.InvoiceStatus <> 5 AndAlso mpPaymentLines.GLPaymentForGLGUID.InvoiceStatus <> 6 AndAlso _
                        mpPaymentLines.GLPaymentForGLGUID.GLTransactionTypeID = 3 Then
                        ' Each line credits the deposit account with the negative target amount,
                        ' using tax code "FRE". That code must exist in the file, or ServiceError
                        ' collects the failure.
                        line = New ServiceInvoiceLine() With {
                                    .Description = "Credit service for Refund GLID " & mpPaymentLines.GLPaymentForGLGUID.GLID.ToString,
                                    .Total = "-" & Math.Round(mpPaymentLines.GLPaymentForGLGUID.GLAmount, 2).ToString,
                                    .Account = GetMYOBAccountLink(MYOBDepositAccNo, ServiceError)
                                   }
                        line.TaxCode = GetMYOBTaxCodeLink("FRE", ServiceError)
                        linesArray.Add(line)
                    End If
                Next

                serviceInvoice.Lines = DirectCast(linesArray.ToArray(GetType(ServiceInvoiceLine)), ServiceInvoiceLine())
                ' The string totals are converted to Decimal on assignment. The tax is zero and
                ' the invoice is marked tax-inclusive, so the total equals the credited amount.
                serviceInvoice.Subtotal = "-" & totalServiceAmount.ToString
                serviceInvoice.TotalTax = Math.Round(Convert.ToDecimal("0.00"), 2)
                serviceInvoice.TotalAmount = "-" & totalServiceAmount.ToString
                serviceInvoice.IsTaxInclusive = True
                ' Passes user key 0. That yields a salesperson link only if a Users row has key 0,
                ' and Nothing otherwise.
                serviceInvoice.Salesperson = GetMYOBEmployeeLink(0)
                modifiedInvoice = True
                ' Returns before anything is sent. The caller takes this text as the whole error
                ' for the row.
                If ServiceError.Trim <> "" Then Return ServiceError
            End If

            If serviceInvoice.Number <> Left("P-" & mpPayment.GLID.ToString, 8) Then
                serviceInvoice.Number = Left("P-" & mpPayment.GLID.ToString, 8)
                modifiedInvoice = True
            End If

            If serviceInvoice.UID = Guid.Empty Then
                Dim invoiceMYOBId As String = _serviceInvoiceService.Insert(_companyFile, serviceInvoice, _credentials, ErrorLevel.IgnoreWarnings)
                If invoiceMYOBId IsNot Nothing Then
                    serviceInvoice.UID = New Guid(invoiceMYOBId.Substring(invoiceMYOBId.LastIndexOf("/") + 1))
                    serviceInvoice = _serviceInvoiceService.Get(_companyFile, serviceInvoice.UID, credentials:=_credentials)
                    _myobServiceInvoices.Add(serviceInvoice)
                    ServiceError = ""
                End If
            Else
                ' An existing service invoice is updated only when its lines or number changed.
                ' WarningsAsErrors turns file warnings into failures here.
                If modifiedInvoice Then _serviceInvoiceService.Update(_companyFile, serviceInvoice, _credentials, ErrorLevel.WarningsAsErrors)
            End If

            ' The payment is linked to the service invoice only when the payment amount equals the
            ' credited total (for example 120.00 and 120.00) and it has no link yet.
            If serviceInvoice IsNot Nothing AndAlso mpPayment.GLAmount = totalServiceAmount AndAlso mpPayment.MYOBGUID = Guid.Empty Then mpPayment.MYOBGUID = serviceInvoice.UID

            Dim creditRefund As CreditRefund = Nothing
            Dim mpRefund As GeneralLedger = Nothing

            If _creditRefundService Is Nothing Then _creditRefundService = New CreditRefundService(_configMyob, Nothing, _oAuthKeyService)

            For Each mpPaymentLines In mpPayment.GeneralLedgerInvoices
                mpRefund = mpPaymentLines.GLPaymentForGLGUID
                If mpRefund IsNot Nothing AndAlso mpRefund.InvoiceStatus <> 5 AndAlso mpRefund.InvoiceStatus <> 6 AndAlso mpRefund.GLTransactionTypeID = 3 Then
                    creditRefund = Nothing
                    ' A stored refund GUID is tried first. A 404 falls back to the number lookup,
                    ' and other communication errors go to the outer catch.
                    If (mpRefund.MYOBGUID <> Guid.Empty) Then
                        Try
                            creditRefund = _creditRefundService.[Get](_companyFile, mpRefund.MYOBGUID, credentials:=_credentials)
                        Catch e As ApiCommunicationException
                            If (e.StatusCode = HttpStatusCode.NotFound) Then
                                creditRefund = Nothing
                            Else
                                Throw e
                            End If
                        End Try
                    End If

                    If creditRefund Is Nothing Then
                        mpRefund.MYOBGUID = Guid.Empty
                        creditRefund = _myobCreditRefunds.FirstOrDefault(Function(r) r.Number.ToString() = Left("R-" & mpRefund.GLID.ToString(), 8) AndAlso r.Customer.UID = mpRefund.Client.MYOBGUID)
                        If creditRefund Is Nothing Then creditRefund = _myobCreditRefunds.FirstOrDefault(Function(r) r.Number.ToString() = mpRefund.GLID.ToString() AndAlso r.Customer.UID = mpRefund.Client.MYOBGUID)
                    End If

                    If creditRefund IsNot Nothing Then
                        ' A refund carrying another number, such as the bare GLID, is deleted so
                        ' it can be recreated below with the "R-" number. A matching one is linked
                        ' and committed.
                        If creditRefund.Number <> Left("R-" & mpRefund.GLID.ToString, 8) Then
                            _creditRefundService.Delete(_companyFile, creditRefund.UID, _credentials, ErrorLevel.WarningsAsErrors)
                            creditRefund = Nothing
                        Else
                            mpRefund.MYOBGUID = creditRefund.UID
                            Uow.CommitChanges()
                        End If
                    End If

                    If creditRefund Is Nothing Then
                        ' The invoice link is fetched by the service invoice's UID. If that
                        ' invoice cannot be found, the error is added to ServiceError.
                        creditRefund = New CreditRefund With {
                                                         .Invoice = GetMYOBInvoiceLink(serviceInvoice.UID, ServiceError),
                                                         .Customer = GetMYOBCustomerLink(mpRefund.Client.FriendlyClientID, ServiceError),
                                                         .Account = GetMYOBAccountLink(MYOBDepositAccNo, ServiceError)
                                                     }
                        creditRefund.Number = Left("R-" & mpRefund.GLID.ToString, 8)
                        creditRefund.Date = mpRefund.GLTransactionDateTime.ToString
                        creditRefund.Amount = Math.Round(mpRefund.GLAmount, 2)

                        With creditRefund
                            ' The memo reads the customer link name, two spaces, and the invoice
                            ' number. For example: "Last, First:  Credit From P-5012".
                            .Memo = $"{creditRefund.Customer?.Name}:  Credit From {creditRefund.Invoice?.Number}"
                        End With

                        ' Refunds inserted for earlier targets in this loop stay in the file when
                        ' a later target fails its lookups here.
                        If ServiceError.Trim <> "" Then Return ServiceError

                        Dim refundMyobId As String = _creditRefundService.Insert(_companyFile, creditRefund, _credentials, ErrorLevel.IgnoreWarnings)
                        If refundMyobId IsNot Nothing Then
                            ' The new refund's GUID comes from the text after the last slash of
                            ' the returned location. It is committed together with its history
                            ' entry.
                            mpRefund.MYOBGUID = New Guid(refundMyobId.Substring(refundMyobId.LastIndexOf("/") + 1))
                            mpRefund.GLHistory = TransactionHistoryFormatter.TransactionEdited(mpRefund.GLHistory, MYOBAPI.AppLoggedInUser.UserFirstLastName, mpRefund.GLAmount.ToString, "The refund has been exported to MYOB")
                            Uow.CommitChanges()
                            _myobCreditRefunds.Add(creditRefund)
                        End If
                    End If
                End If
            Next

        Catch ex As ApiValidationException
            Dim sb As New System.Text.StringBuilder("")
            For Each err As [Error] In ex.Errors
                errors &= "Payment#" & mpPayment.GLID.ToString & " : " & $"{err.AdditionalDetails}: {err.Message}" & Environment.NewLine
            Next
        Catch ex As ApiCommunicationException
            errors &= "Payment#" & mpPayment.GLID.ToString & " : " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message) & Environment.NewLine
        Catch ex As Exception
            errors &= "Payment#" & mpPayment.GLID.ToString & " : " & ex.Message & Environment.NewLine
        End Try

        Return errors
    End Function

    ''' <summary>
    ''' Exports a plain payment as a one-line negative service invoice numbered "P-" plus the GLID.
    ''' It is only created when none can be found; an existing one is never updated. The method
    ''' returns the error text.
    ''' </summary>
    Private Shared Function CreateMYOBPayment(ByVal mpPayment As GeneralLedger, ByRef errors As String, Optional ByVal notificationMsg As String = "") As String

        Try
            If _serviceInvoiceService Is Nothing Then _serviceInvoiceService = New ServiceInvoiceService(_configMyob, Nothing, _oAuthKeyService)
            If _myobServiceInvoices Is Nothing Then LoadMYOBServiceInvoices()

            Dim serviceInvoice As ServiceInvoice = Nothing
            If mpPayment IsNot Nothing Then
                ' A stored GUID is tried first. On a 404 the link is cleared and the number
                ' lookups below are used instead.
                If (mpPayment.MYOBGUID <> Guid.Empty) Then
                    Try
                        serviceInvoice = _serviceInvoiceService.Get(_companyFile, mpPayment.MYOBGUID, credentials:=_credentials)
                    Catch e As ApiCommunicationException
                        If (e.StatusCode = HttpStatusCode.NotFound) Then
                            mpPayment.MYOBGUID = Guid.Empty
                            serviceInvoice = _myobServiceInvoices.FirstOrDefault(Function(r) r.Number.ToString = Left("P-" & mpPayment.GLID.ToString(), 8) AndAlso r.Customer.UID = mpPayment.Client.MYOBGUID)
                            If serviceInvoice Is Nothing Then serviceInvoice = _myobServiceInvoices.FirstOrDefault(Function(r) r.Number.ToString = mpPayment.GLID.ToString() AndAlso r.Customer.UID = mpPayment.Client.MYOBGUID)
                        Else
                            Throw e
                        End If
                    End Try
                Else
                    serviceInvoice = _myobServiceInvoices.FirstOrDefault(Function(r) r.Number.ToString = Left("P-" & mpPayment.GLID.ToString(), 8) AndAlso r.Customer.UID = mpPayment.Client.MYOBGUID)
                    If serviceInvoice Is Nothing Then serviceInvoice = _myobServiceInvoices.FirstOrDefault(Function(r) r.Number.ToString = mpPayment.GLID.ToString() AndAlso r.Customer.UID = mpPayment.Client.MYOBGUID)
                End If
            End If

            ' A service invoice found by number has its UID saved as the payment's link and
            ' committed straight away.
            If serviceInvoice IsNot Nothing AndAlso mpPayment.MYOBGUID = Guid.Empty Then
                mpPayment.MYOBGUID = serviceInvoice.UID
                Uow.CommitChanges()
            End If

            Dim ServiceError As String = ""
            Dim linesArray As ArrayList = New ArrayList()
            If serviceInvoice Is Nothing Then
                serviceInvoice = New ServiceInvoice
                serviceInvoice.Number = Left("P-" & mpPayment.GLID.ToString, 8)
                serviceInvoice.Date = mpPayment.GLTransactionDateTime.ToString
                serviceInvoice.Customer = GetMYOBCustomerLink(mpPayment.Client.FriendlyClientID, ServiceError, notificationMsg)

                ' The single line credits the deposit account with the negative GL amount under
                ' tax code "FRE". For example, 60.25 becomes a Total of -60.25.
                Dim line As ServiceInvoiceLine = New ServiceInvoiceLine() With {
                                    .Description = "Credit service",
                                    .Total = "-" & Math.Round(mpPayment.GLAmount, 2).ToString,
                                    .Account = GetMYOBAccountLink(MYOBDepositAccNo, ServiceError)
                                   }
                line.TaxCode = GetMYOBTaxCodeLink("FRE", ServiceError)
                linesArray.Add(line)
                serviceInvoice.Lines = DirectCast(linesArray.ToArray(GetType(ServiceInvoiceLine)), ServiceInvoiceLine())
                serviceInvoice.Subtotal = "-" & Math.Round(mpPayment.GLAmount, 2).ToString
                serviceInvoice.TotalTax = Math.Round(Convert.ToDecimal("0.00"), 2)
                serviceInvoice.TotalAmount = "-" & Math.Round(mpPayment.GLAmount, 2).ToString
                serviceInvoice.IsTaxInclusive = True
                serviceInvoice.Salesperson = GetMYOBEmployeeLink(0)

                ' A missing customer, account or tax code returns the collected text before
                ' anything is sent.
                If ServiceError.Trim <> "" Then Return ServiceError

                Dim serviceInvoiceMYOBId As String = _serviceInvoiceService.Insert(_companyFile, serviceInvoice, _credentials, ErrorLevel.IgnoreWarnings)
                If serviceInvoiceMYOBId IsNot Nothing Then
                    mpPayment.MYOBGUID = New Guid(serviceInvoiceMYOBId.Substring(serviceInvoiceMYOBId.LastIndexOf("/") + 1))
                    serviceInvoice.UID = mpPayment.MYOBGUID
                    mpPayment.GLHistory = TransactionHistoryFormatter.TransactionEdited(mpPayment.GLHistory, MYOBAPI.AppLoggedInUser.UserFirstLastName, mpPayment.GLAmount.ToString, "The payment has been exported to MYOB")
                    Uow.CommitChanges()
                    ' The invoice is fetched again after the commit, so the cached copy carries
                    ' what the file stored.
                    serviceInvoice = _serviceInvoiceService.[Get](_companyFile, mpPayment.MYOBGUID, credentials:=_credentials)
                    _myobServiceInvoices.Add(serviceInvoice)
                    ServiceError = ""
                End If
            End If

        Catch ex As ApiValidationException
            Dim sb As New System.Text.StringBuilder("")
            For Each err As [Error] In ex.Errors
                errors &= "Payment#" & mpPayment.GLID.ToString & " : " & $"{err.AdditionalDetails}: {err.Message}" & Environment.NewLine
            Next
        Catch ex As ApiCommunicationException
            errors &= "Payment#" & mpPayment.GLID.ToString & " : " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message) & Environment.NewLine
        Catch ex As Exception
            errors &= "Payment#" & mpPayment.GLID.ToString & " : " & ex.Message & Environment.NewLine
        End Try

        Return errors
    End Function

    ''' <summary>
    ''' Looks up the local payment type's name in a fresh unit of work on each call, filtering the
    ''' loaded types in memory. An unknown GUID gives a blank string.
    ''' </summary>
    Private Shared Function GetMPPaymentType(ByVal paymentTypeGuid As Guid) As String
        Dim paymentType As String = ""
        Dim mpPaymentType As PaymentTypes = New XPCollection(Of PaymentTypes)(New UnitOfWork(XpoDefault.DataLayer)).
        FirstOrDefault(Function(r) (r.PaymentTypeGUID = paymentTypeGuid))

        If mpPaymentType IsNot Nothing Then paymentType = mpPaymentType.PaymentType
        Return paymentType
    End Function

    ''' <summary>
    ''' Runs MP_MYOBPAYMENTS for a deposit account and date range. Single quotes in the account
    ''' number are doubled, so "12'3" is passed as '12''3'. A Nothing account is passed as an empty
    ''' literal.
    ''' </summary>
    Private Shared Function Payments(ByVal accNo As String, ByVal startDate As Date, ByVal endDate As Date) As DataTable
        Dim sqlString As String = "EXEC MP_MYOBPAYMENTS '{0}', {1}, {2}"
        Dim dataReporting As DataTableBuilder = New DataTableBuilder

        Dim sDate = String.Format("{{ts '{0}'}}", startDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
        ' Adds one day to the end date, matching ItemSales, so the whole end date is included.
        Dim eDate = String.Format("{{ts '{0}'}}", DateAdd(DateInterval.Day, 1, endDate).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))

        Return dataReporting.GetDataTableReport(String.Format(sqlString, If(accNo, "").Replace("'", "''"), sDate, eDate))
    End Function

    Public Shared Function GetPayments(ByVal DepositAccountNo As String, ByVal StartDate As Date, ByVal EndDate As Date) As DataTable
        Uow = New UnitOfWork(XpoDefault.DataLayer)
        Return Payments(DepositAccountNo, StartDate, EndDate)
    End Function


#End Region

#Region " MYOB Account Link "

    ''' <summary>
    ''' Builds an account link by exact DisplayID match. A missing account appends an error line and
    ''' returns Nothing.
    ''' </summary>
    Private Shared Function GetMYOBAccountLink(ByVal AccountId As String, Optional ByRef errors As String = "") As AccountLink

        Dim MyobAccount As Account = MYOBAccounts.Items.FirstOrDefault(Function(r) r.DisplayID = AccountId)
        Dim MyobAccountLink As AccountLink = Nothing

        If MyobAccount IsNot Nothing Then
            MyobAccountLink = New AccountLink With {.DisplayID = MyobAccount.DisplayID,
                                                   .Name = MyobAccount.Name, .UID = MyobAccount.UID}
        Else
            errors &= $"Income Account: {AccountId} does not exist In MYOB, Check and edit the Income Account to match with Account Number.{Environment.NewLine}"
        End If
        Return MyobAccountLink
    End Function

    ''' <summary>
    ''' Maps a local account to a remote one through its AccountAbbreviation. If the local GUID
    ''' matches no account, it returns Nothing without adding any error text.
    ''' </summary>
    Private Shared Function GetMYOBAccountLink(ByVal AccountGUID As Guid, Optional ByRef errors As String = "") As AccountLink
        Dim myobAccount As Account = Nothing
        Dim mpAccount As myPractice.Data.Account
        mpAccount = New XPCollection(Of myPractice.Data.Account)(New UnitOfWork(XpoDefault.DataLayer)).FirstOrDefault(Function(r) (r.AccountGUID = AccountGUID))

        If mpAccount IsNot Nothing Then
            myobAccount = MYOBAccounts.Items.FirstOrDefault(Function(r) r.DisplayID = mpAccount.AccountAbbreviation)
            Dim myobAccountLink As AccountLink = Nothing

            If myobAccount IsNot Nothing Then
                myobAccountLink = New AccountLink With {.DisplayID = myobAccount.DisplayID,
                                                       .Name = myobAccount.Name, .UID = myobAccount.UID}
                Return myobAccountLink
            Else
                errors &= $"Income Account: {mpAccount.AccountAbbreviation} does not exist In MYOB, Check and edit the Income Account to match with MYOB Account Number.{Environment.NewLine}"
            End If
        End If

        Return Nothing
    End Function


#End Region

#Region " MYOB Tax Code "

    ''' <summary>
    ''' Builds a tax code link by exact code, such as "GST" or "FRE". An unknown code appends an
    ''' error line and returns Nothing.
    ''' </summary>
    Private Shared Function GetMYOBTaxCodeLink(ByVal GSTCode As String, Optional ByRef errors As String = "") As TaxCodeLink
        Dim myobTaxCode As TaxCode = MYOBTaxcodes.Items.FirstOrDefault(Function(r) r.Code = GSTCode)
        Dim myobTaxCodeLink As TaxCodeLink = Nothing

        If myobTaxCode IsNot Nothing Then
            myobTaxCodeLink = New TaxCodeLink() With {.UID = myobTaxCode.UID, .URI = myobTaxCode.URI,
                                                     .Code = myobTaxCode.Code}
        Else
            errors &= $"GST Code: {GSTCode} does not exist In MYOB, Check and edit the GST Code to match with MYOB Tax Codes.{Environment.NewLine}"
        End If
        Return myobTaxCodeLink
    End Function

    ''' <summary>
    ''' Resolves a local GST code GUID to its code text, then to the remote tax code. The local
    ''' codes are cached in _xpcGSTCodes from the first call until ClearData.
    ''' </summary>
    Private Shared Function GetMYOBTaxCodeLink(ByVal GSTID As Guid, Optional ByRef errors As String = "") As TaxCodeLink
        If _xpcGSTCodes Is Nothing Then _xpcGSTCodes = New XPCollection(Of GSTCode)(New UnitOfWork(XpoDefault.DataLayer))
        Dim bilGSTCode As GSTCode = _xpcGSTCodes.FirstOrDefault(Function(r) r.GSTCodeGUID = GSTID)
        Dim myobTaxCode As TaxCode = MYOBTaxcodes.Items.FirstOrDefault(Function(r) r.Code = bilGSTCode?.GSTCode_)
        Dim myobTaxCodeLink As TaxCodeLink = Nothing

        If myobTaxCode IsNot Nothing Then
            myobTaxCodeLink = New TaxCodeLink() With {.UID = myobTaxCode.UID,
                                                      .URI = myobTaxCode.URI, .Code = myobTaxCode.Code}
        Else
            errors &= $"GST Code: {bilGSTCode?.GSTCode_} does not exist In MYOB, Check and edit the GST Code to match with MYOB Tax Codes.{Environment.NewLine}"
        End If
        Return myobTaxCodeLink
    End Function

    ''' <summary>
    ''' Returns the item's GST code GUID only when both the item and its GST code exist locally.
    ''' Otherwise it returns Guid.Empty, which then finds no code in GetMYOBTaxCodeLink.
    ''' </summary>
    Private Shared Function GetGSTCodeGUID(ByVal itemGUID As Guid) As Guid
        If _xpcItems Is Nothing Then _xpcItems = New XPCollection(Of Items)(Uow, CriteriaOperator.Parse("Not IsNullOrEmpty(AccountingItemCode)"))
        Dim mpItem As Items = _xpcItems.Lookup(itemGUID)
        If mpItem Is Nothing Then Return Nothing
        Dim bilGSTCode As GSTCode = New XPCollection(Of GSTCode)(New UnitOfWork(XpoDefault.DataLayer)).
            FirstOrDefault(Function(r) r.GSTCodeGUID = mpItem.GSTCodeGUID)

        If bilGSTCode Is Nothing Then Return Nothing
        Return bilGSTCode.GSTCodeGUID
    End Function


#End Region

#Region " MYOB Customer "

    ''' <summary>
    ''' Gets or creates the customer without rewriting an existing one, then builds a link named
    ''' "Last, First" cut to 50 characters. A missing customer adds its own error line on top of
    ''' anything GetMYOBCustomer appended.
    ''' </summary>
    Private Shared Function GetMYOBCustomerLink(ByVal CardID As String,
                                                Optional ByRef errors As String = "",
                                                Optional ByVal notificationMsg As String = "") As CustomerLink

        Dim myobCustomer As Customer = GetMYOBCustomer(CardID.Trim, False, errors, notificationMsg)
        Dim bilCustomerLink As CustomerLink = Nothing

        If myobCustomer IsNot Nothing Then
            bilCustomerLink = New CustomerLink()
            bilCustomerLink.DisplayID = myobCustomer.DisplayID
            bilCustomerLink.Name = Left(myobCustomer.LastName & ", " & myobCustomer.FirstName, 50)
            bilCustomerLink.UID = myobCustomer.UID
        Else
            errors &= $"Customer ({CardID} does not exist In MYOB, export Customers first.{Environment.NewLine}"
        End If

        Return bilCustomerLink
    End Function

    ''' <summary>
    ''' Finds a local client (entry type 1 or 3) by its trimmed FriendlyClientID, links it to a
    ''' remote customer, and with updateItem True, or when none exists, writes the client's details
    ''' to the file. It returns Nothing when no local client matches.
    ''' </summary>
    Public Shared Function GetMYOBCustomer(ByVal cardID As String, ByVal updateItem As Boolean, Optional ByRef recordError As String = "", Optional ByVal notificationMsg As String = "") As Customer
        Dim mpClient As Client = Nothing
        Dim myobCustomer As Customer = Nothing

        Try
            If _myobCustomers Is Nothing Then LoadMYOBCustomers()
            Dim addresses As Address() = New Address(2) {}

            If _xpcClients Is Nothing Then _xpcClients = New XPCollection(Of Client)(Uow, (Client.Fields.ClientEntryTypeID = 1) Or (Client.Fields.ClientEntryTypeID = 3))

            mpClient = _xpcClients.FirstOrDefault(Function(r) r.FriendlyClientID = cardID.Trim)
            If mpClient Is Nothing Then Return Nothing
            ' The stored GUID is checked against the cache. If it is not found there, the link is
            ' cleared and the customer is matched by DisplayID against the first 15 characters of
            ' the card ID.
            If mpClient.MYOBGUID <> Guid.Empty Then myobCustomer = _myobCustomers.FirstOrDefault(Function(r) r.UID.ToString = mpClient.MYOBGUID.ToString)
            If myobCustomer Is Nothing Then
                mpClient.MYOBGUID = Guid.Empty
                myobCustomer = _myobCustomers.FirstOrDefault(Function(r) r.DisplayID = Left(mpClient.FriendlyClientID.Trim, 15))
            End If

            If myobCustomer IsNot Nothing Then
                ' The link and a trimmed card ID are committed whenever the matched UID differs
                ' from the stored one.
                If mpClient.MYOBGUID = Guid.Empty Or mpClient.MYOBGUID.ToString <> myobCustomer.UID.ToString Then
                    mpClient.MYOBGUID = myobCustomer.UID
                    mpClient.FriendlyClientID = mpClient.FriendlyClientID.Trim
                    Uow.CommitChanges()
                End If
            End If

            If updateItem = False AndAlso myobCustomer IsNot Nothing Then Return myobCustomer

            If notificationMsg <> "" Then
                notificationMsg &= Environment.NewLine & "Exporting the Client: " & mpClient.FriendlyClientID
            Else
                notificationMsg = "Exporting the Client: " & mpClient.FriendlyClientID
            End If
            MYOBNotificationDelegate.Invoke(notificationMsg)

            ' A new customer starts with three empty addresses and item-layout selling details
            ' using tax code "GST". If that code is missing, recordError becomes non-empty, which
            ' blocks the insert below.
            If myobCustomer Is Nothing Then
                myobCustomer = New Customer With {.IsIndividual = True, .UID = Guid.Empty}
                addresses(0) = New Address()
                addresses(1) = New Address()
                addresses(2) = New Address()
                myobCustomer.Addresses = addresses
                myobCustomer.SellingDetails = New CustomerSellingDetails With {.SaleLayout = InvoiceLayoutType.Item, .InvoiceDelivery = DocumentAction.Print,
                                                                                  .ItemPriceLevel = "Base Selling Price",
                                                                                  .TaxCode = GetMYOBTaxCodeLink("GST", recordError), .FreightTaxCode = GetMYOBTaxCodeLink("GST", recordError)}
            End If

            ' Names and the display ID are cut to 30, 20 and 15 characters before every insert or
            ' update.
            myobCustomer.LastName = Left(mpClient.LastName, 30)
            myobCustomer.FirstName = Left(mpClient.FirstName, 20)
            myobCustomer.DisplayId = Left(mpClient.FriendlyClientID, 15)

            Dim z As Integer = 0
            ' Copies at most the first three local addresses into slots 0 to 2. The email at the
            ' same position is added when one exists, so a second email lands on the second
            ' address.
            For Each mpAdd As myPractice.Data.Address In mpClient.Addresses
                If z < 3 Then
                    myobCustomer.Addresses(z).Street = mpClient.Addresses.Object(z).AddressLine1
                    If Not String.IsNullOrEmpty(mpClient.Addresses.Object(z).AddressLine2) Then myobCustomer.Addresses(z).Street &= " " & mpClient.Addresses.Object(z).AddressLine2.Trim
                    myobCustomer.Addresses(z).City = mpClient.Addresses.Object(z).Postcode.Suburb
                    myobCustomer.Addresses(z).PostCode = mpClient.Addresses.Object(z).Postcode.Postcode_
                    myobCustomer.Addresses(z).State = mpClient.Addresses.Object(z).Postcode.StateRegion.StateRegion
                    If mpClient.Emails.Count > z Then myobCustomer.Addresses(z).Email = mpClient.Emails.Object(z).EmailAddress
                    z += 1
                End If
            Next
            ' Up to three phone numbers all go on the first address, in their local order.
            If mpClient.Phones.Count > 0 Then myobCustomer.Addresses(0).Phone1 = mpClient.Phones.Object(0).PhoneNo
            If mpClient.Phones.Count > 1 Then myobCustomer.Addresses(0).Phone2 = mpClient.Phones.Object(1).PhoneNo
            If mpClient.Phones.Count > 2 Then myobCustomer.Addresses(0).Phone3 = mpClient.Phones.Object(2).PhoneNo

            ' recordError arrives by reference and may already hold text from the caller or from
            ' the tax code lookups. Any non-blank content skips both the insert and the update.
            If recordError.Trim = "" Then
                If myobCustomer.UID = Guid.Empty Then
                    Dim cardIDMyobId As String = _customerService.Insert(_companyFile, myobCustomer, _credentials, ErrorLevel.IgnoreWarnings)
                    If cardIDMyobId IsNot Nothing Then
                        mpClient.MYOBGUID = New Guid(cardIDMyobId.Substring(cardIDMyobId.LastIndexOf("/") + 1))
                        myobCustomer.UID = mpClient.MYOBGUID
                        Uow.CommitChanges()
                        _myobCustomers.Add(myobCustomer)
                        _xpcClients = New XPCollection(Of Client)(Uow, (Client.Fields.ClientEntryTypeID = 1) Or (Client.Fields.ClientEntryTypeID = 3))
                    End If
                Else
                    _customerService.Update(_companyFile, myobCustomer, _credentials, ErrorLevel.IgnoreWarnings)
                End If
            Else
                ' Replaces the text with a single line prefixed by the client's card ID.
                recordError = "Client " & mpClient.FriendlyClientID & ": " & recordError.Trim
            End If

        Catch ex As ApiValidationException
            Dim sb As New System.Text.StringBuilder("")
            For Each err As [Error] In ex.Errors
                sb.AppendLine($"{err.AdditionalDetails}: {err.Message}")
            Next
            recordError &= "Client " & cardID.Trim & ": " & sb.ToString.Trim & Environment.NewLine
        Catch ex As ApiCommunicationException
            Dim AdditionalDetails As String = ""
            If ex.InnerException IsNot Nothing Then AdditionalDetails = ex.InnerException.Message & Environment.NewLine
            recordError &= "Client " & cardID.Trim & ": " & AdditionalDetails & Environment.NewLine
        Catch ex As Exception
            recordError &= "Client " & cardID.Trim & ": " & ex.Message & Environment.NewLine
        End Try

        Return myobCustomer
    End Function

    ''' <summary>
    ''' Pages the entire customer list, ordered by LastName and with no date bound. Inserts made
    ''' later are added to this cache by GetMYOBCustomer.
    ''' </summary>
    Public Shared Sub LoadMYOBCustomers()
        If _customerService Is Nothing Then
            _customerService = New CustomerService(_configMyob, Nothing, _oAuthKeyService)
        End If

        If _myobCustomers Is Nothing Then
            _currentPage = 1
            _myobCustomers = New List(Of Customer)

            Dim filter As String = String.Format("$top={0}&$skip={1}&$orderby=LastName", _pageSize, _pageSize * (_currentPage - 1))

            Dim customerPage = _customerService.GetRange(_companyFile, filter, credentials:=_credentials)
            For Each c In customerPage.Items
                _myobCustomers.Add(c)
            Next

            While Not IsNothing(customerPage.NextPageLink)
                _currentPage = _currentPage + 1
                filter = String.Format("$top={0}&$skip={1}&$orderby=LastName", _pageSize, _pageSize * (_currentPage - 1))
                customerPage = _customerService.GetRange(_companyFile, filter, credentials:=_credentials)
                For Each c In customerPage.Items
                    _myobCustomers.Add(c)
                Next
            End While
        End If
    End Sub

#End Region

#Region " MYOB Item "

    ''' <summary>
    ''' Turns a local item GUID into an item link, creating the remote item when it is missing.
    ''' Errors replace the errors text rather than being appended to it.
    ''' </summary>
    Private Shared Function GetMYOBItemLink(ByVal itemGUID As Guid, Optional ByRef errors As String = "", Optional ByVal notificationMsg As String = "") As ItemLink
        If _itemService Is Nothing Then _itemService = New ItemService(_configMyob, Nothing, _oAuthKeyService)
        If _myobItems Is Nothing Then LoadMYOBItems()
        If _xpcItems Is Nothing Then _xpcItems = New XPCollection(Of Items)(Uow, CriteriaOperator.Parse("Not IsNullOrEmpty(AccountingItemCode)"))
        Dim mpItem As Items = _xpcItems.Lookup(itemGUID)

        Dim itemLink As ItemLink = Nothing
        If mpItem IsNot Nothing Then
            ' An item already cached with the same number is used as it is. Only a missing item
            ' goes through GetMYOBItem, with updateItem False.
            Dim bilItem As Item = _myobItems.FirstOrDefault(Function(r) r.Number = mpItem.AccountingItemCode)
            If bilItem Is Nothing Then bilItem = GetMYOBItem(mpItem, False, errors, notificationMsg)

            If bilItem IsNot Nothing Then
                itemLink = New ItemLink() With {
                    .UID = bilItem.UID, .Number = bilItem.Number, .Name = Left(bilItem.Name, 30)}
            Else
                ' The link name is the remote item name cut to 30 characters. This error
                ' overwrites anything the caller had in errors.
                errors = "Item:" & mpItem.AccountingItemCode & " is not exist in MYOB"
            End If

        Else
            errors = "Check Items Accounting Item code, it should not be empty."
        End If

        Return itemLink
    End Function

    ''' <summary>
    ''' Pages the entire item list, ordered by Number, into the cache. GetMYOBItem adds newly
    ''' inserted items to it.
    ''' </summary>
    Public Shared Sub LoadMYOBItems()
        If _itemService Is Nothing Then _itemService = New ItemService(_configMyob, Nothing, _oAuthKeyService)

        If _myobItems Is Nothing Then
            _currentPage = 1
            _myobItems = New List(Of Item)

            Dim filter As String = String.Format("$top={0}&$skip={1}&$orderby=Number", _pageSize, _pageSize * (_currentPage - 1))

            Dim itemPage = _itemService.GetRange(_companyFile, filter, credentials:=_credentials)
            For Each i In itemPage.Items
                _myobItems.Add(i)
            Next

            While Not IsNothing(itemPage.NextPageLink)
                _currentPage = _currentPage + 1
                filter = String.Format("$top={0}&$skip={1}&$orderby=Number", _pageSize, _pageSize * (_currentPage - 1))
                itemPage = _itemService.GetRange(_companyFile, filter, credentials:=_credentials)
                For Each i In itemPage.Items
                    _myobItems.Add(i)
                Next
            End While
        End If
    End Sub

    ''' <summary>
    ''' Links a local item to a remote one, and with updateItem True, or when none exists, writes
    ''' its number, name, description, income account, tax code, price and active flag to the file.
    ''' It returns Nothing on any failure, with the error appended.
    ''' </summary>
    Private Shared Function GetMYOBItem(ByVal mpItem As Items, ByVal updateItem As Boolean, Optional ByRef errors As String = "", Optional ByVal notificationMsg As String = "") As Item
        If mpItem Is Nothing Then Return Nothing
        Dim myobItem As Item = Nothing
        Dim exportError As String = ""

        Try
            If _itemService Is Nothing Then _itemService = New ItemService(_configMyob, Nothing, _oAuthKeyService)
            If _myobItems Is Nothing Then LoadMYOBItems()
            If _xpcItems Is Nothing Then _xpcItems = New XPCollection(Of Items)(Uow, CriteriaOperator.Parse("Not IsNullOrEmpty(AccountingItemCode)"))

            ' A stored GUID missing from the cache is cleared and committed before the item is
            ' matched by its AccountingItemCode.
            If mpItem.MYOBGUID.ToString <> Guid.Empty.ToString Then
                myobItem = _myobItems.FirstOrDefault(Function(r) r.UID.ToString = mpItem.MYOBGUID.ToString)
                If myobItem Is Nothing Then
                    mpItem.MYOBGUID = Guid.Empty
                    Uow.CommitChanges()
                End If
            End If

            If myobItem Is Nothing Then myobItem = _myobItems.FirstOrDefault(Function(r) r.Number = mpItem.AccountingItemCode)

            If myobItem IsNot Nothing Then
                If mpItem.MYOBGUID = Guid.Empty Or myobItem.UID.ToString <> mpItem.MYOBGUID.ToString Then
                    mpItem.MYOBGUID = myobItem.UID
                    Uow.CommitChanges()
                End If
            End If

            If updateItem = False AndAlso myobItem IsNot Nothing Then Return myobItem

            If notificationMsg <> "" Then
                notificationMsg &= Environment.NewLine & "Exporting the Item: " & mpItem.AccountingItemCode
            Else
                notificationMsg = "Exporting the Item: " & mpItem.AccountingItemCode
            End If
            MYOBNotificationDelegate.Invoke(notificationMsg)

            If myobItem Is Nothing Then
                myobItem = New Item With {.IsActive = True, .UID = Guid.Empty}
                myobItem.SellingDetails = New ItemSellingDetails
            End If

            myobItem.Number = mpItem.AccountingItemCode
            myobItem.Name = Left(mpItem.ItemDescription.Trim, 30)
            myobItem.Description = mpItem.ItemLongDescription
            ' Account and tax code failures are collected in exportError. A non-empty value stops
            ' the save and makes the method return Nothing.
            myobItem.IncomeAccount = GetMYOBAccountLink(mpItem.AccountGUID, exportError)
            If myobItem.SellingDetails Is Nothing Then myobItem.SellingDetails = New ItemSellingDetails
            myobItem.SellingDetails.TaxCode = GetMYOBTaxCodeLink(mpItem.GSTCodeGUID, exportError)
            ' The price is rounded to the cent. The active flag follows IsSaleable, and the
            ' tax-inclusive flag follows SellPriceIncludesGST.
            myobItem.SellingDetails.BaseSellingPrice = Math.Round(mpItem.ItemSellPrice, 2)
            myobItem.IsSold = True
            If mpItem.IsSaleable Then myobItem.IsActive = True Else myobItem.IsActive = False
            If mpItem.SellPriceIncludesGST Then myobItem.SellingDetails.IsTaxInclusive = True Else myobItem.SellingDetails.IsTaxInclusive = False
            If exportError = "" Then
                If myobItem.UID = Guid.Empty Then
                    Dim itemMYOBId As String = _itemService.Insert(_companyFile, myobItem, _credentials, ErrorLevel.IgnoreWarnings)
                    If itemMYOBId IsNot Nothing Then
                        mpItem.MYOBGUID = New Guid(itemMYOBId.Substring(itemMYOBId.LastIndexOf("/") + 1))
                        myobItem.UID = mpItem.MYOBGUID
                        Uow.CommitChanges()
                        _myobItems.Add(myobItem)
                        ' The local collection is rebuilt after the commit, so later lookups see
                        ' the saved MYOBGUID.
                        _xpcItems = New XPCollection(Of Items)(Uow, CriteriaOperator.Parse("Not IsNullOrEmpty(AccountingItemCode)"))
                    End If
                Else
                    _itemService.Update(_companyFile, myobItem, _credentials, ErrorLevel.IgnoreWarnings)
                    mpItem.MYOBGUID = myobItem.UID
                End If
            Else
                myobItem = Nothing
                errors &= "Item " & mpItem.AccountingItemCode & ": " & exportError & Environment.NewLine
            End If


        Catch ex As ApiValidationException
            myobItem = Nothing
            Dim sb As New System.Text.StringBuilder("")
            For Each err As [Error] In ex.Errors
                sb.AppendLine($"{err.AdditionalDetails}: {err.Message}")
            Next
            errors &= "Item " & mpItem.AccountingItemCode & ": " & sb.ToString.Trim & Environment.NewLine
        Catch ex As ApiCommunicationException
            myobItem = Nothing
            Dim AdditionalDetails As String = ""
            If ex.InnerException IsNot Nothing Then AdditionalDetails = ex.InnerException.Message & Environment.NewLine
            errors &= "Item " & mpItem.AccountingItemCode & ": " & AdditionalDetails & Environment.NewLine
        Catch ex As Exception
            myobItem = Nothing
            errors &= "Item " & mpItem.AccountingItemCode & ": " & ex.Message & Environment.NewLine
        End Try

        Return myobItem
    End Function
#End Region

#Region " MYOB Employee "

    ''' <summary>
    ''' Pages the entire employee list, ordered by LastName. GetMYOBEmployeeLink reads this cache
    ''' and adds new employees to it.
    ''' </summary>
    Public Shared Sub LoadMYOBEmployees()
        If _employeeService Is Nothing Then
            _employeeService = New EmployeeService(_configMyob, Nothing, _oAuthKeyService)
        End If

        If _myobEmployees Is Nothing Then
            _currentPage = 1
            _myobEmployees = New List(Of Employee)

            Dim filter As String = String.Format("$top={0}&$skip={1}&$orderby=LastName", _pageSize, _pageSize * (_currentPage - 1))

            Dim Employees = _employeeService.GetRange(_companyFile, filter, credentials:=_credentials)
            For Each c In Employees.Items
                _myobEmployees.Add(c)
            Next

            While Not IsNothing(Employees.NextPageLink)
                _currentPage = _currentPage + 1
                filter = String.Format("$top={0}&$skip={1}&$orderby=LastName", _pageSize, _pageSize * (_currentPage - 1))
                Employees = _employeeService.GetRange(_companyFile, filter, credentials:=_credentials)
                For Each c In Employees.Items
                    _myobEmployees.Add(c)
                Next
            End While
        End If
    End Sub

    ''' <summary>
    ''' Fetches the file's employee payment details once with a single GetRange call. They are used
    ''' to attach cheque payment details to new employees.
    ''' </summary>
    Private Shared Sub LoadMYOBEmpPaymentDetails()
        If _myobEmpPaymentDetails Is Nothing Then
            _myobEmpPaymentDetails = New EmployeePaymentDetailsService(_configMyob, Nothing, _oAuthKeyService).GetRange(_companyFile, Nothing, _credentials, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Gets, creates or renames the remote employee for a local user key, and returns a link to it.
    ''' A key with no local user returns Nothing, as with the 0 the credit paths pass.
    ''' </summary>
    Private Shared Function GetMYOBEmployeeLink(ByVal userid As Integer) As EmployeeLink
        If _employeeService Is Nothing Then
            _employeeService = New EmployeeService(_configMyob, Nothing, _oAuthKeyService)
        End If
        If _myobEmployees Is Nothing Then LoadMYOBEmployees()
        Dim myobEmployee As Employee = Nothing
        Dim mpUser As Users = Uow.GetObjectByKey(Of Users)(userid)

        If mpUser IsNot Nothing Then
            ' The employee is matched by stored GUID first, then by display ID "EMP" plus the key
            ' (key 42 gives "EMP42"), then by first name cut to 20 characters and last name cut to
            ' 50.
            If mpUser.MYOBGUID <> Guid.Empty Then myobEmployee = _myobEmployees.FirstOrDefault(Function(r) r.UID = mpUser.MYOBGUID)
            If myobEmployee Is Nothing Then myobEmployee = _myobEmployees.FirstOrDefault(Function(r) r.DisplayID = String.Format("EMP{0}", userid.ToString))
            If myobEmployee Is Nothing Then myobEmployee = _myobEmployees.FirstOrDefault(Function(r) r.FirstName = Left(mpUser.UserFirstName, 20) And r.LastName = Left(mpUser.UserLastName, 50))

            If myobEmployee IsNot Nothing Then
                ' The matched UID is committed whenever it differs from the stored link.
                If mpUser.MYOBGUID = Guid.Empty Or mpUser.MYOBGUID.ToString <> myobEmployee.UID.ToString Then
                    mpUser.MYOBGUID = myobEmployee.UID
                    Uow.CommitChanges()
                End If
            End If

            If myobEmployee Is Nothing Then
                myobEmployee = New Employee With {.IsIndividual = True, .UID = Guid.Empty, .Type = ContactType.Employee,
                                                  .DisplayID = String.Format("EMP{0}", userid.ToString)}
                myobEmployee.LastName = Left(mpUser.UserLastName, 50)
                myobEmployee.FirstName = Left(mpUser.UserFirstName, 20)

                'Insert an EmployeePayDetails object for each employee
                If _myobEmpPaymentDetails Is Nothing Then LoadMYOBEmpPaymentDetails()
                ' New employees get the first payment-details entry whose method is cheque, when
                ' the file has one.
                Dim paymentDetails As EmployeePaymentDetails = _myobEmpPaymentDetails.Items.FirstOrDefault(Function(r) r.PaymentMethod = PaymentMethod.Cheque)
                If paymentDetails IsNot Nothing Then
                    Dim link = New EmployeePaymentDetailsLink
                    link.UID = paymentDetails.UID
                    myobEmployee.EmployeePaymentDetails = link
                End If
                Dim empMyobId As String = _employeeService.Insert(_companyFile, myobEmployee, _credentials, ErrorLevel.IgnoreWarnings)
                If empMyobId IsNot Nothing Then
                    mpUser.MYOBGUID = New Guid(empMyobId.Substring(empMyobId.LastIndexOf("/") + 1))
                    myobEmployee.UID = mpUser.MYOBGUID
                    Uow.CommitChanges()
                    _myobEmployees.Add(myobEmployee)
                    ' The employee just added is read back from the cache by the new GUID. The
                    ' returned link then uses the stored GUID.
                    myobEmployee = _myobEmployees.FirstOrDefault(Function(r) r.UID = mpUser.MYOBGUID)
                End If
            ElseIf myobEmployee.FirstName <> Left(mpUser.UserFirstName, 20) OrElse myobEmployee.LastName <> Left(mpUser.UserLastName, 50) Then
                If myobEmployee.FirstName <> Left(mpUser.UserFirstName, 20) Then myobEmployee.FirstName = Left(mpUser.UserFirstName, 20)
                If myobEmployee.LastName <> Left(mpUser.UserLastName, 50) Then myobEmployee.LastName = Left(mpUser.UserLastName, 50)
                _employeeService.Update(_companyFile, myobEmployee, _credentials, ErrorLevel.IgnoreWarnings)
                myobEmployee = _myobEmployees.FirstOrDefault(Function(r) r.UID = mpUser.MYOBGUID)
            End If
        End If

        Dim EmpLink As EmployeeLink = Nothing
        If myobEmployee IsNot Nothing Then
            EmpLink = New EmployeeLink()
            If myobEmployee.DisplayID <> "" Then EmpLink.DisplayID = myobEmployee.DisplayID
            ' The link name is "Last, First", cut to 30 characters. A blank DisplayID is left
            ' unset on the link.
            EmpLink.Name = Left($"{myobEmployee.LastName}, {myobEmployee.FirstName}", 30)
            EmpLink.UID = myobEmployee.UID
        End If

        Return EmpLink
    End Function

#End Region

#Region " MYOB Invoice "

    ''' <summary>
    ''' Fetches any invoice type by UID through InvoiceService and returns a link holding its number
    ''' and UID. A Nothing result adds an error line.
    ''' </summary>
    Private Shared Function GetMYOBInvoiceLink(ByVal invoiceMYOBId As Guid, Optional ByRef errors As String = "") As InvoiceLink
        Dim invoice = New InvoiceService(_configMyob, Nothing, _oAuthKeyService).Get(_companyFile, invoiceMYOBId, credentials:=_credentials)
        Dim myobInvoiceLink As InvoiceLink = Nothing

        If invoice IsNot Nothing Then
            myobInvoiceLink = New InvoiceLink() With {.Number = invoice.Number}
            myobInvoiceLink.UID = invoice.UID
        Else
            errors &= $"Invoice No: {invoiceMYOBId} does not exist In MYOB, export Invoice first.{Environment.NewLine}"
        End If

        Return myobInvoiceLink
    End Function

#End Region

#Region " Clear Data "

    ''' <summary>
    ''' Drops the connection, services, caches, collections, callback and unit of work, so the next
    ''' ConnectToMYOB starts over. MYOBDepositAccNo, the lock date and the reversal flag are left as
    ''' they are; ConnectToMYOB overwrites them when it binds to the file and reads its preferences.
    ''' </summary>
    Public Shared Sub ClearData()
        _configMyob = Nothing
        _companyFile = Nothing
        _credentials = Nothing
        _myobCustomers = Nothing
        _myobEmployees = Nothing
        _myobTaxCodes = Nothing
        _myobAccounts = Nothing
        _myobItems = Nothing
        _myobItemInvoices = Nothing
        _myobServiceInvoices = Nothing
        _myobCustomerPayments = Nothing
        _myobCreditRefunds = Nothing
        _myobEmpPaymentDetails = Nothing
        _customerService = Nothing
        _employeeService = Nothing
        _itemInvoiceService = Nothing
        _serviceInvoiceService = Nothing
        _creditRefundService = Nothing
        _itemService = Nothing
        _customerPaymentService = Nothing
        MYOBConnected = False
        _xpcClients = Nothing
        _xpcItems = Nothing
        _xpcUsers = Nothing
        _xpcInvoices = Nothing
        _xpcPayments = Nothing
        _xpcRefunds = Nothing
        _xpcGSTCodes = Nothing
        MYOBNotificationDelegate = Nothing
        _uow = Nothing
        MYOBFinancialYear = 0
        _myobFinYearStartDate = Date.MinValue
        _myobFinYearEndDate = Date.MinValue
        _oAuthKeyService = Nothing
    End Sub

#End Region


#Region "Other Functions"

    ''' <summary>
    ''' Reads the deposit account number from DBOptions. With no matching row, the index on row 0
    ''' throws instead of returning a value.
    ''' </summary>
    Public Shared Function GetMYOBDepositAccNo() As String
        Dim SQL As String = "Select DBOptionValue FROM DBOptions WHERE DBOption = 'MYOBDepositAccount'"
        Return New DataTableBuilder().GetDataTableReport(SQL)(0)("DBOptionValue")
    End Function

    ''' <summary>
    ''' Every lookup and commit in this class goes through this shared unit of work. It is created
    ''' when first needed, replaced by each Get method, and cleared by ClearData.
    ''' </summary>
    Public Shared Property Uow As UnitOfWork
        Get
            If IsNothing(_uow) Then _uow = New UnitOfWork(XpoDefault.DataLayer)
            Return _uow
        End Get
        Set(ByVal value As UnitOfWork)
            _uow = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Signature of the progress callback. It receives the current export message, which can span
    ''' several lines when nested exports add their own text.
    ''' </summary>
    Public Delegate Sub MYOBNotificationCallback1(ByVal notes As String)

End Class
