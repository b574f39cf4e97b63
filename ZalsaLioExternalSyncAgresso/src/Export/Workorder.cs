/*
 * Exports one work order as a tab-separated text file with a header line and one data line,
 * encoded as Windows-1252. Run parses the sync payload into a Workorder, then looks up the
 * matching imported customer and the manager's salesman username. It builds the columns from the
 * work order and positional config parameters. After writing the file it stores the same text as
 * debug data and stamps completion times; on any exception it logs the error and stores the
 * message on both the config and the sync row.
 */
using ZalsaLio.EntityFramework.Export.Models.Workorder;
using ZalsaLio.EntityFramework;
using System;
using System.Collections.Generic;
using System.Data.Entity.Core.Objects;
using System.Data.Entity.Infrastructure;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using ZalsaLio.Core.Types.Extensions.String;
using ZalsaLio.Core.Types.Extensions.String.UniqueFilename;
using ZalsaLio.Core.Types;
using ZalsaLio.Core.Types.Enums;
using Serilog;
using ZalsaLio.Core.Types.Extensions.XElement.Deserialize;

namespace ZalsaLio.ExternalSync.Agresso.Export
{
    public class Workorder
    {
        public static void Run(string dsn, ExternalSyncConfig syncConfig, EntityFramework.ExternalSync externalSync)
        {
            using (Entities e = Entities.ConnectToSqlServer(dsn))
            {
                try
                {
                    var xmlDoc = XDocument.Parse("<Workorder>" + externalSync.str_data + "</Workorder>");
                    var workorder = xmlDoc.Root.Deserialize<ZalsaLio.EntityFramework.Export.Models.Workorder.Workorder>();
                    var dateTimeFormat = "yyyy-MM-dd HH:mm:ss.FFF";
                    var dateRangeFormat = "yyyyMM";
                    var delimiter = "\t";
                    var lineClient = syncConfig.str_parameter1;
                    var lineDateFrom = string.Empty;
                    var lineDateTo = syncConfig.str_parameter5;
                    var lineUserIdDefault = syncConfig.str_parameter3;
                    var path_fileExportFolder = syncConfig.str_parameter4;
                    var workorderStatus = syncConfig.str_parameter2;
                    var validStatuses = syncConfig.str_parameter6;
                    var fileExtension = ".txt";
                    // Matched by work order number. If no customer matches, the dim6 column is
                    // left empty.
                    var importedCustomer = e.imported_customer.FirstOrDefault(x => x.str_no == workorder.Str_no);
                    var managerId = Convert.ToInt32(workorder.Int_manager);
                    // Falls back to parameter 3 when no salesman has the manager's id.
                    var configUser = e.salesman.FirstOrDefault(x => x.id == managerId)?.str_username ?? lineUserIdDefault;

                    // Int_status is a string, so statuses are compared as the text of the enum's
                    // integer values. Status becomes C for Invoiced or AdministrativeHandling and
                    // is parameter 2 otherwise.
                    var closedStatuses = new[] { Convert.ToString((int)WorkorderStatus.Invoiced), Convert.ToString((int)WorkorderStatus.AdministrativeHandling) };

                    //Exports
                    var lines = new List<List<string>> { new List<string>
                        {
                            "client",
                            "description",
                            "dim_value",
                            "last_update",
                            "period_from",
                            "period_to",
                            "status",
                            "user_id",
                            "dim1",
                            "dim2",
                            "dim5",
                            "dim6","dim7","customer_number"
                        }
                    };


                    // Header and data lines are positional lists, so a column added to one must be
                    // added at the same index in the other. dim_value carries the Id; dim1, dim2
                    // and dim5 carry custom fields 5, 2 and 3; dim6 carries the customer category
                    // and dim7 the project. period_from is the month before creation as yyyyMM, or
                    // empty when Time_created is empty. period_to is the current month for
                    // Invoiced orders only, and parameter 5 otherwise.
                    lines.Add(new List<string>
                    {
                        lineClient,
                        workorder.Str_workingsite,
                        workorder.Id,
                        DateTime.Parse(workorder.Time_modified).ToString(dateTimeFormat),
                        string.IsNullOrEmpty(workorder.Time_created) ? lineDateFrom : DateTime.Parse(workorder.Time_created).AddMonths(-1).ToString(dateRangeFormat),
                        workorder.Int_status == Convert.ToString((int)WorkorderStatus.Invoiced) ? DateTime.Now.ToString(dateRangeFormat) : lineDateTo,
                        closedStatuses.Contains(workorder.Int_status) ? "C" : workorderStatus,
                        configUser,
                        workorder.Int_custom5,
                        workorder.Int_custom2,
                        workorder.Int_custom3,
                        importedCustomer?.str_customer_category ?? string.Empty,
                        workorder.Str_project,
                        workorder.Str_no
                    });

                    // A relative folder is resolved against the application base directory and is
                    // created when missing.
                    if (!Path.IsPathRooted(path_fileExportFolder))
                    {
                        path_fileExportFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path_fileExportFolder);
                    }

                    if (!Directory.Exists(path_fileExportFolder))
                    {
                        Directory.CreateDirectory(path_fileExportFolder);
                    }

                    // The name is parameter 6, an underscore, the work order Id and .txt.
                    // UniqueFilename is applied to the full path when writing.
                    var fileName = $@"{validStatuses}_{workorder.Id}{fileExtension}";

                    var fileNameExport = Path.Combine(path_fileExportFolder, fileName);

                    File.WriteAllLines(fileNameExport.UniqueFilename(),
                    lines.Select(x => string.Join(delimiter, x.ToArray())), Encoding.GetEncoding(1252));

                    // The logged path is built from the name before UniqueFilename is applied, so
                    // it may differ from the file actually written if UniqueFilename changed it.
                    Log.Information($"Exportera arbetsorder: {Path.GetFullPath(Path.Combine(path_fileExportFolder, fileName))}");

                    var mySyncObject = e.ExternalSyncs.FirstOrDefault(x => x.id == externalSync.id);
                    mySyncObject.time_completed = DateTime.Now;
                    // Debug data repeats the exported lines joined with the platform newline.
                    mySyncObject.str_debugdata = string.Join(Environment.NewLine, lines.Select(x => string.Join(delimiter, x.ToArray())).ToArray());
                    e.SaveChanges();

                    var mySyncConfig = e.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                    mySyncConfig.time_sync = DateTime.Now;
                    e.SaveChanges();
                }
                catch (Exception ex)
                {
                    // Errors are saved through the same context e that the export used.
                    Log.Error(ex, ex.Message);
                    var mySyncConfig = e.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                    mySyncConfig.str_syncerror = ex.Message;
                    e.SaveChanges();

                    var mySyncObject = e.ExternalSyncs.FirstOrDefault(x => x.id == externalSync.id);
                    mySyncObject.str_error = ex.Message;
                    e.SaveChanges();
                }
            }
        }
    }
}
