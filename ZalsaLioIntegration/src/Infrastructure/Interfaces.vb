Namespace Infrastructure
''' <summary>
''' An outside system the program imports from; Fortnox3Importer is the one implementation and
''' its members return Nothing, so these contracts carry only what it names.
''' </summary>
Public Interface IMelroroIntegration
    Function Accounts() As IAccountImporter
End Interface

Public Interface IAccountImporter
End Interface

Public Interface IArticleImporter
End Interface
End Namespace
