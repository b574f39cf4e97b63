using System;

namespace ZalsaLio.Core.Infrastructure.ImportedVouchers
{
    /// <summary>
    /// Defines the properties and methods of the IImportedVoucherDto
    /// </summary>
    public interface IImportedVoucherDto
    {
        /// <summary>
        /// Imported Voucher DocumentNo
        /// </summary>
        int? DocumentNo { get; }

        /// <summary>
        /// Imported Voucher ´Type
        /// </summary>
        string Type { get; }

        /// <summary>
        /// Imported Voucher ´Company
        /// </summary>
        int? Company { get; }

        /// <summary>
        /// Imported Voucher Verification as a number. StrVerification below is a separate string
        /// member.
        /// </summary>
        int? Verification { get; }

        /// <summary>
        /// Imported Voucher Row
        /// </summary>
        int? Row { get; }

        /// <summary>
        /// Imported Voucher StrVerification
        /// </summary>
        string StrVerification { get; }

        /// <summary>
        /// Imported Voucher ´Date
        /// </summary>
        string Date { get; }

        /// <summary>
        /// Imported Voucher Info
        /// </summary>
        string Info { get; }

        /// <summary>
        /// Imported Voucher Sum
        /// </summary>
        decimal? Sum { get; }

        /// <summary>
        /// Imported Voucher Project0
        /// </summary>
        int? Project0 { get; }

        /// <summary>
        /// Imported Voucher Project1
        /// </summary>
        int? Project1 { get; }

        /// <summary>
        /// Imported Voucher Project2
        /// </summary>
        int? Project2 { get; }

        /// <summary>
        /// Imported Voucher YearId
        /// </summary>
        string YearId { get; }

        /// <summary>
        /// Imported Voucher AccountNumber
        /// </summary>
        string AccountNumber { get; }

        /// <summary>
        /// Imported Voucher Deleted
        /// </summary>
        int? Deleted { get; }

        /// <summary>
        /// Imported Voucher Project
        /// </summary>
        string Project { get; }

        /// <summary>
        /// Imported Voucher Dim3 to Dim7 are free strings, unlike the nullable int Project0 to
        /// Project2.
        /// </summary>
        string Dim3 { get; }

        string Dim4 { get; }

        string Dim5 { get; }

        string Dim6 { get; }

        string Dim7 { get; }

        /// <summary>
        /// Imported Voucher Guid
        /// </summary>
        Guid? Guid { get; }
        /// <summary>
        /// Imported Voucher ReferenceType
        /// </summary>
        string ReferenceType { get; }

        /// <summary>
        /// Debit and Credit are nullable, and each may be null independently of Sum.
        /// </summary>
        decimal? Debit { get; }

        decimal? Credit { get; }
    }
}
