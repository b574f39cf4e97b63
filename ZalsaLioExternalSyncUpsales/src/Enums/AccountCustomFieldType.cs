using System;

namespace ZalsaLio.ExternalSync.Upsales.Enums
{
    /// <summary>
    /// Enum representing the types of custom fields available on accounts
    /// </summary>
    public enum AccountCustomFieldType
    {
        /// <summary>
        /// Values are explicit; casts to and from int use these numbers.
        /// </summary>
        Orgnumber = 1,
        InvoiceEmail = 5
    }
}
