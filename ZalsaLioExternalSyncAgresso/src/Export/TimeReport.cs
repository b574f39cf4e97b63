/*
 * Exports one time report as a single-voucher ABWTransaction XML file, driven by the report's
 * current and previous approval status. Run parses the sync record's XML payload into a Timereport
 * and turns the status change into a list of debit and credit Tasks. It then emits one Transaction
 * per task and row: amounts come from quantity times buy price, and GL dimensions come from
 * SyncParameterMap. The voucher is serialized with fixed namespace prefixes and saved under the
 * configured folder, and the same XML is kept as debug data. Completion times are then written to
 * the sync row and its config; any exception instead records the message on both through a fresh
 * context.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System.Xml.Serialization;
using System.Text;
using ZalsaLio.EntityFramework.Export.Models.Timereport;
using ZalsaLio.ExternalSync.Agresso.Export.Models.Timereport;
using ZalsaLio.EntityFramework;
using System.IO;
using ZalsaLio.Core.Types;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework.Mapping;
using Serilog;
using ZalsaLio.Core.Types.Extensions.XElement.Deserialize;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.Types.Extensions.String.Truncate;
using ZalsaLio.Core.Types.Extensions.String.UniqueFilename;
using ZalsaLio.Core.Types.Extensions.Object;
using ZalsaLio.Core.Types.Extensions.Object.ToXml;
using ZalsaLio.Core.Types.Extensions.String;

namespace ZalsaLio.ExternalSync.Agresso.Export
{
    public class TimeReport
    {
        /// <summary>
        /// One posting pass: every time-report row is emitted once per Task, using this task's
        /// sign, fallback account and mapping name. Project holds the report's own project, not a
        /// configured value.
        /// </summary>
        private class Task
        {
            public short DcFlag { get; set; }
            public string Project { get; set; }
            public string Account { get; set; }
            public string Mapping { get; set; }
            public bool Reversal { get; set; }

            public Task(short DcFlag, string Project, string Account, string Mapping)
            {
                this.DcFlag = DcFlag;
                this.Project = Project;
                this.Account = Account;
                this.Mapping = Mapping;
            }
        }

        public static void Run(string dsn, ExternalSyncConfig syncConfig, EntityFramework.ExternalSync externalSync)
        {
            using (Entities e = Entities.ConnectToSqlServer(dsn))
            {
                try
                {
                    // Dates are written as yyyy-MM-dd and every transaction uses SEK as its
                    // currency. The debit and credit flags 1 and -1 also serve as the sign
                    // multiplier for amounts.
                    var dateFormat = "yyyy-MM-dd";
                    var globalCurrency = "SEK";
                    var dateAndSequenceFormat = "yyyyMMdd'##'";
                    short DcFlag_Debit = 1;
                    short DcFlag_Credit = -1;

                    // Positional config parameters: 4 is the export folder, 11 the file-name
                    // pattern, 15 and 16 the fallback accounts handed to Tasks, and 7 and 8 the
                    // mapping names.
                    var path_ExportDataFolder = syncConfig.str_parameter4;
                    var filenameXML = syncConfig.str_parameter11;

                    var ReportClient = syncConfig.str_parameter1;
                    var Status = syncConfig.str_parameter2;
                    var Interface = syncConfig.str_parameter12;
                    var DocumentId = syncConfig.str_parameter14;
                    var TransType = syncConfig.str_parameter13;
                    var Project = syncConfig.str_parameter15;
                    var Account = syncConfig.str_parameter16;
                    var AddDocumentCredit = syncConfig.str_parameter7;
                    var AddWorkOrderCredit = syncConfig.str_parameter8;

                    var sbExport = new StringBuilder();

                    // The payload is wrapped in a Timereport root element before parsing, so it
                    // may hold several top-level elements. Malformed XML throws and is recorded by
                    // the catch block.
                    var xmlDoc = XDocument.Parse("<Timereport>" + externalSync.str_data + "</Timereport>");
                    var timeReport = xmlDoc.Root.Deserialize<ZalsaLio.EntityFramework.Export.Models.Timereport.Timereport>();

                    // A missing status becomes -1 before the cast, so the comparisons below always
                    // run on a defined value rather than null.
                    var CurrentStatus = (TimereportStatus)(timeReport.Int_status ?? -1);
                    var PreviousStatus = (TimereportStatus)(timeReport.Int_status_previous ?? -1);

                    var myWorkOrder = e.Workorder.FirstOrDefault(x => x.Id == timeReport.Int_workorder);

                    //Parameter specific orders
                    var Tasks = new List<Task>();

                    //Korrektionering
                    if (PreviousStatus == TimereportStatus.Approved && CurrentStatus != TimereportStatus.Approved)
                    {
                        //Reversal
                        Tasks.Add(new Task(DcFlag_Credit, timeReport.Str_project, Project, AddWorkOrderCredit) { Reversal = true });
                        Tasks.Add(new Task(DcFlag_Debit, timeReport.Str_project, Account, AddDocumentCredit) { Reversal = true });
                    }
                    else if (PreviousStatus == TimereportStatus.Approved && CurrentStatus == TimereportStatus.Approved)
                    {
                        // Staying approved with the same project changes nothing for posting. The
                        // method therefore returns here before writing any file and before the
                        // completion bookkeeping, so time_completed and time_sync stay unchanged.
                        if (timeReport.Str_project == timeReport.Str_project_previous)
                            return;

                        // A project change while approved reverses the postings on the previous
                        // project. The block below then adds the normal pair for the new project,
                        // giving four tasks in total.
                        Tasks.Add(new Task(DcFlag_Credit, timeReport.Str_project_previous, Project, AddWorkOrderCredit) { Reversal = true });
                        Tasks.Add(new Task(DcFlag_Debit, timeReport.Str_project_previous, Account, AddDocumentCredit) { Reversal = true });
                    }

                    //All normal orders, so when a time report is approved we need the mapping of it as well
                    if (CurrentStatus == TimereportStatus.Approved)
                    {
                        // Task sets by transition: approved to not approved gives two reversal
                        // tasks; not approved to approved gives only these two; approved to
                        // approved with a new project gives four. Any other transition gives none.
                        Tasks.Add(new Task(DcFlag_Debit, timeReport.Str_project, Project, AddDocumentCredit));
                        Tasks.Add(new Task(DcFlag_Credit, timeReport.Str_project, Account, AddWorkOrderCredit));
                    }

                    // With no tasks this block is skipped, but the completion bookkeeping below
                    // still runs and stores empty debug data.
                    if (Tasks.Any())
                    {

                        var agrTransaction = new ABWTransaction();
                        {
                            agrTransaction.Interface = Interface;
                            // The batch id comes from the DateAndSequenceFormat extension applied
                            // to the pattern above. The same extension also forms the file name
                            // further down.
                            agrTransaction.BatchId = dateAndSequenceFormat.DateAndSequenceFormat();
                            agrTransaction.ReportClient = ReportClient;
                        }

                        var agrVoucher = new ZalsaLio.ExternalSync.Agresso.Export.Models.Timereport.Voucher();
                        {
                            // Time_date is parsed using the current culture. An unparseable value
                            // throws, and the whole export is then recorded as failed.
                            var voucherDate = DateTime.Parse(timeReport.Time_date);

                            agrVoucher.VoucherNo = timeReport.Id;
                            agrVoucher.VoucherType = DocumentId;
                            agrVoucher.CompanyCode = ReportClient;
                            agrVoucher.VoucherDate = voucherDate.ToString(dateFormat);

                            // Period is the voucher's yyyyMM as an integer only when the voucher
                            // falls in the current month of the current year. For example, a
                            // voucher dated in March of this year gives the year followed by 03,
                            // while a voucher from any other month gets 0.
                            if (voucherDate.Year == DateTime.Now.Year && voucherDate.Month == DateTime.Now.Month)
                                agrVoucher.Period = Convert.ToInt32(string.Format("{0}{1}", voucherDate.Year, voucherDate.Month.ToString("00")));
                            else
                                agrVoucher.Period = 0;
                        }

                        foreach (var task in Tasks)
                        {
                            // Transactions are emitted task by task: all rows for the first task,
                            // then all rows for the next. Two tasks over three rows therefore add
                            // six transactions in that order.
                            foreach (var row in timeReport.Row)
                            {
                                // A row is skipped for this task only when the task has no
                                // fallback account and the row has neither a voucher account nor a
                                // counteraccount, because no account could then be chosen.
                                if (string.IsNullOrEmpty(task.Account) && string.IsNullOrEmpty(row.Str_voucher_account) &&
                                    string.IsNullOrEmpty(row.Str_voucher_counteraccount))
                                    continue;

                                var agrTransactionRow = new Transaction();
                                {
                                    agrTransactionRow.TransType = TransType;
                                    agrTransactionRow.Description = row.Str_name;
                                    agrTransactionRow.Status = Status;
                                    // TransDate is the export time, not the report date; the
                                    // report date goes into VoucherDate.
                                    agrTransactionRow.TransDate = DateTime.Now.ToString(dateFormat);

                                    agrTransactionRow.ExternalRef = externalSync.WriteBackId;

                                    agrTransactionRow.Amounts.DcFlag = task.DcFlag;
                                    // The sign comes from the task flag. A quantity of 2.5 at a
                                    // buy price of 100 gives 250 on a debit task and -250 on a
                                    // credit task, in both Amount and CurrAmount. Number1
                                    // truncates the quantity toward zero, so 2.5 becomes 2, while
                                    // Value1 keeps 2.5.
                                    agrTransactionRow.Amounts.Amount = row.Dec_quantity * row.Dec_pricebuy * (decimal)task.DcFlag;
                                    agrTransactionRow.Amounts.CurrAmount = row.Dec_quantity * row.Dec_pricebuy * (decimal)task.DcFlag;
                                    agrTransactionRow.Amounts.Number1 = (int)row.Dec_quantity;
                                    agrTransactionRow.Amounts.Value1 = row.Dec_quantity;

                                    #region mapping

                                    // Named inputs for the parameter map: the task's project; the
                                    // work order's Custom5, or else the salesman category; the
                                    // row's supplier when ToInt gives more than 0, or else the
                                    // salesman category; and the article number cut to 6
                                    // characters, but only when a supplier is set.
                                    var mappingFields = new Dictionary<string, string>
                                    {
                                        { "workorder.str_project", task.Project },
                                        { "WorkorderCustom5OrSalesmanCategory" , myWorkOrder.Custom5?.ToString() ?? timeReport.Int_salesman_category },
                                        { "SupplierOrSalesmanCategory" , row.Int_supplier.ToInt() > 0 ? row.Int_supplier : timeReport.Int_salesman_category },
                                        { "ArticleNoIfNotSupplierEmpty" , row.Int_supplier.ToInt() > 0 ? row.Str_article_no.Truncate(6) : string.Empty }
                                    };

                                    // task.Mapping holds the mapping name taken from parameter 7
                                    // or 8. Any dimension the result does not contain is written
                                    // as an empty string below.
                                    var mappedData = SyncParameterMap.GetMappedData(task.Mapping, mappingFields, myWorkOrder, timeReport);

                                    agrTransactionRow.GLAnalysis.Dim1 = mappedData.ContainsKey("Dim1") ? mappedData["Dim1"] : string.Empty;
                                    agrTransactionRow.GLAnalysis.Dim2 = mappedData.ContainsKey("Dim2") ? mappedData["Dim2"] : string.Empty;
                                    agrTransactionRow.GLAnalysis.Dim3 = mappedData.ContainsKey("Dim3") ? mappedData["Dim3"] : string.Empty;
                                    agrTransactionRow.GLAnalysis.Dim4 = mappedData.ContainsKey("Dim4") ? mappedData["Dim4"] : string.Empty;
                                    agrTransactionRow.GLAnalysis.Dim5 = mappedData.ContainsKey("Dim5") ? mappedData["Dim5"] : string.Empty;
                                    agrTransactionRow.GLAnalysis.Dim6 = mappedData.ContainsKey("Dim6") ? mappedData["Dim6"] : string.Empty;
                                    agrTransactionRow.GLAnalysis.Dim7 = mappedData.ContainsKey("Dim7") ? mappedData["Dim7"] : string.Empty;

                                    // Debit rows prefer the row's voucher account and credit rows
                                    // prefer its counteraccount; reversal rows take the opposite.
                                    // Either falls back to the task account when empty.
                                    if ((task.DcFlag == DcFlag_Debit) != task.Reversal)
                                        agrTransactionRow.GLAnalysis.Account = string.IsNullOrEmpty(row.Str_voucher_account) ? task.Account : row.Str_voucher_account;
                                    else
                                        agrTransactionRow.GLAnalysis.Account = string.IsNullOrEmpty(row.Str_voucher_counteraccount) ? task.Account : row.Str_voucher_counteraccount;

                                    // Every row is posted in the fixed currency, whatever the work
                                    // order says.
                                    agrTransactionRow.GLAnalysis.Currency = globalCurrency;

                                    #endregion

                                    agrVoucher.Transaction.Add(agrTransactionRow);
                                }
                            }
                        }

                        // The account check above may have skipped every row. In that case nothing
                        // is written, and the method returns before recording completion.
                        if (!agrVoucher.Transaction.Any())
                        {
                            Log.Information($@"No verification lines for {timeReport.Id}, abort export");
                            return;
                        }

                        agrTransaction.Voucher.Add(agrVoucher);

                        // Registering these prefixes makes XmlSerializer write agrlib, agr and xsi
                        // for the namespaces instead of generated prefixes.
                        var ns = new XmlSerializerNamespaces();
                        ns.Add("agrlib", "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14");
                        ns.Add("agr", "http://services.agresso.com/schema/ABWTransaction/2011/11/14");
                        ns.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");

                        var xml = agrTransaction.ToXml(ns);
                        // Sets the declaration to version 1.0 with utf-8 encoding and no
                        // standalone attribute.
                        xml.Declaration = new XDeclaration("1.0", "utf-8", null);


                        // A relative folder is resolved against the application base directory,
                        // not the working directory, and is created when missing.
                        if (!Path.IsPathRooted(path_ExportDataFolder))
                        {
                            path_ExportDataFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path_ExportDataFolder);
                        }

                        if (!Directory.Exists(path_ExportDataFolder))
                        {
                            Directory.CreateDirectory(path_ExportDataFolder);
                        }

                        // The parameter 11 pattern also passes through DateAndSequenceFormat, and
                        // the full path then goes through UniqueFilename before saving.
                        var fileNameExport = Path.Combine(path_ExportDataFolder, filenameXML.DateAndSequenceFormat()) + ".xml";

                        xml.Save(fileNameExport.UniqueFilename(), SaveOptions.None);

                        // Only a written export adds to sbExport, which becomes the sync row's
                        // debug data.
                        sbExport.AppendLine(xml.ToString());
                    }


                    // The sync row and the config are saved in separate SaveChanges calls. If the
                    // second call fails, time_completed is already stored while the catch records
                    // the error.
                    var mySyncObject = e.ExternalSyncs.FirstOrDefault(x => x.id == externalSync.id);
                    mySyncObject.time_completed = DateTime.Now;
                    mySyncObject.str_debugdata = sbExport.ToString();
                    e.SaveChanges();

                    var mySyncConfig = e.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                    mySyncConfig.time_sync = DateTime.Now;
                    e.SaveChanges();

                }
                catch (Exception ex)
                {
                    // The error is written through a new context, so changes still tracked by e
                    // are not sent again with it. The config error is saved before the sync row's
                    // error.
                    using (Entities ec = Entities.ConnectToSqlServer(dsn))
                    {
                        var mySyncConfig = ec.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                        mySyncConfig.str_syncerror = ex.Message;
                        ec.SaveChanges();

                        var mySyncObject = ec.ExternalSyncs.FirstOrDefault(x => x.id == externalSync.id);
                        mySyncObject.str_error = ex.Message;
                        ec.SaveChanges();
                    }

                    Log.Error(ex, ex.Message);
                }
            }
        }
    }
}
