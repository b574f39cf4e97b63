using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    /// <summary>
    /// Rekyl: Kunder
    /// </summary>
    public class Customer
    {
        /// <summary>
        /// Every flag here (Inactive, PrivateCustomer, BuildService, ManualExport) is a
        /// non-nullable bool bound to an int_ key, so a JSON null for one of them fails
        /// deserialization. AdministrationFee, time_modified and Guid are nullable and read null
        /// when the key is null or missing. Guid is the field named as the uniqueness key, so
        /// records that arrive without it cannot be told apart by it. PaymentTerm is free text, and
        /// the day counts in its comment are not parsed into numbers. CustomerResponse reads the
        /// same keys with some flags typed int?, so a type change on one side does not carry over
        /// to the other.
        /// </summary>
        public string odataetag { get; set; }

        /// <summary>
        /// Kundnummer.
        /// </summary>
        [JsonProperty("str_no")]
        public string No { get; set; }

        /// <summary>
        /// Är inte samma som f-skatt-status.
        /// </summary>
        [JsonProperty("str_corporateno")]
        public string CorporateNo { get; set; }

        /// <summary>
        /// Kundens namn.
        /// </summary>
        [JsonProperty("str_invoice_name")]
        public string InvoiceName { get; set; }

        /// <summary>
        /// Rad 1 av adressen.
        /// </summary>
        [JsonProperty("str_invoice_address1")]
        public string InvoiceAddress1 { get; set; }

        /// <summary>
        /// Rad 2 av adressen.
        /// </summary>
        [JsonProperty("str_invoice_address2")]
        public string InvoiceAddress2 { get; set; }

        /// <summary>
        /// Postnummer.
        /// </summary>
        [JsonProperty("str_invoice_postcode")]
        public string InvoicePostcode { get; set; }

        /// <summary>
        /// Ort.
        /// </summary>
        [JsonProperty("str_invoice_city")]
        public string InvoiceCity { get; set; }

        /// <summary>
        /// Telefon.
        /// </summary>
        [JsonProperty("str_invoice_phone")]
        public string InvoicePhone { get; set; }

        /// <summary>
        /// Prislista.
        /// </summary>
        [JsonProperty("str_pricelist")]
        public string PriceList { get; set; }

        /// <summary>
        /// Email.
        /// </summary>
        [JsonProperty("str_invoice_email")]
        public string InvoiceEmail { get; set; }

        /// <summary>
        /// Mobiltelefon.
        /// </summary>
        [JsonProperty("str_invoice_mobile")]
        public string InvoiceMobile { get; set; }

        /// <summary>
        /// Momsnr.
        /// </summary>
        [JsonProperty("str_vatno")]
        public string VatNo { get; set; }

        /// <summary>
        /// Inaktiv.
        /// </summary>
        [JsonProperty("int_inactive")]
        public bool Inactive { get; set; }

        /// <summary>
        /// Används i Rekyl för e-faktura (rimligen INTE för addressering av företaget, som kan sköta detta).
        /// </summary>
        [JsonProperty("str_einvoice_id")]
        public string EInvoiceId { get; set; }

        /// <summary>
        /// Privatperson.
        /// </summary>
        [JsonProperty("int_private_customer")]
        public bool PrivateCustomer { get; set; }

        /// <summary>
        /// Administrationskostnad.
        /// </summary>
        [JsonProperty("dec_administration_fee")]
        public decimal? AdministrationFee { get; set; }

        /// <summary>
        /// SKV-skattereduktion anledning
        /// </summary>
        [JsonProperty("str_tax_reduction_description_or_property")]
        public string TaxReductionDescriptionOrProperty { get; set; }

        /// <summary>
        /// SKV-skattereduktion nr
        /// </summary>
        [JsonProperty("str_tax_reduction_housing_cooperative_identity_number")]
        public string TaxReductionHousingCooperativeIdentityNumber { get; set; }

        /// <summary>
        /// Build service (avancerad faktura)
        /// </summary>
        [JsonProperty("int_buildservice")]
        public bool BuildService { get; set; }

        /// <summary>
        /// Manual export (avancerad faktura)
        /// </summary>
        [JsonProperty("int_manualexport")]
        public bool ManualExport { get; set; }

        /// <summary>
        /// Betalningsvillkor 10,20, 30 dagar.
        /// </summary>
        [JsonProperty("str_paycond")]
        public string PaymentTerm { get; set; }

        /// <summary>
        /// Senast ändrad, ska sättas först när infon ändrats.
        /// </summary>
        [JsonProperty("time_modified")]
        public DateTime? time_modified { get; set; }

        /// <summary>
        /// Det fält som används för att avgöra unikhet.
        /// </summary>
        [JsonProperty("guid_id")]
        public Guid? Guid { get; set; }
    }
}
