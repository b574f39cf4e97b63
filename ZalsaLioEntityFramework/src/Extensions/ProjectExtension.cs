/*
 * Fills a project's string field from its three number parts and the settings, treating any null
 * part as 0.
 */
using System.Collections.Generic;

namespace ZalsaLio.EntityFramework.Extensions {
    public static class ProjectExtension {
        public static void SetProjectString(this project project, List<ZalsaLio.EntityFramework.meta_setting> settings) {
            project.str_project = ZalsaLio.EntityFramework.Common.ProjectString.Generate(project.int_project0 ?? 0, project.int_project1 ?? 0, project.int_project2 ?? 0, settings);
        }
    }
}
