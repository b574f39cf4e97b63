/*
 * Sends SQL text through the SOAP client's GetData call with the stored client id and turns the
 * returned DataTable rows into ints or model objects. Each query names one of the databases df, dr
 * or dp, and ToList materializes the rows before the method returns. The two invoice queries take
 * an optional regunr cursor so a caller fetches only rows above the last one it saw.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.ServiceModel;
using ZalsaLio.ExternalSync.BriljantAsp.Connected_Services.BriljantAspSoap;
using ZalsaLio.ExternalSync.BriljantAsp.Interfaces;
using ZalsaLio.ExternalSync.BriljantAsp.Models;

namespace ZalsaLio.ExternalSync.BriljantAsp
{
    public class BriljantAspRepository : IBriljantAspRepository
    {
        private readonly BriljantASPSoapClient _client;
        /// <summary>
        /// Sent with every GetData call, so one repository instance queries one client.
        /// </summary>
        private readonly int _clientId;

        public BriljantAspRepository(BriljantASPSoapClient client, int clientId)
        {
            _client = client;
            _clientId = clientId;
        }

        /// <summary>
        /// Finds fih text containing the marker (id:N). For externalSyncId 42 the pattern is
        /// %(id:42)%, and the closing parenthesis keeps (id:421) from matching. Each fnr, aliased
        /// r, must be a boxed int, or Cast&lt;int&gt; throws InvalidCastException.
        /// </summary>
        public IEnumerable<int> GetDocumentNumbers(int externalSyncId)
        {
            var sql = $"select fnr as r from ffa where fih LIKE \"%(id:{externalSyncId})%\"";
            var response = _client.GetData("df", _clientId, sql);

            return response.Rows.Cast<DataRow>()
                .Select(rs => rs["r"])
                .Cast<int>()
                .ToList();
        }

        public DataTable GetDataTable(string database, string sql)
        {
            return _client.GetData(database, _clientId, sql);
        }

        /// <summary>
        /// Copies anr, namn and inpris of every far row as strings; the price is not parsed.
        /// </summary>
        public IEnumerable<BriljantAspArticle> GetArticles()
        {
            var sql = $"select * from far";
            var response = _client.GetData("df", _clientId, sql);

            return response.Rows.Cast<DataRow>()
                .Select(rs => new BriljantAspArticle
                {
                    ArticleNumber = rs["anr"].ToString(),
                    Name = rs["namn"].ToString(),
                    PriceBuy = rs["inpris"].ToString()
                })
                .ToList();
        }

        public IEnumerable<BriljantAspInvoice> GetInvoices(int? fetchFromRegunr = null)
        {
            // Grouping makes each result row one project, document and regunr combination, with
            // sum totalling rtr.bel within that group. Only vtyp 32 rows whose project is neither
            // '0' nor empty are kept, and regunr must be strictly above the cursor: null yields
            // every regunr above 0, and a cursor of 120 starts at 121. InvoiceType is 'F' when the
            // summed bel minus moms is zero or more, otherwise 'K'.
            var sql = $@"select rtr.proj as projectNumber, 
                            rkf.fnr as documentno, 
                            sum(rtr.bel) as [sum],
                            rkf.dat as invdate, 
                            rkf.knr as customerid, 
                            rku.knamn as customername, 
                            rkf.bel as invoiceTotal,
                            iif (sum(rkf.bel - rkf.moms) >= 0, 'F', 'K') as invoiceType,
                            rtr.regunr

                             
                            from ((rtr 
                            inner join rkf on rkf.fnr = rtr.ver)
                            left join rku on rkf.knr = rku.knr)

                            where rtr.vtyp = 32 
                            and not rtr.proj = '0' 
                            and not rtr.proj = ''
                            and rtr.regunr > {fetchFromRegunr ?? 0}

                            group by rtr.proj, 
                            rkf.fnr,
                            rkf.dat, 
                            rkf.knr, 
                            rku.knamn, 
                            rkf.bel,
                            rtr.regunr";

            var response = _client.GetData("dr", _clientId, sql);

            // Sum negates the query total, so rtr.bel amounts of -300 and -200 give Sum 500.
            // invdate must be an eight-digit year-month-day string, or ParseExact throws
            // FormatException and the whole call fails.
            return response.Rows.Cast<DataRow>()
                .Select(rs => new BriljantAspInvoice
                {
                    Project = rs["projectNumber"]?.ToString() ?? string.Empty,
                    DocumentNo = Convert.ToInt32(rs["documentno"] ?? 0),
                    CustomerId = rs["customerid"]?.ToString() ?? string.Empty,
                    CustomerName = rs["customername"]?.ToString() ?? string.Empty,
                    Sum = Convert.ToDecimal(rs["sum"] ?? 0) * -1,
                    InvoiceTotal = Convert.ToDecimal(rs["invoiceTotal"] ?? 0),
                    InvoiceDate = DateTime.ParseExact(rs["invdate"]?.ToString() ?? string.Empty, "yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture),
                    InvoiceType = rs["invoiceType"]?.ToString() ?? string.Empty,
                    Regunr = Convert.ToInt32(rs["regunr"] ?? 0)
                })
                .ToList();
        }

        /// <summary>
        /// True when any pfa row for the document has a knamn containing makulerad after
        /// lowercasing, so any letter case matches; no rows gives false.
        /// </summary>
        public bool IsCanceled(int documentNo)
        {
            var sql = $"select knamn from pfa where fnr = {documentNo}";
            var response = _client.GetData("dp", _clientId, sql);

            return response.Rows.Cast<DataRow>().Any(rs => rs["knamn"]?.ToString().ToLower().Contains("makulerad") ?? false);
        }

        public IEnumerable<int> GetCanceledInvoices()
        {
            // Uses the same marker as IsCanceled, but LIKE does the match on the database side;
            // each fnr must unbox as int.
            var sql = @"select fnr from pfa where knamn LIKE '%makulerad%'";
            var response = _client.GetData("dp", _clientId, sql);

            return response.Rows.Cast<DataRow>()
                .Select(rs => rs["fnr"])
                .Cast<int>()
                .ToList();
        }

        public IEnumerable<BriljantAspSupplierInvoice> GetSupplierInvoices(int? fetchFromRegunr = null)
        {
            // Not grouped, so each vtyp 33 transaction row is its own result, and an invoice with
            // several transaction rows yields several results sharing documentNo. invoiceTotal
            // adds moms to bel, the type is 'K' only for a negative bel, and the regunr cursor is
            // strictly greater, as in GetInvoices.
            var sql = $@"select rtr.proj as projectNumber, 
                            rlf.fnr as documentNo, 
                            rlf.dat as invoiceDate, 
                            rle.namn as supplierName, 
                            rtr.bel as [sum], 
                            rlf.bel + rlf.moms as invoiceTotal, 
                            rlf.ref as supplierInvoiceNo, 
                            iif (rlf.bel < 0, 'K', 'F') as invoiceType,
                            rtr.regunr
                            from ((rtr 
                            inner join rlf on rlf.fnr = rtr.ver)
                            left join rle on rlf.lnr = rle.lnr)

                            where rtr.vtyp = 33 
                            and not rtr.proj = '0' 
                            and not rtr.proj = ''
                            and rtr.regunr > {fetchFromRegunr ?? 0}";

            var response = _client.GetData("dr", _clientId, sql);

            // Sum is the absolute transaction amount, while InvoiceTotal keeps the sign. For example,
            // a transaction of -200 on an invoice with bel -200 and moms -50 gives Sum 200,
            // InvoiceTotal -250 and type 'K'.
            return response.Rows.Cast<DataRow>()
                .Select(rs => new BriljantAspSupplierInvoice
                {
                    Project = rs["projectNumber"]?.ToString() ?? string.Empty,
                    DocumentNo = Convert.ToInt32(rs["documentNo"] ?? 0),
                    SupplierInvoiceNo = rs["supplierInvoiceNo"]?.ToString() ?? string.Empty,
                    SupplierName = rs["supplierName"]?.ToString() ?? string.Empty,
                    Sum = Math.Abs(Convert.ToDecimal(rs["sum"] ?? 0)),
                    InvoiceTotal = Convert.ToDecimal(rs["invoiceTotal"] ?? 0),
                    InvoiceDate = DateTime.ParseExact(rs["invoiceDate"]?.ToString() ?? string.Empty, "yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture),
                    InvoiceType = rs["invoiceType"]?.ToString() ?? string.Empty,
                    Regunr = Convert.ToInt32(rs["regunr"] ?? 0)
                })
                .ToList();
        }
    }
}
