' Stand-in for the AccountRight SDK (not served by any registry here): the configuration,
' company-file credentials, error level and the exceptions the SDK calls throw.

Namespace MYOB.AccountRight.SDK

    Public Interface IApiConfiguration
        ReadOnly Property ApiBaseUrl As String
        ReadOnly Property ClientId As String
        ReadOnly Property ClientSecret As String
        ReadOnly Property RedirectUrl As String
        ''' <summary>True for the cloud form: requests then carry the key service's access token.</summary>
        ReadOnly Property IsCloud As Boolean
    End Interface

    Public Class ApiConfiguration
        Implements IApiConfiguration

        ''' <summary>Desktop form: the server's address, for example http://localhost:8080/accountright.</summary>
        Public Sub New(apiBaseUrl As String)
            Me.ApiBaseUrl = apiBaseUrl
        End Sub

        ''' <summary>Cloud form: the developer key and secret, the sign-in redirect address and the API address.</summary>
        Public Sub New(clientId As String, clientSecret As String, redirectUrl As String, apiBaseUrl As String, isCloud As Boolean)
            Me.ClientId = clientId
            Me.ClientSecret = clientSecret
            Me.RedirectUrl = redirectUrl
            Me.ApiBaseUrl = apiBaseUrl
            Me.IsCloud = isCloud
        End Sub

        Public ReadOnly Property ApiBaseUrl As String Implements IApiConfiguration.ApiBaseUrl
        Public ReadOnly Property ClientId As String Implements IApiConfiguration.ClientId
        Public ReadOnly Property ClientSecret As String Implements IApiConfiguration.ClientSecret
        Public ReadOnly Property RedirectUrl As String Implements IApiConfiguration.RedirectUrl
        Public ReadOnly Property IsCloud As Boolean Implements IApiConfiguration.IsCloud
    End Class

    Public Interface ICompanyFileCredentials
        ReadOnly Property Username As String
        ReadOnly Property Password As String
    End Interface

    Public Class CompanyFileCredentials
        Implements ICompanyFileCredentials

        Public Sub New(username As String, password As String)
            Me.Username = username
            Me.Password = password
        End Sub

        Public ReadOnly Property Username As String Implements ICompanyFileCredentials.Username
        Public ReadOnly Property Password As String Implements ICompanyFileCredentials.Password
    End Class

    ''' <summary>How warnings are treated on a change. The stand-in server raises no warnings.</summary>
    Public Enum ErrorLevel
        IgnoreWarnings
        WarningsAsErrors
    End Enum

    ''' <summary>
    ''' A request that failed. StatusCode is what the server answered (0 when nothing answered);
    ''' InnerException is the WebException when nothing answered.
    ''' </summary>
    Public Class ApiCommunicationException
        Inherits Exception

        Public Sub New(message As String, statusCode As HttpStatusCode, Optional innerException As Exception = Nothing)
            MyBase.New(message, innerException)
            Me.StatusCode = statusCode
        End Sub

        Public ReadOnly Property StatusCode As HttpStatusCode
    End Class

    ''' <summary>A change the server refused (400) with a list of errors.</summary>
    Public Class ApiValidationException
        Inherits ApiCommunicationException

        Public Sub New(errors As List(Of [Error]))
            MyBase.New(String.Join(Environment.NewLine, errors.Select(Function(e) e.Message)), HttpStatusCode.BadRequest)
            Me.Errors = errors
        End Sub

        Public ReadOnly Property Errors As List(Of [Error])
    End Class

    Public Class [Error]
        Public Property Name As String
        Public Property Message As String
        Public Property AdditionalDetails As String
    End Class

End Namespace
