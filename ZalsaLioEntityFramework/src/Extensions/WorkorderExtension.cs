/*
 * Fills a work order's ProjectNumber from its three project parts and the settings, treating any
 * null part as 0.
 */
using System.Collections.Generic;

namespace ZalsaLio.EntityFramework.Extensions {
    public static class WorkorderExtension {
        public static void SetProjectString(this Workorder workorder, List<ZalsaLio.EntityFramework.meta_setting> settings) {
            workorder.ProjectNumber = ZalsaLio.EntityFramework.Common.ProjectString.Generate(workorder.Project0 ?? 0, workorder.Project1 ?? 0, workorder.Project2 ?? 0, settings);
        }
    }
}
