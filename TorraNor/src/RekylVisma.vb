' Reads the Visma installation's variant through the ADK wrapper and returns the technology value
' it reports; an ADK error code goes to handleAdkError, and any exception is logged and gives
' Nothing.
Imports System.Data.SqlTypes
Imports System.Net.Mail
Imports AdkNetWrapper.Api
Imports Serilog
Imports ZalsaLio.Integration
Imports ZalsaLio.EntityFramework
Imports ZalsaLio.Types.Integration
Imports ZalsaLio.Types.Core
Imports ZalsaLio.Integration.Conflated.Intrastat

Partial Module MelroroVisma

    Public Function getVismaVariant(ByVal sync_visma_api_path)
        Try

            Dim technologyVariant As Integer
            Dim usesReversedCharge As Boolean
            'Returnera 1 om Technology är aktiverad, 0 om inte

            Dim response As String = ""
            Dim adkResult As ADKERROR = AdkGetVariant(technologyVariant, usesReversedCharge, response, sync_visma_api_path)
            ' A nonzero lRc marks a failed call, yet execution continues, so technologyVariant is
            ' returned even then, keeping its default 0 unless the call set it.
            If adkResult.lRc <> 0 Then
                handleAdkError(adkResult, CType(0, ADK_ERROR_TEXT_TYPE), "")
            End If

            Return technologyVariant
        Catch ex As Exception
            Serilog.Log.Error(ex, "getVismaVariant error: " & ex.Message)
            Return Nothing
        End Try
    End Function


End Module
