Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType

Partial Module MelroroBriljant

	Private _lastBriljantDsn As Object = ""


	''' <summary>
	''' Runs the one routine chosen by the configured ResourceType, or none when the value has no
	''' Case. The handlers take no arguments, so nothing reaches them through this call, and
	''' ResourceType is read only once, on entry.
	''' </summary>
	Public Sub syncHandlerBriljant()
		' A ResourceType with no matching Case does nothing and raises no error, so a new resource
		' type needs its own Case here.
		Select Case externalSyncConfig.ResourceType
			' No Try surrounds these calls, so an exception from any handler propagates straight
			' to the caller of syncHandlerBriljant.
			Case ExternalSyncType.ImportBriljantReadbackId
				Call ImportBriljantReadbackId()
			Case ExternalSyncType.ImportBriljantArticle
				Call ImportBriljantArticle()
			Case ExternalSyncType.ImportBriljantCustomer
				Call ImportBriljantCustomer()
			Case ExternalSyncType.ImportBriljantInvoice
				Call ImportBriljantInvoice()
			' Case order has no effect because every value is distinct.
			Case ExternalSyncType.ImportBriljantInvoicePayment
                Call ImportBriljantInvoicePayment()
            Case ExternalSyncType.ImportBriljantPrice
                Call ImportBriljantPrice()
            Case ExternalSyncType.ImportBriljantPricelist
                Call ImportBriljantPricelist()
            Case ExternalSyncType.ImportBriljantSupplierinvoice
                Call ImportBriljantSupplierinvoice()
            Case ExternalSyncType.ImportBriljantSupplierinvoicePayment
                Call ImportBriljantSupplierinvoicePayment()
            Case ExternalSyncType.ImportBriljantVoucher
                Call ImportBriljantVoucher()
            ' Code 91 is the only branch that exports; every other code imports.
            Case ExternalSyncType.ExportBriljant
                Call ExportBriljant()
            ' The enum value and the handler name differ here, so searching for one will not find
            ' the other.
            Case ExternalSyncType.ImportBriljantRekylArticle
                Call ImportBriljantMelroroArticle()
            Case ExternalSyncType.ImportBriljantContacts
                Call ImportBriljantContacts()
            Case ExternalSyncType.ImportBriljantSuppliers
                Call ImportBriljantSuppliers()
            Case ExternalSyncType.ImportBriljantProfitCentres
                Call ImportBriljantProfitCentres()
            Case ExternalSyncType.ImportBriljantAccounts
                Call ImportBriljantAccounts()
            Case ExternalSyncType.ImportBriljantCurrencies
                Call ImportBriljantCurrencies()
            Case ExternalSyncType.ImportBriljantProjects
                Call ImportBriljantProjects()
            ' Each Case calls a different handler, so no two resource types share an import
            ' routine.
            Case ExternalSyncType.ImportBriljantDiscounts
                Call ImportBriljantDiscounts()
        End Select
    End Sub


End Module
