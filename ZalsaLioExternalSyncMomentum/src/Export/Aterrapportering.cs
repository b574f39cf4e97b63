/*
 * Builds the Momentum status report object for one workorder. Create splits the workorder's
 * external reference into an order number and a list of order row numbers. Every row gets the same
 * status code and completion date, and a consumption entry taken from the export config when
 * completion is confirmed. IsValidToExport then tells whether the built report carries any status
 * code at all, and AterrapporteringExtensions.ToXml turns it into text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Momentum.Export
{
    [XmlRoot(ElementName = "Aterrapportering")]
    public class Aterrapportering
    {
        [XmlElement(ElementName = "OrderNr")]
        public int OrderNr { get; set; }

        [XmlElement(ElementName = "OrderRad")]
        public List<OrderRad> OrderRad { get; set; }

        public static Aterrapportering Create(ExportAterrapportering workorder, ExportWorkorderConfig config)
        {
            // The reference has the form ImportModel writes, e.g. "1234:1,2" gives order 1234 with
            // rows 1 and 2.
            var splits = workorder.ExternalReference.Split(':');

            // A missing or non-numeric order part, e.g. "abc", sets OrderNr to -1 instead of
            // failing.
            if (!int.TryParse(splits.FirstOrDefault(), out int orderNr))
            {
                orderNr = -1;
            }

            // Without a colon the report gets one row numbered 1; a non-numeric row part makes
            // Convert.ToInt32 throw a FormatException once ToList below runs the query.
            var orderRads = splits.Length > 1
                ? splits[1].Split(',').Select(x => Convert.ToInt32(x))
                : new[] { 1 };

            return new Aterrapportering
                   {
                       OrderNr = orderNr,
                       OrderRad = orderRads.Select(orderRadNr => CreateOrderRad(orderRadNr, workorder, config)).ToList()
                   };
        }

        private static OrderRad CreateOrderRad(int orderRadNr, ExportAterrapportering workorder, ExportWorkorderConfig config)
        {
            return new OrderRad
                   {
                       OrderRadNr = orderRadNr,
                       OrderstatusKod = GetOrderstatusKod(workorder.WorkorderStatus),
                       UtfortDatum = workorder.ChangedToCompleted,
                       Forbrukning = CreateForbrukning(workorder, config)
                   };
        }

        private static Forbrukning CreateForbrukning(ExportAterrapportering workorder, ExportWorkorderConfig config)
        {
            // Consumption is reported only for the two confirmed-completed statuses; for any other
            // status Forbrukning stays null, and XmlSerializer writes no Forbrukning element for
            // that row.
            if (workorder.WorkorderStatus == WorkorderStatus.ConfirmedCompleted ||
                workorder.WorkorderStatus == WorkorderStatus.DefinitiveConfirmedCompleted)
            {
                return new Forbrukning
                       {
                           Anmarkning = config.Anmarkning,
                           Antal = 1,
                           Datum = workorder.ChangedToCompleted.GetValueOrDefault(),
                           ArtikelTyp = config.ArtikelTyp
                       };
            }

            return null;
        }

        private static string GetOrderstatusKod(WorkorderStatus? orderStatus)
        {
            if (orderStatus is null) return "";
            switch (orderStatus.Value)
            {
                case WorkorderStatus.InProgress:
                case WorkorderStatus.PendingComplete:
                    return "PÅG";
                case WorkorderStatus.ConfirmedCompleted:
                case WorkorderStatus.DefinitiveConfirmedCompleted:
                    return "AVSL";
                case WorkorderStatus.MakulateAsCreated:
                    return "MAK";
                default:
                    return "";
            }
        }

        /// <summary>
        /// All rows share one status code, so this is true exactly when the workorder status maps
        /// to PÅG, AVSL or MAK.
        /// </summary>
        public bool IsValidToExport()
        {
            return OrderRad.Any(x => !string.IsNullOrEmpty(x.OrderstatusKod));
        }
    }
}
