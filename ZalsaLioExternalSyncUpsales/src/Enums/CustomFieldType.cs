/*
 * Numbered kinds of custom field. Each member's value is set explicitly and the ids have gaps, so
 * the numbers stay the same if members are added or reordered, and the names do not follow the
 * numeric order.
 */
using System;

namespace ZalsaLio.ExternalSync.Upsales.Enums
{
    /// <summary>
    /// Enum representing the types of custom fields available
    /// </summary>
    public enum CustomFieldType
    {
        InvoiceMarking = 1,
        OmvandByggmoms = 5,
        FakturaKommentar = 6,
        WorkingSite = 9,
        WorkorderDescription = 11,
        ProjectType = 13,
        RotFastighet = 14,
        RotPersonnummer = 15,
        City = 17,
        RotPrice = 19,
        OrderStart = 20,
        SkickaInstallationsprotokoll = 21,
        BV2Forkalkyl = 22,
        Affarsomrade = 24,
        DateStart = 26,
        SkiftB = 29,
        ContactName = 34,
        ContactEmail = 36,
        ContactPhone = 37,
        InvoiceName = 46,
        ProjectPrefix3 = 47,
        Reserved3 = 48,
        Reserved6 = 49,
    }
}
