' Stand-in for the AccountRight SDK (not served by any registry here): the services that read and
' change company-file records over HTTP with JSON. Every record service is a RecordService with
' its route below the company file's address.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq
Imports MYOB.AccountRight.SDK.Contracts
Imports MYOB.AccountRight.SDK.Contracts.Version2
Imports MYOB.AccountRight.SDK.Contracts.Version2.Contact
Imports MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger
Imports MYOB.AccountRight.SDK.Contracts.Version2.Inventory
Imports MYOB.AccountRight.SDK.Contracts.Version2.Sale

Namespace MYOB.AccountRight.SDK.Services

    ''' <summary>
    ''' Sends requests: the company-file credentials go in "x-companyfile-credentials" as
    ''' Base64("username:password"), and in cloud mode the key service's access token as a Bearer
    ''' token. A 400 carrying "Errors" throws ApiValidationException, any other failure
    ''' ApiCommunicationException. webFactory is taken as the callers pass it (Nothing) and not used.
    ''' </summary>
    Public MustInherit Class ServiceBase
        Private Shared ReadOnly JsonSettings As New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore,
            .Converters = New List(Of JsonConverter) From {New StringEnumConverter()}}

        Private ReadOnly _keyService As OAuthKeyService

        Protected Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            Me.Configuration = configuration
            _keyService = keyService
        End Sub

        Protected ReadOnly Property Configuration As IApiConfiguration

        Protected Function Send(method As String, address As Uri, credentials As ICompanyFileCredentials, Optional body As Object = Nothing) As (Status As HttpStatusCode, Location As String, Body As String)
            Try
                Dim request = WebRequest.Create(address)
                request.Method = method
                If credentials IsNot Nothing Then
                    ' The SDK sends the Base64 company-file credentials in x-myobapi-cftoken and
                    ' adds the x-myobapi-key and x-myobapi-version headers to its requests. This
                    ' stub uses its own header name and sends neither of the others, so it only
                    ' talks to a server that expects this form.
                    request.Headers("x-companyfile-credentials") = Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials.Username & ":" & credentials.Password))
                End If
                If Configuration.IsCloud AndAlso _keyService IsNot Nothing AndAlso _keyService.OAuthResponse IsNot Nothing Then
                    request.Headers(HttpRequestHeader.Authorization) = "Bearer " & _keyService.OAuthResponse.AccessToken
                End If
                If body IsNot Nothing Then
                    Dim bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(body, JsonSettings))
                    request.ContentType = "application/json"
                    Using stream = request.GetRequestStream()
                        stream.Write(bytes, 0, bytes.Length)
                    End Using
                End If
                Using response = DirectCast(request.GetResponse(), HttpWebResponse)
                    Return (response.StatusCode, response.Headers("Location"), ReadBody(response))
                End Using
            Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
                Dim response = DirectCast(ex.Response, HttpWebResponse)
                Dim text = ReadBody(response)
                If response.StatusCode = HttpStatusCode.BadRequest Then
                    Dim errors = TryCast(ParseOrNothing(text)?("Errors"), JArray)
                    If errors IsNot Nothing Then Throw New ApiValidationException(errors.ToObject(Of List(Of [Error]))())
                End If
                Throw New ApiCommunicationException($"{method} {address} answered {CInt(response.StatusCode)} {response.StatusDescription}", response.StatusCode)
            Catch ex As WebException
                Throw New ApiCommunicationException(ex.Message, 0, ex)
            End Try
        End Function

        Protected Shared Function Read(Of T)(json As String) As T
            Return JsonConvert.DeserializeObject(Of T)(json, JsonSettings)
        End Function

        Private Shared Function ReadBody(response As HttpWebResponse) As String
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Function

        Private Shared Function ParseOrNothing(text As String) As JObject
            Try
                Return TryCast(JToken.Parse(text), JObject)
            Catch ex As JsonException
                Return Nothing
            End Try
        End Function
    End Class

    Public Interface ICompanyFileService
        Function GetRange() As CompanyFile()
        Sub GetRange(onComplete As Action(Of HttpStatusCode, CompanyFile()), onError As Action(Of Uri, Exception))
    End Interface

    ''' <summary>Lists the company files at the configuration's address.</summary>
    Public Class CompanyFileService
        Inherits ServiceBase
        Implements ICompanyFileService

        Public Sub New(configuration As IApiConfiguration)
            MyBase.New(configuration, Nothing, Nothing)
        End Sub

        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService)
        End Sub

        Private ReadOnly Property ListAddress As Uri
            Get
                Return New Uri(Configuration.ApiBaseUrl.TrimEnd("/"c) & "/")
            End Get
        End Property

        Public Function GetRange() As CompanyFile() Implements ICompanyFileService.GetRange
            Return Read(Of CompanyFile())(Send("GET", ListAddress, Nothing).Body)
        End Function

        ''' <summary>Lists on a pool thread and calls onComplete or onError there.</summary>
        Public Sub GetRange(onComplete As Action(Of HttpStatusCode, CompanyFile()), onError As Action(Of Uri, Exception)) Implements ICompanyFileService.GetRange
            Dim address = ListAddress
            Task.Run(Sub()
                         Dim answer As (Status As HttpStatusCode, Location As String, Body As String)
                         Try
                             answer = Send("GET", address, Nothing)
                         Catch ex As Exception
                             onError(address, ex)
                             Return
                         End Try
                         onComplete(answer.Status, Read(Of CompanyFile())(answer.Body))
                     End Sub)
        End Sub
    End Class

    ''' <summary>
    ''' Reads and changes the records at one route below the company file's address; a record's
    ''' address is route/UID. The errorLevel arguments are accepted as the callers pass them; the
    ''' stand-in server raises no warnings for them to act on.
    ''' </summary>
    Public MustInherit Class RecordService(Of T As RecordBase)
        Inherits ServiceBase

        Private ReadOnly _route As String

        Protected Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService, route As String)
            MyBase.New(configuration, webFactory, keyService)
            _route = route
        End Sub

        Protected Function Address(cf As CompanyFile, Optional tail As String = "") As Uri
            Return New Uri(cf.Uri.AbsoluteUri.TrimEnd("/"c) & "/" & _route & tail)
        End Function

        ''' <summary>queryString, when given, is sent after "?" (for example "$top=10&amp;$skip=20"). state is not used.</summary>
        Public Function GetRange(cf As CompanyFile, queryString As String, credentials As ICompanyFileCredentials, Optional state As Object = Nothing) As PagedCollection(Of T)
            Dim tail = If(String.IsNullOrEmpty(queryString), "", "?" & queryString)
            Return Read(Of PagedCollection(Of T))(Send("GET", Address(cf, tail), credentials).Body)
        End Function

        ''' <summary>A missing record throws ApiCommunicationException with NotFound. state is not used.</summary>
        Public Function [Get](cf As CompanyFile, uid As Guid, credentials As ICompanyFileCredentials, Optional state As Object = Nothing) As T
            Return Read(Of T)(Send("GET", Address(cf, "/" & uid.ToString()), credentials).Body)
        End Function

        ''' <summary>Returns the new record's address (the Location header); its last part is the UID.</summary>
        Public Function Insert(cf As CompanyFile, entity As T, credentials As ICompanyFileCredentials, errorLevel As ErrorLevel) As String
            Return Send("POST", Address(cf), credentials, entity).Location
        End Function

        Public Sub Update(cf As CompanyFile, entity As T, credentials As ICompanyFileCredentials, errorLevel As ErrorLevel)
            Send("PUT", Address(cf, "/" & entity.UID.ToString()), credentials, entity)
        End Sub

        Public Sub Delete(cf As CompanyFile, uid As Guid, credentials As ICompanyFileCredentials, errorLevel As ErrorLevel)
            Send("DELETE", Address(cf, "/" & uid.ToString()), credentials)
        End Sub
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Services.Contact

    Public Class CustomerService
        Inherits RecordService(Of Customer)
        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService, "Contact/Customer")
        End Sub
    End Class

    Public Class EmployeeService
        Inherits RecordService(Of Employee)
        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService, "Contact/Employee")
        End Sub
    End Class

    Public Class EmployeePaymentDetailsService
        Inherits RecordService(Of EmployeePaymentDetails)
        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService, "Contact/EmployeePaymentDetails")
        End Sub
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Services.Inventory

    Public Class ItemService
        Inherits RecordService(Of Item)
        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService, "Inventory/Item")
        End Sub
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Services.Sale

    Public Class ItemInvoiceService
        Inherits RecordService(Of ItemInvoice)
        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService, "Sale/Invoice/Item")
        End Sub
    End Class

    Public Class ServiceInvoiceService
        Inherits RecordService(Of ServiceInvoice)
        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService, "Sale/Invoice/Service")
        End Sub
    End Class

    ''' <summary>Reads an invoice of either layout by its UID.</summary>
    Public Class InvoiceService
        Inherits RecordService(Of Invoice)
        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService, "Sale/Invoice")
        End Sub
    End Class

    Public Class CustomerPaymentService
        Inherits RecordService(Of CustomerPayment)
        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService, "Sale/CustomerPayment")
        End Sub
    End Class

    Public Class CreditRefundService
        Inherits RecordService(Of CreditRefund)
        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService, "Sale/CreditRefund")
        End Sub
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Services.GeneralLedger

    Public Class AccountService
        Inherits RecordService(Of Account)
        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService, "GeneralLedger/Account")
        End Sub
    End Class

    Public Class TaxCodeService
        Inherits RecordService(Of TaxCode)
        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService, "GeneralLedger/TaxCode")
        End Sub
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Services.Company

    ''' <summary>One record per file; its UID is the file's Id.</summary>
    Public Class AccountingPropertiesService
        Inherits RecordService(Of AccountingProperties)
        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService, "Company/AccountingProperties")
        End Sub
    End Class

    ''' <summary>One record per file, read from the route itself.</summary>
    Public Class CompanyPreferencesService
        Inherits RecordService(Of CompanyPreferences)
        Public Sub New(configuration As IApiConfiguration, webFactory As Object, keyService As OAuthKeyService)
            MyBase.New(configuration, webFactory, keyService, "Company/Preferences")
        End Sub

        Public Overloads Function [Get](cf As CompanyFile, credentials As ICompanyFileCredentials, Optional state As Object = Nothing) As CompanyPreferences
            Return Read(Of CompanyPreferences)(Send("GET", Address(cf), credentials).Body)
        End Function
    End Class

End Namespace
