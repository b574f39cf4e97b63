/*
 * Stands in for Zendesk by writing each organization payload as indented JSON to a file, named
 * after the organization, in a temp folder under the current directory.
 */
using System.IO;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.Zendesk.Export.Project.ZendeskApi
{
    public class WriteToFileApi : IZendeskApi
    {
        public bool PostCreateUpdate(IZendeskOrganisationDto project)
        {
            File.WriteAllText(Path.Combine(Directory.GetCurrentDirectory(), @"temp", "TestZendeskJSON" + project.Organization.Name +".json"), JsonConvert.SerializeObject(project, Formatting.Indented));
            return true;
        }
    }
}
