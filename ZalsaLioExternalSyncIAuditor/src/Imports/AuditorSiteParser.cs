/*
 * Splits a site name at its last hyphen into a working site and a numeric project number.
 */
using System.Linq;

namespace ZalsaLio.ExternalSync.IAuditor.Imports
{
    public static class AuditorSiteParser
    {
        public static string GetProjectNumber(string site)
        {
            // Example: for "North Yard - 12345" the tail " 12345" parses as a long, because the
            // default style allows surrounding spaces, so "12345" is returned; "North-Yard"
            // returns empty.
            if (!site.Contains('-')) return string.Empty;
            var projectNumber = site.Substring(site.LastIndexOf('-') + 1);
            
            if (!long.TryParse(projectNumber, out _))
            {
                return string.Empty;
            }
            
            return projectNumber.Trim();
        }

        public static string GetWorkingSite(string site)
        {
            var workingSite = "";

            if (site.Contains('-'))
            {
                // Without a hyphen, the whole name, untrimmed, is the working site.
                workingSite = site.Substring(0, site.LastIndexOf('-')).Trim();
            }
            else
            {
                workingSite = site;
            }

            return workingSite;
        }
    }
}
