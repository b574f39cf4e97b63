/*
 * Gathers what Import in IWorkorderRepository needs to import one workorder, and that call returns
 * an IWorkorderImportDtoResult. A few members are plain values rather than mapped fields: the
 * company, the two project segments and the specification texts. Nearly every workorder column is
 * an IModelValueMappingField typed to its target value, including thirty integer and thirty text
 * custom slots. AllowUpdate and the two Should... methods are answered by the implementation
 * itself instead of a mapped column. Pre-invoice lines travel with the workorder as a nested
 * sequence of IPreInvoiceLineManualImportDto.
 */
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Models;
using ZalsaLio.Core.Types.ModelValueMapping;
using ZalsaLio.Core.Types.ProjectSegments;
using System;
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface IWorkorderImportDto
    {
        /// <summary>
        /// The company is a non-nullable int, unlike the nullable values carried by many of the
        /// mapped columns below.
        /// </summary>
        int CompanyId { get; }
        /// <summary>
        /// Project and DefaultProject share the IProjectSegments type, so the compiler will not
        /// catch the two being swapped in an implementation.
        /// </summary>
        IProjectSegments Project { get; }
        IProjectSegments DefaultProject { get; }
        /// <summary>
        /// Unlike the Manager and Salesman columns further down, these four specification members
        /// are bare strings, not IModelValueMappingField wrappers.
        /// </summary>
        string WorkorderSpecification { get; }
        string ProjectSpecification { get; }
        string ManagerSpecification { get; }
        string SalesmanSpecification { get; }

        /// <summary>
        /// From here on, each column's type argument fixes the value type every implementation must
        /// supply, so changing it breaks all implementers.
        /// </summary>
        IModelValueMappingField<string> ProjectNumber { get; } 
        IModelValueMappingField<string> ContactPerson { get; }
        IModelValueMappingField<string> ContactPhone { get; }
        IModelValueMappingField<string> ContactEmail { get; }
        IModelValueMappingField<string> Description { get; }
        IModelValueMappingField<string> Comment { get; }
        IModelValueMappingField<string> PriceListSeperate { get; }
        IModelValueMappingField<string> InvoiceMarkingSeparate { get; }
        IModelValueMappingField<string> Workingsite { get; }
        IModelValueMappingField<string> City { get; }
        /// <summary>
        /// Start maps to a nullable DateTime while Time stays text, so the date and the time are
        /// carried in different forms.
        /// </summary>
        IModelValueMappingField<DateTime?> Start { get; }
        IModelValueMappingField<string> Time { get; }
        IModelValueMappingField<string> Salesman { get; }
        IModelValueMappingField<string> Manager { get; }

        /// <summary>
        /// Thirty numbered integer custom slots, Custom1 to Custom30; adding one means adding it to
        /// every implementation of this interface.
        /// </summary>
        IModelValueMappingField<int?> Custom1 { get; }
        IModelValueMappingField<int?> Custom2 { get; }
        IModelValueMappingField<int?> Custom3 { get; }
        IModelValueMappingField<int?> Custom4 { get; }
        IModelValueMappingField<int?> Custom5 { get; }
        IModelValueMappingField<int?> Custom6 { get; }
        IModelValueMappingField<int?> Custom7 { get; }
        IModelValueMappingField<int?> Custom8 { get; }
        IModelValueMappingField<int?> Custom9 { get; }
        IModelValueMappingField<int?> Custom10 { get; }
        IModelValueMappingField<int?> Custom11 { get; }
        IModelValueMappingField<int?> Custom12 { get; }
        IModelValueMappingField<int?> Custom13 { get; }
        IModelValueMappingField<int?> Custom14 { get; }
        IModelValueMappingField<int?> Custom15 { get; }
        IModelValueMappingField<int?> Custom16 { get; }
        IModelValueMappingField<int?> Custom17 { get; }
        IModelValueMappingField<int?> Custom18 { get; }
        IModelValueMappingField<int?> Custom19 { get; }
        IModelValueMappingField<int?> Custom20 { get; }
        IModelValueMappingField<int?> Custom21 { get; }
        IModelValueMappingField<int?> Custom22 { get; }
        IModelValueMappingField<int?> Custom23 { get; }
        IModelValueMappingField<int?> Custom24 { get; }
        IModelValueMappingField<int?> Custom25 { get; }
        IModelValueMappingField<int?> Custom26 { get; }
        IModelValueMappingField<int?> Custom27 { get; }
        IModelValueMappingField<int?> Custom28 { get; }
        IModelValueMappingField<int?> Custom29 { get; }
        IModelValueMappingField<int?> Custom30 { get; }

        /// <summary>
        /// Thirty text custom slots, CustomText1 to CustomText30, matching the integer slots above
        /// in count and numbering.
        /// </summary>
        IModelValueMappingField<string> CustomText1 { get; }
        IModelValueMappingField<string> CustomText2 { get; }
        IModelValueMappingField<string> CustomText3 { get; }
        IModelValueMappingField<string> CustomText4 { get; }
        IModelValueMappingField<string> CustomText5 { get; }
        IModelValueMappingField<string> CustomText6 { get; }
        IModelValueMappingField<string> CustomText7 { get; }
        IModelValueMappingField<string> CustomText8 { get; }
        IModelValueMappingField<string> CustomText9 { get; }
        IModelValueMappingField<string> CustomText10 { get; }
        IModelValueMappingField<string> CustomText11 { get; }
        IModelValueMappingField<string> CustomText12 { get; }
        IModelValueMappingField<string> CustomText13 { get; }
        IModelValueMappingField<string> CustomText14 { get; }
        IModelValueMappingField<string> CustomText15 { get; }
        IModelValueMappingField<string> CustomText16 { get; }
        IModelValueMappingField<string> CustomText17 { get; }
        IModelValueMappingField<string> CustomText18 { get; }
        IModelValueMappingField<string> CustomText19 { get; }
        IModelValueMappingField<string> CustomText20 { get; }
        IModelValueMappingField<string> CustomText21 { get; }
        IModelValueMappingField<string> CustomText22 { get; }
        IModelValueMappingField<string> CustomText23 { get; }
        IModelValueMappingField<string> CustomText24 { get; }
        IModelValueMappingField<string> CustomText25 { get; }
        IModelValueMappingField<string> CustomText26 { get; }
        IModelValueMappingField<string> CustomText27 { get; }
        IModelValueMappingField<string> CustomText28 { get; }
        IModelValueMappingField<string> CustomText29 { get; }
        IModelValueMappingField<string> CustomText30 { get; }

        /// <summary>
        /// OrderType and DebitMethod, like Status and OfficeId below, are mapped as nullable
        /// integers rather than enums.
        /// </summary>
        IModelValueMappingField<int?> OrderType { get; }
        IModelValueMappingField<int?> DebitMethod { get; }
        IModelValueMappingField<string> CustomerNumber { get; }
        IModelValueMappingField<string> Postcode { get; }
        /// <summary>
        /// Status is a nullable int here, whereas IUpdateStatusDto and the external update results
        /// use the WorkorderStatus enum, so moving a value between them needs a cast.
        /// </summary>
        IModelValueMappingField<int?> Status { get; }
        /// <summary>
        /// ExternalSystem and ExternalReference are mapped per workorder here; the repository's
        /// SetExternalData takes the same pair for an existing workorder by its id.
        /// </summary>
        IModelValueMappingField<string> ExternalSystem { get; }
        IModelValueMappingField<string> ExternalReference { get; }
        IModelValueMappingField<string> OrderMarking { get; }
        IModelValueMappingField<string> CorporateNoSeparate { get; }
        IModelValueMappingField<string> InvoiceNameSeparate { get; }
        IModelValueMappingField<string> BuyerNameSeparate { get; }
        IModelValueMappingField<string> BuyerPhoneSeparate { get; }
        IModelValueMappingField<string> BuyerEmailSeparate { get; }
        /// <summary>
        /// AllowUpdate is a plain bool from the implementation, not a mapped column, so it is not
        /// read through a mapping field.
        /// </summary>
        bool AllowUpdate { get; }
        /// <summary>
        /// These two are methods rather than properties, so an implementation can work out each
        /// answer from its other members whenever it is called.
        /// </summary>
        bool ShouldCopyInvoiceToInvoiceSeparate();
        bool ShouldSetCustomerToInvoiceSeparate();
        IModelValueMappingField<int?> OfficeId { get; }

        /// <summary>
        /// The pre-invoice lines to import with this workorder; an empty sequence means the
        /// workorder brings no lines.
        /// </summary>
        IEnumerable<IPreInvoiceLineManualImportDto> PreInvoiceLineManualImportDtos { get; }
    }
}
