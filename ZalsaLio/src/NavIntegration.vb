' Supplies the database context and current time through settable hooks, so callers can inject a
' context factory, a fixed context or a fixed clock instead of the defaults.
#Region " Options "

Option Strict On
Option Explicit On
Option Infer Off

#End Region

#Region " Imports "

Imports ZalsaLio.Data.Models
Imports Serilog
Imports System.Data.SqlClient

Imports System.Web.Services
Imports System.Web.Script.Serialization

#End Region

Partial Module NavIntegration

#Region " Constructor "

    Public Property RekylContextOverride As RekylContext

    Public Property RekylContextFactory As Func(Of RekylContext)

    Private Function CreateRekylContext() As RekylContext
        If (RekylContextOverride Is Nothing And RekylContextFactory Is Nothing) Then
            Return New RekylContext(RekylCommon.dsn)
        Else
            ' A set factory wins over the override and runs on every call, whereas the override
            ' hands back the same instance each time.
            If RekylContextFactory IsNot Nothing Then
                Return RekylContextFactory.Invoke()
            Else
                Return RekylContextOverride
            End If
        End If

    End Function

    Public Property DateTimeOverride As Date?

    Private Function GetDateTimeNow() As Date
        ' Without an override each call reads the system clock; setting one freezes time at that
        ' value.
        If (DateTimeOverride Is Nothing) Then
            Return Now
        Else
            Return DateTimeOverride.Value
        End If
    End Function

#End Region

End Module
