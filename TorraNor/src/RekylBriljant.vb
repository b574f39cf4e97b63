Partial Module MelroroBriljant

	Private _lastBriljantDsn As Object = ""


	Public Sub syncHandlerBriljant()
		' A ResourceType with no matching Case does nothing and raises no error, so a new resource
		' type needs its own Case here.
		Select Case externalSyncConfig.ResourceType
			Case 101
				Call ImportBriljantReadbackId()
			Case 84
				Call ImportBriljantArticle()
			Case 85
				Call ImportBriljantCustomer()
			Case 86
				Call ImportBriljantInvoice()
			' Case order has no effect because every value is distinct.
			Case 160
                Call ImportBriljantInvoicePayment()
            Case 87
                Call ImportBriljantPrice()
            Case 88
                Call ImportBriljantPricelist()
            Case 89
                Call ImportBriljantSupplierinvoice()
            Case 161
                Call ImportBriljantSupplierinvoicePayment()
            Case 90
                Call ImportBriljantVoucher()
            ' Code 91 is the only branch that exports; every other code imports.
            Case 91
                Call ExportBriljant()
            Case 92
                Call ImportBriljantMelroroArticle()
            Case 93
                Call ImportBriljantContacts()
            Case 94
                Call ImportBriljantSuppliers()
            Case 95
                Call ImportBriljantProfitCentres()
            Case 96
                Call ImportBriljantAccounts()
            Case 97
                Call ImportBriljantCurrencies()
            Case 98
                Call ImportBriljantProjects()
            Case 99
                Call ImportBriljantDiscounts()
        End Select
    End Sub


End Module
