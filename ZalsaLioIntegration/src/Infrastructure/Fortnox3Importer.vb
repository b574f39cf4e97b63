' Holds Fortnox credentials and implements the IMelroroIntegration contract; as written, both
' Articles and Accounts return Nothing to their callers.
Imports ZalsaLio.ExternalSync.Fortnox
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Models

Namespace Infrastructure
Public Class Fortnox3Importer
    Implements IMelroroIntegration

    Private Property AccessToken As String

    Private Property ClientSecret As String

    Function Articles() As FortnoxArticleImporter
        ' ConnectionCredentials is reached by name rather than through an instance, so these
        ' values are shared with any other code that uses it.
        ConnectionCredentials.AccessToken = Me.AccessToken
        ConnectionCredentials.ClientSecret = Me.ClientSecret
        Dim fnArticleConnector = New ArticleConnector
        fnArticleConnector.RequestXml = True
        fnArticleConnector.ResponseXml = True
        Return Nothing
    End Function

    Public Function Accounts() As IAccountImporter Implements IMelroroIntegration.Accounts
        Return Nothing
    End Function

End Class
End Namespace
