/*
 * Routes one sync config to its handler according to int_resourcetype. Import types call the
 * static Run of the matching import class. The two export types pass a list of object types,
 * together with ExportHandler wrapped in ExportDeligate, to
 * EntityFramework.Export.ExportHandler.CheckForSync, which takes it as a callback for single
 * ExternalSync rows. ExportHandler then picks the export class from the row's int_objecttype.
 * Types without a branch return without doing anything.
 */
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Export;
using ZalsaLio.EntityFramework.Models.EntityFramework;
using ZalsaLio.ExternalSync.Agresso.Enum;
using ZalsaLio.ExternalSync.Agresso.Export;
using ZalsaLio.ExternalSync.Agresso.Import;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Agresso
{
    public class SyncHandler
    {
        /// <summary>
        /// Matches the signature of ExportHandler. Both export branches wrap that method in this
        /// type before passing it to CheckForSync.
        /// </summary>
        private delegate void ExportDeligate(string dsn, ExternalSyncConfig syncConfig, EntityFramework.ExternalSync externalSync);

        public static void Run(string dsn, ExternalSyncConfig syncConfig)
        {
            // int_resourcetype must be set. Calling .Value on a null throws
            // InvalidOperationException before any branch runs, and this method does not catch it.
            ResourceType itype = (ResourceType)syncConfig.int_resourcetype.Value;
            switch (itype)
            {
                case ResourceType.ArticleImport:
                    {
                        Import.Article.Run(dsn, syncConfig);
                        break;
                    }
                case ResourceType.MelroroArticleImport:
                    {
                        Import.MelroroArticle.Run(dsn, syncConfig);
                        break;
                    }
                case ResourceType.CustomerImport:
                    {
                        Import.Customer.Run(dsn, syncConfig);
                        break;
                    }
                case ResourceType.ProjectImport:
                    {
                        Import.Project.Run(dsn, syncConfig);
                        break;
                    }
                case ResourceType.MelroroProjectImport:
                    {
                        Import.MelroroProject.Run(dsn, syncConfig);
                        break;
                    }
                case ResourceType.PriceImport:
                    {
                        Import.Price.Run(dsn, syncConfig);
                        break;
                    }
                case ResourceType.SupplierImport:
                    {
                        Import.Supplier.Run(dsn, syncConfig);
                        break;
                    }
                case ResourceType.SupplierInvoiceImport:
                    {
                        Import.SupplierInvoice.Run(dsn, syncConfig);
                        break;
                    }
                // The Workorder tasks that SyncId queues are one of the object types the Export
                // branch below passes to CheckForSync.
                case ResourceType.SyncId:
                    {
                        Import.SyncId.Run(dsn, syncConfig);
                        break;
                    }
                case ResourceType.InvoiceImport:
                    {
                        Import.Invoice.Run(dsn, syncConfig);
                        break;
                    }
                case ResourceType.Export:
                    {
                        // Work orders and invoices share one Export config. Time reports go
                        // through their own ExportTimereport config, so no single config handles
                        // both sets.
                        var types = new List<ExternalSyncObjectType>
                        {
                            ExternalSyncObjectType.Workorder,
                            ExternalSyncObjectType.Invoice
                        };
                        EntityFramework.Export.ExportHandler.CheckForSync(dsn, syncConfig, types, new ExportDeligate(ExportHandler));
                        break;
                    }
                case ResourceType.ExportTimereport:
                    {
                        var types = new List<ExternalSyncObjectType>
                        {
                            ExternalSyncObjectType.TimeReport
                        };
                        EntityFramework.Export.ExportHandler.CheckForSync(dsn, syncConfig, types, new ExportDeligate(ExportHandler));
                        break;
                    }

                // These listed types, and any value without a case, fall through to default and do
                // nothing: no import, no log and no error.
                case ResourceType.PriceListImport:
                case ResourceType.InvoiceExport:
                case ResourceType.CurrencyExport:
                case ResourceType.InvoiceConstantsExport:
                case ResourceType.TaxExport:
                case ResourceType.TaxImport:
                case ResourceType.CurrencyImport:
                case ResourceType.UnitImport:
                case ResourceType.MarkupImport:
                case ResourceType.PriceRuleImport:
                case ResourceType.InvoiceConstansImport:
                default:
                    break;
            }
        }

        /// <summary>
        /// Callback for CheckForSync. It casts the row's int_objecttype and passes the row, with
        /// the same dsn and config, to the matching export class. Only Invoice, Workorder and
        /// TimeReport have a handler.
        /// </summary>
        private static void ExportHandler(string dsn, ExternalSyncConfig syncConfig, EntityFramework.ExternalSync externalSync)
        {
            ExternalSyncObjectType type = (ExternalSyncObjectType)externalSync.int_objecttype;
            switch (type)
            {
                case ExternalSyncObjectType.Invoice:
                    {
                        Export.Invoice.Run(dsn, syncConfig, externalSync);
                        break;
                    }

                case ExternalSyncObjectType.Workorder:
                    {
                        Export.Workorder.Run(dsn, syncConfig, externalSync);
                        break;
                    }

                case ExternalSyncObjectType.TimeReport:
                    {
                        Export.TimeReport.Run(dsn, syncConfig, externalSync);
                        break;
                    }

                // Other object types return without any call, so this callback exports nothing for
                // a row of such a type.
                case ExternalSyncObjectType.ArticleWrite:
                case ExternalSyncObjectType.CustomerWrite:
                case ExternalSyncObjectType.PriceWrite:
                case ExternalSyncObjectType.ProjectWrite:
                case ExternalSyncObjectType.InvoiceType:
                case ExternalSyncObjectType.WorkorderLine:
                case ExternalSyncObjectType.InvoiceInvoice:
                case ExternalSyncObjectType.Location:
                default:
                    break;
            }
        }
    }
}
