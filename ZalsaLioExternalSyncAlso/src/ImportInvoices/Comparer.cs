/*
 * Filters incoming invoice line models down to the ones worth storing: their workorder must exist
 * and no equal line may already be stored. The constructor takes the stored lines and all
 * workorders, and Compare scans both lists linearly for every incoming line.
 */
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Melroro;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices
{
    public class Comparer
    {
        private List<PreInvoiceLineManual> _preinvoiceLineManuals;
        private List<Workorder> _workorders;

        public Comparer(List<PreInvoiceLineManual> preinvoiceLineManuals, List<Workorder> workorders)
        {
            _preinvoiceLineManuals = preinvoiceLineManuals;
            _workorders = workorders;
        }

        /// <summary>
        /// Matchar leverantör factura rader mot Rekyls tillfälliga fakturarader(PreInvoiceLineManual).
        /// </summary>
        public List<PreInvoiceLineManualModel> Compare(PreInvoiceLineManualModel[] preinvoiceLineManuals)
        {
            var result = new List<PreInvoiceLineManualModel>();
            foreach (var preinvoiceLineManual in preinvoiceLineManuals)
            {
                // A line whose WorkorderId matches no workorder is dropped without any report
                // here.
                if (_workorders.Any(x => x.Id == preinvoiceLineManual.WorkorderId))
                {
                    // True when some workorder has this line's workorder id as its SplitReference.
                    // In that case the workorder comparison below is waived, so a stored line
                    // under any workorder with the same end, start, article number, name and
                    // creation time counts as a duplicate.
                    bool hasSplitReferenceList = _workorders.Any(x => x.SplitReference == preinvoiceLineManual.WorkorderId);
                     
                    if (!_preinvoiceLineManuals.Any(x =>
                        x.time_end == preinvoiceLineManual.End &&
                        x.time_start == preinvoiceLineManual.Start &&
                        x.str_article_no == preinvoiceLineManual.ArticleNo &&
                        x.str_name == preinvoiceLineManual.Name &&
                        x.time_created == preinvoiceLineManual.Created &&
                        (x.int_workorder == preinvoiceLineManual.WorkorderId || hasSplitReferenceList)))
                    {
                        // Incoming lines are only checked against stored lines, not against each
                        // other, so two equal incoming lines are both kept.
                        result.Add(preinvoiceLineManual);
                    }
                }
            }
            return result;
        }
    }
}
