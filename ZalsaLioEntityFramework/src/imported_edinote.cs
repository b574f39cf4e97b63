/*
 * Holds one imported delivery-note header as plain settable properties, with only id non-nullable.
 * No navigation property connects it to imported_edinote_line, so any pairing of header and lines
 * depends on matching plain key values.
 */
using System;

namespace ZalsaLio.EntityFramework;

/// <summary>
/// Table for importing data into document type 47 - incoming delivery 
/// </summary>
public class imported_edinote
{
    public int id { get; set; }
    public int? int_company { get; set; }
    public string str_suppliername { get; set; }
    public DateTime? time_date { get; set; }
    public string str_reference { get; set; }
    public string str_ordermarking { get; set; }
    public string str_ordernumber { get; set; }
    public DateTime? time_created { get; set; }
    public int? int_resourcetype { get; set; }
    public int? int_resource { get; set; }
    public int? int_salesman { get; set; }
    public DateTime? time_imported { get; set; }
    public int? int_status { get; set; }
    public int? int_supplier { get; set; }
    public int? int_workorder { get; set; }
    /// <summary>
    /// The three project columns are independent nullable integers, numbered from 0.
    /// </summary>
    public int? int_project0 { get; set; }
    public int? int_project1 { get; set; }
    public int? int_project2 { get; set; }
}
