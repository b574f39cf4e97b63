/*
 * Fixed iauditor task status identifiers, compared as opaque strings; GetActionList filters
 * actions by the in progress and to do values.
 */
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi
{
    public class Constants
    {
        public class TaskStatus
        {
            public const string IN_PROGRESS = "20ce0cb1-387a-47d4-8c34-bc6fd3be0e27";
            public const string TO_DO = "17e793a1-26a3-4ecd-99ca-f38ecc6eaa2e";
            public const string CANT_DO = "06308884-41c2-4ee0-9da7-5676647d3d75";
            public const string COMPLETE = "7223d809-553e-4714-a038-62dc98f3fbf3";
        }
    }
}
