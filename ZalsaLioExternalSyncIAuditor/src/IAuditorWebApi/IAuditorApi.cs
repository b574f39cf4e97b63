/*
 * What the syncs need from iauditor: list open actions since a date, write an action's
 * description, and set an action's status.
 */
using ZalsaLio.ExternalSync.IAuditor.Imports;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi
{
    public interface IAuditorApi
    {
        IEnumerable<ActionDto> GetActionList(DateTime fetchFrom);
        void ExportMelroroId(string externalId, ActionImportPutObjectModel putObject);
        void UpdateOrderStatus(UpdateActionStatusModel updateStatusModel, string actionId);
    }
}
