' Stand-in for the AccountRight cloud sign-in, which can't be reached here: the person is asked
' for the sign-in code, and the code itself is taken as the access token for a fixed lifetime.
' Requests in cloud mode carry it as a Bearer token.

Namespace MYOB.AccountRight.SDK

    Public Class OAuthTokens
        Public Property AccessToken As String
        Public Property RefreshToken As String
        ''' <summary>Lifetime in seconds from ReceivedTime.</summary>
        Public Property ExpiresIn As Integer
        Public Property ReceivedTime As Date

        Public ReadOnly Property HasExpired As Boolean
            Get
                Return Date.Now >= ReceivedTime.AddSeconds(ExpiresIn)
            End Get
        End Property
    End Class

    ''' <summary>Holds the tokens the services send.</summary>
    Public Class OAuthKeyService
        Public Property OAuthResponse As OAuthTokens
    End Class

    Public Class OAuthService
        Private Const TokenLifetimeSeconds As Integer = 1200

        Public Sub New(configuration As IApiConfiguration)
        End Sub

        ''' <summary>Turns a sign-in code into tokens; an empty code (sign-in cancelled) fails as unauthorised.</summary>
        Public Function GetTokens(code As String) As OAuthTokens
            If String.IsNullOrWhiteSpace(code) Then
                Throw New ApiCommunicationException("No sign-in code was given.", HttpStatusCode.Unauthorized)
            End If
            Return New OAuthTokens With {.AccessToken = code.Trim(), .RefreshToken = code.Trim(),
                                         .ExpiresIn = TokenLifetimeSeconds, .ReceivedTime = Date.Now}
        End Function
    End Class

    Public NotInheritable Class OAuthLogin
        ''' <summary>Asks the person for the code the sign-in page gave; "" when cancelled.</summary>
        Public Shared Function GetAuthorizationCode(configuration As IApiConfiguration) As String
            Return InputBox($"Sign in to AccountRight for the app {configuration.ClientId} and enter the code sent to {configuration.RedirectUrl}:",
                            "AccountRight sign-in")
        End Function
    End Class

End Namespace
