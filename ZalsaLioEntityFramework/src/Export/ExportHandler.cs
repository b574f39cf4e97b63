/*
 * Finds unfinished external sync records for one company and a set of object types, and passes
 * each record that is due to a handler delegate, with growing waits between retries. Each record's
 * attempt count and execution time are saved before the handler runs, and these two columns decide
 * when the record is tried next.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Linq;

namespace ZalsaLio.EntityFramework.Export {
    public class ExportHandler {
        /// <summary>
        /// Halving gives waits of 600, 7200 and 72000 seconds (10 minutes, 2 hours, 20 hours) after
        /// the first, second and third attempts.
        /// </summary>
        private const int ATTEMPT_1_DELAY_SECONDS = 1200 / 2;
        private const int ATTEMPT_2_DELAY_SECONDS = 14400 / 2;
        private const int ATTEMPT_3_DELAY_SECONDS = 144000 / 2;

        /// <summary>
        /// The delegate is invoked with (dsn, syncConfig, item) in that order, so its parameters
        /// must accept those three values.
        /// </summary>
        public static void CheckForSync(string dsn, ExternalSyncConfig syncConfig, List<Core.Types.Enums.ExternalSyncObjectType> syncObjectTypeList, System.Delegate syncHandler) {
            var syncObjectTypeListAsInt = syncObjectTypeList.ConvertAll(x => (int)x);
            using(var context = Entities.ConnectToSqlServer(dsn)) {
                DateTime? nullDateTime = null;
                var exportList = context.ExternalSyncs.Where(x =>
                    x.time_completed == nullDateTime &&
                    x.int_company == syncConfig.int_company &&
                    syncObjectTypeListAsInt.Contains(x.int_objecttype.Value)).ToList();

                foreach(var item in exportList) {
                    // Records flagged as no-retry still get their first attempt and are skipped
                    // only after it.
                    if(item.int_attempts > 0) {
                        if(item.int_noretry == 1) {
                            continue;
                        }
                    }

                    // Because the count rises by one per run, a record is handed out at most four
                    // times: once at once, then once after each delay. A null count matches no
                    // case and runs at once, becoming 1.
                    if(item.int_attempts > 3) {
                        continue;
                    }

                    switch(item.int_attempts) {
                        case 1:
                            {
                                if(item.time_executed.Value.AddSeconds(ATTEMPT_1_DELAY_SECONDS) > DateTime.Now) {
                                    continue;
                                }
                                break;
                            }
                        case 2:
                            {
                                if(item.time_executed.Value.AddSeconds(ATTEMPT_2_DELAY_SECONDS) > DateTime.Now) {
                                    continue;
                                }
                                break;
                            }
                        case 3:
                            {
                                if(item.time_executed.Value.AddSeconds(ATTEMPT_3_DELAY_SECONDS) > DateTime.Now) {
                                    continue;
                                }
                                break;
                            }
                    }

                    // The attempt is recorded before the handler runs, so the next wait applies
                    // even if the handler throws; such an exception stops the loop for the
                    // remaining records.
                    item.int_attempts = (item.int_attempts ?? 0) + 1;
                    item.time_executed = DateTime.Now;
                    context.Entry(item).State = EntityState.Modified;
                    context.SaveChanges();
                    syncHandler.DynamicInvoke(dsn, syncConfig, item);
                }
            }
        }
    }
}
