/*
 * Plain data for TableTemplate: an optional header row and the body rows.
 */
using System.Collections.Generic;

namespace Melroro.Tools.Email.Models
{
    public class Table
    {
        public string[] Header { get; set; }
        public IEnumerable<string[]> Rows { get; set; }
    }
}
