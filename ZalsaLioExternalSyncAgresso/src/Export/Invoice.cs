/*
 * Turns one pending sync record holding invoice XML into an ABW order XML file, and writes linked
 * supplier invoice PDFs with a DS05 index file beside it. Run parses the stored rows, looks up the
 * customer, work orders and salesman through one database context, groups rows into order details,
 * and serializes the order under a date-and-sequence file name. It then loads supplier invoice
 * blobs tied to the same preinvoice id and passes them to ExportInvoiceFiles, whose XML is stored
 * with the order XML as debug data. On an exception the message goes to the sync config, the sync
 * record and, for invoice objects, the preinvoice.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.Types.Extensions.DateTime;
using ZalsaLio.Core.Types.Extensions.String;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.Types.Extensions.String.Truncate;
using ZalsaLio.Core.Types.Extensions.String.UniqueFilename;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Common;
using ZalsaLio.EntityFramework.Export.Models.Invoice;
using ZalsaLio.EntityFramework.Mapping;
using ZalsaLio.ExternalSync.Agresso.Export.Models.Invoice;
using ZalsaLio.ExternalSync.Agresso.Export.Models.InvoiceDocument;
using Melroro.Tools.Pdf.Implementations;
using Melroro.Tools.Pdf.Interfaces;
using ZalsaLio.Core.Types.Extensions.XElement.Deserialize;
using ZalsaLio.Core.Types.Extensions.Object.ToXml;
using Serilog;
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using System.Xml.Serialization;
using Document = ZalsaLio.ExternalSync.Agresso.Export.Models.InvoiceDocument.Document;

namespace ZalsaLio.ExternalSync.Agresso.Export
{
    /// <summary>
    /// Has only static members and keeps no state between calls, so each Run reads its settings
    /// again from the config record it is given.
    /// </summary>
    public class Invoice
    {
        /// <summary>
        /// Returns nothing; the outcome shows only in the completion time, debug data or error
        /// fields written to the database. The dsn is used twice, the second time by the catch
        /// block to open a fresh context for recording the error.
        /// </summary>
        public static void Run(string dsn, ZalsaLio.EntityFramework.ExternalSyncConfig syncConfig, ZalsaLio.EntityFramework.ExternalSync externalSync)
        {
            try
            {
                using (ZalsaLio.EntityFramework.Entities entities = ZalsaLio.EntityFramework.Entities.ConnectToSqlServer(dsn))
                {
                    var currency = "SEK";
                    // Settings come from numbered string slots on the config record; the
                    // slot-to-setting assignment is fixed here. invControl is later used both as
                    // InvoiceControl and as the Status of the header and of every detail.
                    var clientRef = syncConfig.str_parameter1;
                    var invControl = syncConfig.str_parameter2;
                    var baseDir = syncConfig.str_parameter4;
                    var mapping = syncConfig.str_parameter7;
                    var fileNameFormat = syncConfig.str_parameter9;
                    var transType = syncConfig.str_parameter10;
                    var responsibleUser = syncConfig.str_parameter17;
                    var externalSyncBuyer = syncConfig.str_parameter18;
                    var orderType = syncConfig.str_parameter19;

                    // A relative directory is resolved against the application base directory
                    // rather than the process working directory.
                    if (!Path.IsPathRooted(baseDir)) baseDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, baseDir);

                    // Created up front because both the order file and the attachment files are
                    // saved into this directory.
                    if (!Directory.Exists(baseDir)) Directory.CreateDirectory(baseDir);

                    // The stored data is wrapped in an Invoice element so the parser gets one
                    // root, and the deserializer gets an element named Invoice.
                    var xmlDoc = XDocument.Parse("<Invoice>" + externalSync.str_data + "</Invoice>");
                    var inv = xmlDoc.Root.Deserialize<ZalsaLio.EntityFramework.Export.Models.Invoice.Invoice>();
                    var preInvoiceId = externalSync.WriteBackId.ToInt();

                    // May be null; it is used only for the salesman lookup and for writing the
                    // export error.
                    var preInv = entities.PreInvoice.FirstOrDefault(x => x.id == preInvoiceId);
                    // Without a customer number nothing is exported: a fixed message is written
                    // and the method returns without setting a completion time.
                    if (string.IsNullOrEmpty(inv.Str_no))
                    {
                        entities.ExternalSyncs.FirstOrDefault(x => x.id == externalSync.id).str_error = "Kundnummer saknas";
                        entities.SaveChanges();

                        // The preinvoice gets the same message only when the record is an invoice
                        // object with a positive id.
                        if (externalSync.WriteBackId != null && externalSync.int_objecttype == (int)Core.Types.Enums.ExternalSyncObjectType.Invoice && preInvoiceId > 0)
                        {
                            preInv.str_exporterror = "Kundnummer saknas";
                            entities.SaveChanges();
                        }
                        return;
                    }

                    // May be null; later reads use null-conditional access, so an unknown customer
                    // leaves its corporate number empty.
                    var customer = entities.imported_customer.FirstOrDefault(x => x.str_no == inv.Str_no);
                    // The first row carrying a work order id supplies the default work order, used
                    // by the customer check below and by text groups whose row has none.
                    var workOrderId = inv.Row.FirstOrDefault(x => x.Int_workorder.HasValue)?.Int_workorder;
                    var workorder = workOrderId.HasValue ? entities.Workorder.FirstOrDefault(x => x.Id == workOrderId) : null;
                    // Convert.ToInt32 gives 0 for a null string and throws for non-numeric text,
                    // which the outer catch records as an error.
                    var writebackId = Convert.ToInt32(externalSync.WriteBackId);

                    // Voucher type defaults to the configured value and is overridden only by the
                    // customer-specific checks below.
                    var voucherType = responsibleUser;

                    // For this one customer number, two work order Custom3/Custom2 combinations
                    // replace both the file name format and the voucher type; as Custom3 must be
                    // 101 or 109, at most one applies.
                    if (customer?.str_no == "10050753" && workorder != null)
                    {
                        if (workorder.Custom3 == 101 && new int?[3] { 88000, 88101, 88201 }.Contains(workorder.Custom2))
                        {
                            fileNameFormat = "'K58'yyMMdd'##'";
                            voucherType = "MF";
                        }

                        if (workorder.Custom3 == 109 && workorder.Custom2 == 50271)
                        {
                            fileNameFormat = "'K70'yyMMdd'##'";
                            voucherType = "MJ";
                        }
                    }

                    // Cache of work orders already loaded, seeded with the default one, so
                    // repeated ids across rows cost one query each.
                    var updatedWorkorders = new List<EntityFramework.Workorder>
                    {
                        workorder
                    };

                    // OrderNo is the preinvoice id shifted by a fixed offset, for example 1234
                    // becomes 80101234.
                    var abwOrder = new ABWOrder
                    {
                        Order = { OrderNo = GenerateOrderId(writebackId), TransType = transType, VoucherType = voucherType }
                    };

                    // Period is year followed by a two-digit month, so month 3 yields a six-digit
                    // yyyy03 value; if the date does not parse, Period is left unset.
                    if (DateTime.TryParse(inv.Time_date, out var date))
                        abwOrder.Order.Period = Convert.ToInt32($"{date.Year}{date.Month.ToString("00")}");

                    abwOrder.Order.Header.InvoiceControl = invControl;
                    abwOrder.Order.Header.OrderType = orderType;
                    abwOrder.Order.Header.Status = invControl;
                    abwOrder.Order.Header.ExtOrderRef = "290010";
                    // Trims the id; a null id leaves just the prefix and colon.
                    abwOrder.Order.Header.ExtOrderId = $"Melroro:{externalSync.WriteBackId?.Trim()}";
                    abwOrder.Order.Header.HeaderText = string.Empty;
                    abwOrder.Order.Header.Currency = currency;
                    abwOrder.Order.Header.ClientRef = clientRef;

                    // Uses the preinvoice salesman's username, falling back to the configured
                    // buyer when the preinvoice, the salesman or the username is missing.
                    var responsiblePerson = preInv != null ? entities.salesman.FirstOrDefault(x => x.id == preInv.int_salesman)?.str_username ?? externalSyncBuyer : externalSyncBuyer;

                    // The comparison is exact and case-sensitive.
                    if (responsiblePerson == "jdoe") responsiblePerson = externalSyncBuyer; // Change username

                    // The same person fills the seller name and both seller reference fields.
                    abwOrder.Order.Header.Seller.Name = responsiblePerson;
                    abwOrder.Order.Header.Seller.SellerReferences.Responsible = responsiblePerson;
                    abwOrder.Order.Header.Seller.SellerReferences.SalesMan = responsiblePerson;

                    abwOrder.Order.Header.Buyer.Name = inv.Str_assigner;
                    abwOrder.Order.Header.Buyer.CompRegNo = customer?.str_corporateno;
                    abwOrder.Order.Header.Buyer.BuyerNo = inv.Str_no;
                    abwOrder.Order.Header.Buyer.BuyerReferences.Accountable = inv.Str_invoicemarking;

                    abwOrder.Order.Header.ShipTo = null;

                    // Holds the open text-only detail, if any. Rows without a name are skipped. A
                    // "T" row starts a text detail when none is open and otherwise adds a
                    // specification line to it; any other row first flushes the open text detail,
                    // then builds and adds its own detail at once. For rows T, T, A, T this yields
                    // a text detail with one specification, an article detail, and a trailing text
                    // detail.
                    Detail detail = null;
                    foreach (var row in inv.Row.Where(x => !string.IsNullOrEmpty(x.Str_name)))
                    {
                        if (row.Str_type_of_row == "T")
                        {
                            if (detail == null)
                            {
                                // LineNo is taken from the count before this detail is added;
                                // because an article row flushes the open text detail before
                                // creating its own, numbers stay consecutive.
                                detail = new Detail
                                {
                                    LineNo = abwOrder.Order.Details.Detail.Count + 1,
                                    Status = invControl,
                                    Price = 0,
                                    DiscountPct = 0,
                                    LineTotal = 0,
                                    UnitCode = "ST",
                                    Quantity = 1,
                                    BuyerProductCode = "TXT",
                                    BuyerProductDescr = row.Str_name
                                };

                                // Looks in the cache first and queries the database only on a
                                // miss, adding any hit to the cache.
                                var currentWorkorder = row.Int_workorder.HasValue ? updatedWorkorders.FirstOrDefault(x => x.Id == row.Int_workorder.Value) : null;

                                if (currentWorkorder == null && row.Int_workorder != null)
                                {
                                    currentWorkorder = entities.Workorder.FirstOrDefault(x => x.Id == row.Int_workorder.Value);
                                    if (currentWorkorder != null)
                                        updatedWorkorders.Add(currentWorkorder);
                                }

                                // Text details fall back to the default work order; every entry of
                                // the mapped result becomes a reference code.
                                var referenceCodes = SyncParameterMap.GetMappedData(mapping, currentWorkorder ?? workorder, customer);
                                foreach (var key in referenceCodes.Keys)
                                {
                                    detail.DetailInfo.ReferenceCode.Add(new ReferenceCode
                                    {
                                        Code = key,
                                        Value = referenceCodes[key]
                                    });
                                }
                            }
                            else
                            {
                                // SeqNo is one-based within the detail, so the second "T" row of a
                                // group gets SeqNo 1.
                                detail.ProductSpecification.Add(new ProductSpecification
                                {
                                    Info = row.Str_name,
                                    SeqNo = detail.ProductSpecification.Count + 1
                                });
                            }
                        }
                        else
                        {
                            // Flushing first gives the preceding text group the lower line number.
                            if (detail != null)
                            {
                                abwOrder.Order.Details.Detail.Add(detail);
                            }

                            // Article details carry the row's own price, discount, total, unit and
                            // quantity; decimals are cast to float for discount and quantity.
                            detail = new Detail
                            {
                                LineNo = abwOrder.Order.Details.Detail.Count + 1,
                                Status = invControl,
                                BuyerProductCode = row.Str_imported_articleno,
                                BuyerProductDescr = row.Str_name,
                                Price = row.Dec_price ?? null,
                                DiscountPct = row.Dec_discount.HasValue ? (float?)row.Dec_discount : null,
                                LineTotal = row.Dec_pricesum,
                                UnitCode = row.Str_unit,
                                Quantity = row.Dec_quantity.HasValue ? (float?)row.Dec_quantity : null,
                            };

                            // Every article detail uses its line total and tax code 20; the tax
                            // system is added only when the invoice's build service flag equals 1.
                            detail.DetailInfo.UseLineTotal = 1;
                            detail.DetailInfo.TaxCode = "20";

                            if (inv.Int_buildservice == 1)
                            {
                                detail.DetailInfo.TaxSystem = "OS";
                            }

                            // Unlike text rows, article rows do not fall back to the default work
                            // order, so currentWorkorder stays null for a row without one.
                            var currentWorkorder = row.Int_workorder.HasValue ? updatedWorkorders.FirstOrDefault(x => x.Id == row.Int_workorder.Value) : null;

                            if (currentWorkorder == null && row.Int_workorder != null)
                            {
                                currentWorkorder = entities.Workorder.FirstOrDefault(x => x.Id == row.Int_workorder.Value);
                                if (currentWorkorder != null)
                                    updatedWorkorders.Add(currentWorkorder);
                            }

                            var tempInfo = new Dictionary<string, string>();
                            // A positive split reference wins, otherwise the work order id,
                            // otherwise empty: split reference 7 gives "7", split reference 0 with
                            // id 500 gives "500", no work order gives "".
                            tempInfo.Add("SplitreferenceOrWorkorderId", currentWorkorder?.SplitReference > 0 ? currentWorkorder?.SplitReference.ToString() : currentWorkorder?.Id.ToString() ?? string.Empty);

                            // This overload also receives the extra key, so the mapping can use it
                            // alongside work order and customer data.
                            var referenceCodes = SyncParameterMap.GetMappedData(mapping, tempInfo, currentWorkorder, customer);
                            foreach (var key in referenceCodes.Keys)
                            {
                                detail.DetailInfo.ReferenceCode.Add(new ReferenceCode
                                {
                                    Code = key,
                                    Value = referenceCodes[key]
                                });
                            }

                            // Added immediately and cleared, so a following "T" row opens a new
                            // text detail instead of extending this one.
                            abwOrder.Order.Details.Detail.Add(detail);
                            detail = null;
                        }
                    }

                    // A text group at the end of the rows has no later article row to flush it.
                    if (detail != null)
                    {
                        abwOrder.Order.Details.Detail.Add(detail);
                    }

                    // Only details with a line total count; text details contribute 0.
                    abwOrder.Order.Summary.TotalExclTax = abwOrder.Order.Details.Detail.Where(x => x.LineTotal.HasValue).Sum(x => x.LineTotal.Value);

                    // Prefixes for the order and schema library namespaces used in the serialized
                    // order.
                    var ns = new XmlSerializerNamespaces();
                    ns.Add("agrlib", @"http://services.agresso.com/schema/ABWSchemaLib/2011/11/14");
                    ns.Add("agr", @"http://services.agresso.com/schema/ABWOrder/2011/11/14");
                    ns.Add("xsi", @"http://www.w3.org/2001/XMLSchema-instance");

                    var xml = abwOrder.ToXml(ns);
                    // Reparsed into an XDocument so a UTF-8 declaration can be set before saving.
                    xml = XDocument.Parse(xml.ToString());
                    xml.Declaration = new XDeclaration("1.0", "UTF-8", null);
                    // The resolved name is reused for the attachment index file, tying the two
                    // files together.
                    var strFileName = Formatter.DateAndSequenceFormat(fileNameFormat);
                    var filename = Path.Combine(baseDir, $"{strFileName}.xml");

                    // Save the document
                    xml.Save(filename.UniqueFilename(), SaveOptions.None);

                    // Export supplierinvoice pdf
                    var lineIdList = entities.supplierinvoice_line
                                .Where(x => x.int_preinvoice == writebackId &&
                                       (x.int_exclude == null || x.int_exclude == 0))
                                .Select(x => x.int_supplierinvoice)
                                .ToList();

                    // Supplier invoice lines count when linked to this preinvoice and not excluded
                    // (null or 0); the projection loads only the fields needed for naming, not the
                    // blobs, and Contains returns each invoice once even if several lines point to
                    // it.
                    var invoices = entities.SupplierInvoices
                        .Where(supplierInvoice => lineIdList.Contains(supplierInvoice.id))
                        .Select(supplierInvoice => new
                        {
                            supplierInvoice.id,
                            supplierInvoice.int_documentno,
                            supplierInvoice.str_invoice_number,
                            supplierInvoice.str_supplier_name
                        })
                        .ToList();

                    // Only the first non-null blob per supplier invoice is taken; invoices without
                    // one are skipped.
                    var invoiceFileList = new List<SupplierInvoiceBlobDtoResult>();
                    foreach (var metadata in invoices)
                    {
                        var file = entities.SupplierInvoiceBlob
                                   .Where(b => b.SupplierInvoiceId == metadata.id && b.Invoice != null)
                                   .Select(b => b.Invoice)
                                   .FirstOrDefault();

                        if (file == null) continue;

                        invoiceFileList.Add(new SupplierInvoiceBlobDtoResult
                        {
                            Id = metadata.id,
                            DocumentNo = metadata.int_documentno,
                            InvoiceBlob = file,
                            InvoiceNumber = metadata.str_invoice_number,
                            SupplierName = metadata.str_supplier_name,
                        });
                    }

                    // The order number serves as the document reference; an empty list makes the
                    // result an empty string.
                    var agrInvoice = ExportInvoiceFiles(invoiceFileList, abwOrder.Order.OrderNo.ToString(), clientRef, externalSync.WriteBackId?.Trim(), baseDir, strFileName);

                    // Log some stuff
                    entities.ExternalSyncs.FirstOrDefault(x => x.id == externalSync.id).time_completed = DateTime.Now;
                    // Debug data stores both XML texts under labels; with no attachments the DS05
                    // section is empty.
                    entities.ExternalSyncs.FirstOrDefault(x => x.id == externalSync.id).str_debugdata = $"LG04:{Environment.NewLine}{xml}{Environment.NewLine}DS05:{Environment.NewLine}{agrInvoice}";
                    entities.SaveChanges();

                    // The config's sync time is saved in a separate step after the sync record is
                    // completed.
                    entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).time_sync = DateTime.Now;
                    entities.SaveChanges();
                }
            }
            catch (Exception ex)
            {
                // A new context is opened because the original one may be unusable or already
                // disposed.
                Log.Error(ex, ex.Message);
                using (ZalsaLio.EntityFramework.Entities entities = ZalsaLio.EntityFramework.Entities.ConnectToSqlServer(dsn))
                {
                    // Only the last failure message is kept on the config.
                    entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).str_syncerror = ex.Message;
                    entities.SaveChanges(); 
                    
                    entities.ExternalSyncs.FirstOrDefault(x => x.id == externalSync.id).str_error = ex.Message;
                    entities.SaveChanges();

                    // The preinvoice gets the message only for invoice objects with a positive id,
                    // truncated to 255 characters; the other two error fields get it untruncated.
                    if (externalSync.WriteBackId != null && externalSync.int_objecttype == (int)Core.Types.Enums.ExternalSyncObjectType.Invoice)
                    {
                        var preinvoiceId = externalSync.WriteBackId.ToInt();

                        if (preinvoiceId > 0)
                        {
                            entities.PreInvoice.FirstOrDefault(x => x.id == preinvoiceId).str_exporterror = ex.Message.Truncate(255);
                            entities.SaveChanges();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes one PDF per supplier invoice plus an index file, and returns the index XML; an
        /// empty list writes nothing and returns an empty string.
        /// </summary>
        private static string ExportInvoiceFiles(List<SupplierInvoiceBlobDtoResult> invoiceFileList, string reference, string client, string writebackId, string saveFilePath, string fileName)
        {
            if (!invoiceFileList.Any())
            {
                return string.Empty;
            }

            var document = new ABWDocument
            {
                Header = string.Empty
            };

            foreach (var metadata in invoiceFileList)
            {
                // Each attachment is keyed by the supplier invoice id and indexed by client and
                // order reference, both flagged with "1".
                var attachmentDocument = new Document()
                {
                    ExternalDocId = metadata.Id.ToString(),
                    DocType = "BILAGA_SO13",
                    DocIndex1 = client,
                    DocIndex1OK = "1",
                    DocIndex2 = reference,
                    DocIndex2OK = "1",
                };

                // Non-alphanumeric characters, including non-ASCII letters, are stripped: supplier
                // "A-B", invoice "12/3", document 45 and id 9 give "AB123459.pdf".
                var documentName = $"{metadata.SupplierName}{metadata.InvoiceNumber}{metadata.DocumentNo}{writebackId}";
                documentName = Regex.Replace(documentName, "[^a-zA-Z\\d]", "") + ".pdf";

                // The page's Filename joins the document name to a fixed directory, not to
                // saveFilePath; only the name itself matches the PDF written below.
                attachmentDocument.Pages.Page.Add(new Page()
                {
                    PageNo = "1",
                    Filename = Path.Combine(@"\\fileserver.example\data$\Shared\System\Import\Attachments", documentName)
                });

                document.Documents.Document.Add(attachmentDocument);
                // WriteAllBytes replaces any existing file with the same name.
                File.WriteAllBytes(Path.Combine(saveFilePath, documentName), metadata.InvoiceBlob);
            }

            // Prefixes for the document schema namespaces, which differ from the ones used for the
            // order.
            var ns = new XmlSerializerNamespaces();
            ns.Add("ns1", @"http://services.agresso.com/schema/ABWDocument/2005/05/13");
            ns.Add("ns2", @"http://services.agresso.com/schema/ABWSchemaLib/2005/05/13");
            ns.Add("xsi", @"http://www.w3.org/2001/XMLSchema-instance");

            var xml = document.ToXml(ns);
            var xmlDoc = XDocument.Parse(xml.ToString());
            xmlDoc.Declaration = new XDeclaration("1.0", "UTF-8", null);
            
            // The "DS05_" prefix plus the shared base name links this index to its order file.
            var filePath = Path.Combine(saveFilePath, "DS05_" + fileName + ".xml");

            // Save the document
            xmlDoc.Save(filePath.UniqueFilename(), SaveOptions.None);

            // XDocument.ToString omits the declaration, so the stored debug text starts at the
            // root element.
            return xmlDoc.ToString();
        }

        /// <summary>
        /// Adds a fixed offset to the preinvoice id: 0 gives 80100000 and 42 gives 80100042.
        /// </summary>
        private static long? GenerateOrderId(int input)
        {
            // Calculate the new value
            return 80100000 + input;
        }
    }
}
