using System;
using System.ComponentModel.DataAnnotations;

namespace ZalsaLio.EntityFramework;


/// <summary>
/// Event rows for an imported_vehicle. Each row must have a link, because int_imported_vehicle is a
/// non-nullable int.
/// </summary>
public class imported_vehicle_history
{
    /// <summary>
    /// Primary Key
    /// </summary>
    [Key]
    public int id { get; set; }
    
    /// <summary>
    /// Foreign key to: imported_vehicle
    /// </summary>
    public int int_imported_vehicle { get; set; }
    
    
    /// <summary>
    /// Event type: 1=För- och efternamn, 2=Person-/orgnr,3=Ny ägare övertaget ,4=Besiktning/Inspection,5=Fordonsskatten,6=Ovrigt,90=Krock/Crash eller 91=Stöld
    /// </summary>
    public int int_eventtype { get; set; }
    
    /// <summary>
    /// Not nullable: a row that never sets it stores DateTime.MinValue, not null.
    /// </summary>
    public DateTime time_date { get; set; }
    
    
    /// <summary>
    /// Human description of the event
    /// </summary>
    public string str_event { get; set; }
    
    /// <summary>
    /// Navigation property
    /// </summary>
    public virtual imported_vehicle ImportedVehicle { get; set; }
}
