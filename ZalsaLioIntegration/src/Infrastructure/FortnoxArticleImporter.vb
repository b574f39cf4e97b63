' Declares a Fortnox article importer type for the IArticleImporter contract, with no members of
' its own.
Imports ZalsaLio.ExternalSync.Fortnox
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Models
Imports Serilog


Namespace Infrastructure
Public Class FortnoxArticleImporter
    Implements IArticleImporter


End Class
End Namespace
