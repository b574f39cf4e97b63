''' <summary>
''' The AKCS step of the legacy sync chain. No resource type, setting or table for AKCS is named
''' anywhere in the program, so no config selects work here and the step does nothing.
''' </summary>
Module MelroroAKCS
    Sub syncHandlerAkcs()
    End Sub
End Module
