Imports System.Reflection
Imports Xunit
Imports ZalsaLio.Core.Types.__ExternalSync

''' <summary>
''' The sync loop's fallback chain as the program holds it (its modules are the built program's own, reached by
''' reflection; the tests that set its module state share one collection, so they run one at a time): a config no
''' factory takes passes each legacy handler in turn.
''' </summary>
<Collection("The program's module state")>
Public Class FallbackChainTests
    <Fact>
    Public Sub SyncHandlerBL_PassesAConfigWithANullParameter1OnToTheNextHandler()
        Dim program = Assembly.Load("Melroro.TorraNor")
        ' A type 190 CRM copy, read from a row whose str_parameter1 is NULL.
        program.GetType("TorraNor.MelroroCommon").GetField("__global__externalSyncConfig").SetValue(Nothing, New ExternalSyncConfig With {.Id = 1, .ResourceType = 190})
        program.GetType("TorraNor.MelroroBL").GetMethod("syncHandlerBL").Invoke(Nothing, Nothing)
    End Sub
End Class
