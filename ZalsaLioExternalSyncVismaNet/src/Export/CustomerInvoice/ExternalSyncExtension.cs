/*
 * Turns an exported XML invoice model into a customer invoice request for the ERP API.
 * CreateCustomerInvoiceRequest reads header fields from the root element and builds one line per
 * "row" child through CreateCustomerInvoiceLine. The sub-account mapper gets a copy of the root
 * for each row, so the model's own XML is not changed. After the request is built, the ROT/RUT
 * tax-reduction details are added to it. The static tables turn integer codes in the XML into the
 * string names the API expects, and GetIds reads integer id lists from the root.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Export;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace ZalsaLio.ExternalSync.VismaNet.Export.CustomerInvoice;

public static class ExternalSyncExtension
{
    /// <summary>
    /// Maps int_housework codes to line item types. For example, "2" becomes "MaterialCost".
    /// </summary>
    private static readonly Dictionary<int, string> HouseWorkMapping = new Dictionary<int, string>
    {
        {1, "Service"},
        {2, "MaterialCost"},
        {3, "OtherCost"}
    };
    
    /// <summary>
    /// Maps int_houseworktype codes to type-of-work names. The strings are sent exactly as written
    /// here.
    /// </summary>
    private static readonly Dictionary<int, string> HouseWorkTypeMapping = new Dictionary<int, string>
    {
        {1,  "Babysitting" },
        {2,  "Construction" },
        {3,  "Electricty Work" },
        {4,  "Relocation Services" },
        {5,  "Glass Work" },
        {6,  "IT Services" },
        {7,  "Cloth Maintenace" },
        {8,  "Drain Work" },
        {9,  "Bricklaying" },
        {10,  "Painting" },
        {11,  "Personal care" },
        {12,  "Kitchen appliance" },
        {13,  "Snow Job" },
        {14,  "Cleaning" },
        {15,  "Gardening" },
        {16,  "Plumbing" },
        {17,  "Supervision Of Housing" },
        {18,  "Furniture" },
        {19,  "Transport To Sales" },
        {20,  "Laundry" }
    };

    public static CustomerInvoiceRequest CreateCustomerInvoiceRequest
        (
            this IExternalSyncModelResult model,
            MelroroSubAccounts subAccounts,
            bool enableFjkodSupport
        )
    {
        var root = model.GetRoot();

        // We want clone this root element so we can modify it in the segment
        // extension without modifying the original model.
        var subAccountRoot = new XElement(root);

        subAccountRoot.ReplaceAttributes(root.Attributes().ToArray());

        // When the root's int_buildservice is exactly "1", VAT code "08" replaces the VAT code on
        // every line.
        var isDeductionOfVat = root.Element("int_buildservice")?.Value == "1";
        
        var invoiceText = root.Element("str_invoicetext")?.Value;

        var defaultAccount = root.Element("str_default_account")?.Value;

        var lines = new List<CustomerInvoiceLine>();
        foreach (var line in root.Elements("row"))
        {
            // Text rows with no name are skipped before mapping, so they produce no invoice line
            // and no sub-account lookup.
            if (IsEmptyTextRow(line))
            {
                continue;
            }
            
            var invoiceLine = line.CreateCustomerInvoiceLine(defaultAccount);
            
            if (isDeductionOfVat)
            {
                invoiceLine.vatCodeId = new Value<string>("08");
            }
            
            var segments = subAccounts.MapCustomerInvoice(subAccountRoot, line);
            // The subaccount is set only when the mapper returns at least one segment; otherwise
            // it keeps its default.
            if (segments.Any())
            {
                invoiceLine.subaccount = segments
                    .Select(x => new Segment
                    {
                        SegmentId = x.SegmentId,
                        Value = x.Value
                    })
                    .ToArray();
            }
            
            lines.Add(invoiceLine);
        }

        var request = new CustomerInvoiceRequest
        {
            customerRefNumber = new Value<string>(root.Element("str_invoicemarking")?.Value),
            customerNumber = new Value<string>(root.Element("str_no")?.Value),
            externalReference = new Value<string>(root.Element("str_invoice_name")?.Value),
            contractDocRef = new Value<string>(root.Element("str_project")?.Value),
            documentDate = new Value<DateTime>(DateTime.TryParse(root.Element("time_date")?.Value, out var date) ? date : DateTime.Today),
            invoiceText = new Value<string>(
                invoiceText?.Length > 150 ? invoiceText.Substring(0, 150) : invoiceText),
            invoiceContact = new Value<InvoiceContact>(
                new InvoiceContact {
                    name = new Value<string>(root.Element("str_invoice_name")?.Value),
                    overrideContact = new Value<bool>(false),
                }),
            billingAddress = new Value<Billingaddress>(new Billingaddress {
                addressLine1 = new Value<string>(root.Element("str_invoice_address1")?.Value),
                addressLine2 = new Value<string>(root.Element("str_invoice_address2")?.Value),
                postalCode = new Value<string>(root.Element("str_invoice_postcode")?.Value),
                city = new Value<string>(root.Element("str_invoice_city")?.Value),
                overrideAddress = new Value<bool>(true)
            }),
            invoiceLines = lines.ToArray(),
            hold = root.GetHoldValue()
        };

        // The salesperson is set only when the flag is on, and it is taken from int_manager.
        if (enableFjkodSupport)
        {
            request.salesperson = new Value<string>(root.Element("int_manager")?.Value);
        }


        // This runs after the request exists because it writes the rotRutDetails and deduction
        // flag onto that object.
        SetRotrutdetails(request, root);

        return request;
    }

    /// <summary>
    /// Builds one API line from a row element. Quantity and price are parsed with the invariant
    /// culture, so "2.5" means two and a half, and a value that fails to parse becomes 0. The
    /// manual amount is quantity × unit price, so 2.5 × 40 gives 100. The discount percent is sent
    /// separately and is not subtracted from that amount. A blank account number sends no account
    /// on the line.
    /// </summary>
    public static CustomerInvoiceLine CreateCustomerInvoiceLine(this XElement line, string accountNumber)
    {
        // Parse quantity and price
        decimal.TryParse(line.Element("dec_quantity")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out var quantity);
        decimal.TryParse(line.Element("dec_price")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out var unitPrice);

        // Calculate manual amount
        var manualAmount = quantity * unitPrice;

        // Create invoice line
        var invoiceLine = new CustomerInvoiceLine
        {
            inventoryNumber = new Value<string>(line.Element("str_imported_articleno")?.Value),
            description = new Value<string>(line.Element("str_name")?.Value),
            quantity = new Value<decimal>(quantity),
            uom = new Value<string>(line.Element("str_unit")?.Value),
            unitPriceInCurrency = new Value<decimal>(unitPrice),
            discountPercent = new Value<decimal>(
                decimal.TryParse(line.Element("dec_discount")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out var d) ? d : decimal.Zero),
            manualAmountInCurrency = new Value<decimal>(manualAmount),
            operation = "Insert",
            itemType = line.ParseValueMapping("int_housework", HouseWorkMapping),
            typeOfWork = line.ParseValueMapping("int_houseworktype", HouseWorkTypeMapping),
            accountNumber = string.IsNullOrWhiteSpace(accountNumber) 
                ? (Value<string>?)null
                : new Value<string>(accountNumber)
        };

        // Set the start date on the invoice line if it exists and can be parsed
        if (DateTime.TryParse(line.Element("time_date")?.Value, out var startDate))
        {
            // startDate is set only when the row's time_date parses; otherwise the line has none.
            invoiceLine.startDate = new Value<DateTime>(startDate);
        }

        return invoiceLine;
    }

    // Determines whether a row is an empty text row (text row type without any text) and should be ignored
    private static bool IsEmptyTextRow(XElement line)
    {
        // Only rows with type exactly "T" can be skipped. A row of another type is kept even when
        // its name is empty.
        var isTextRow = line.Element("str_type_of_row")?.Value == "T";
        return isTextRow && string.IsNullOrWhiteSpace(line.Element("str_name")?.Value);
    }
    
    /// <summary>
    /// Returns null when the element is missing or empty, is not an integer, or has no entry in the
    /// table. For example, int_housework "4" gives null.
    /// </summary>
    private static Value<string>? ParseValueMapping(this XElement element, string elementName, Dictionary<int, string> mapping)
    {
        var strValue = element.Element(elementName)?.Value;
        if (string.IsNullOrEmpty(strValue)) return null;

        if (!int.TryParse(strValue, out var value))
        {
            return null;
        }
            
        if (mapping.TryGetValue(value, out var result))
        {
            return new Value<string>(result);
        }
        return null;
    }
    
    private static string ParseRotRutDetailsType(this XElement element)
    {
        // int_taxreductiontype is used to determine if the invoice will be ROT/RUT or Green Tech (Gröna ROT).
        // Visma Net supports both types; We do not support Green Tech/Gröna ROT.
        if (!int.TryParse(element.Element("int_taxreductiontype")?.Value, out var taxReductionType))
        {
            return null;
        }

        // Only codes 1 and 2 produce a type. Code 3 and every other value give null, so no ROT/RUT
        // details are written for them.
        switch (taxReductionType)
        {
            case 1:
                return "Rot";
            case 2:
                return "Rut";
            default:
                return null;
        }
    }

    /// <summary>
    /// Prefixes a Swedish personal ID with its century.
    /// </summary>
    /// <remarks>
    /// Prefixes "19" when the leading two-digit year is not before the current two-digit year, else "20".
    /// Returns null if input is null/whitespace; values that are too short or do not start with digits are returned as is.
    /// </remarks>
    private static string NormalizePersonalId(this string value)
    {
        if (string.IsNullOrWhiteSpace(value))
            return null;

        // Keep the old behavior: if too short, return as is.
        if (value.Length < 2)
            return value;

        // Depends on the clock. If the current two-digit year is 30, an ID starting "45" becomes
        // "1945…" and one starting "12" becomes "2012…". A prefix equal to 30 also gets "19".
        var currentTwoDigitYear = DateTime.Now.Year % 100;

        return int.TryParse(value.Substring(0, 2), out var yy)
            ? (yy >= currentTwoDigitYear ? "19" + value : "20" + value)
            : value;
    }
    
    private static void SetRotrutdetails(CustomerInvoiceRequest request, XElement element)
    {
        var rotRutsType = element.ParseRotRutDetailsType();
        if (rotRutsType == null)
        {
            return;
        }

        var rotrutdetails = new Rotrutdetails
        {
            distributedAutomaticaly = new Value<bool>(true),
            type = new Value<string>(rotRutsType),
            // Only one distribution (person) per invoice is supported.
            distribution = new[]
            {
                new Distribution
                {
                    operation = "Insert",
                    personalId = new Value<string>(element.Element("str_corporateno")?.Value.NormalizePersonalId()),
                }
            }
        };

        // Normalize to avoid potential NREs.
        var propertyDescriptionOrProperty = element.Element("str_tax_reduction_description_or_property")?.Value ?? string.Empty;
        var housingNr = element.Element("str_tax_reduction_housing_cooperative_identity_number")?.Value ?? string.Empty;

        // A blank cooperative number means a property: the description goes to estate. Otherwise
        // the description goes to the apartment field and the number to organizationNbr.
        if (string.IsNullOrWhiteSpace(housingNr))
        {
            rotrutdetails.estate = new Value<string>(propertyDescriptionOrProperty);
        }
        else
        {
            rotrutdetails.appartment = new Value<string>(propertyDescriptionOrProperty);
            rotrutdetails.organizationNbr = new Value<string>(housingNr);
        }

        request.rotRutDetails = rotrutdetails;
        // The deductible-document flag is set only on this path, that is, only for Rot or Rut
        // invoices.
        request.domesticServicesDeductibleDocument = new Value<bool>(true);
    }

    private static Value<bool>? GetHoldValue(this XElement element)
    {
        // If the int_manualexport is 1, we process all entries no matter the other settings.
        if (element.Element("int_manualexport")?.Value == "1")
        {
            return new Value<bool>(true);
        }
        
        // Codes 1, 2 and 3 put the invoice on hold. The comparison is on the raw string, so " 1"
        // does not match. Any other value returns null, which leaves hold unset rather than false.
        switch (element.Element("int_taxreductiontype")?.Value)
        {
            case "1":
            case "2":
            case "3":
                return new Value<bool>(true);
            default:
                return null;
        }
    }

    public static XElement GetRoot(this IExternalSyncModelResult model)
    {
        // Throws when the model's data has no root element, so every caller that reaches the XML
        // fails on empty data.
        return model.Data.Root ?? throw new Exception("No data in IExternalSyncModelResult.");
    }
    
    /// <summary>
    /// Because this is an iterator, the root check and any exception happen only when the result is
    /// enumerated. Only direct children of the root with this name are read, and values that are
    /// not integers are skipped.
    /// </summary>
    private static IEnumerable<int> GetIds(this IExternalSyncModelResult model, string elementName)
    {
        var root = model.GetRoot();

        foreach (var element in root.Elements(elementName))
        {
            if (int.TryParse(element.Value, out var id))
            {
                yield return id;
            }
        }
    }

    public static IEnumerable<int> SupplierInvoiceIds(this IExternalSyncModelResult model)
    {
        return model.GetIds("int_supplierinvoice_included_id");
    }

    public static IEnumerable<int> AttachmentIds(this IExternalSyncModelResult model)
    {
        return model.GetIds("int_attachment");
    }
}
