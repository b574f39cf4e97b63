/*
 * Maps one imported vehicle record to its table through Entity Framework data annotations: the Key
 * attribute makes Id the primary key, and each Column attribute gives the exact stored column
 * name. Because the property names differ from those column names, LINQ queries use the property
 * while raw SQL has to use the column. Values are kept largely as imported, with many measurements
 * held as text. Each vehicle can own a collection of imported_vehicle_history rows, which point
 * back to it through a foreign key value and their own navigation property.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework;

/// <summary>
/// Table for imported basic vehicle data. Source is an inhouse custom XML and accordingly the naming conventions are KeyValue that is very Generic in nature
/// The naming conventions are the Field name + Type dependent on the Datatype.
/// Strings start with "str_" and integers with "int_"
/// </summary>
public class imported_vehicle
{
    /// <summary>
    /// Primary Key
    /// </summary>
    [Key]
    public int Id { get; set; }

    /// <summary>
    /// CompanyId is nullable, so a vehicle can be stored without a company.
    /// </summary>
    [Column("int_company")]
    public int? CompanyId { get; set; }
    
    [Column("str_owner")]
    public string Owner {
        get; set;
    }
    
    /// <summary>
    /// Owner, LicensePlate and Vin have no length or format attributes, so this type limits neither
    /// their size nor their shape.
    /// </summary>
    [Column("str_licenseplate")]
    public string LicensePlate {
        get; set;
    }
    
    [Column("str_vin")]
    public string Vin {
        get; set;
    }
    
    [Column("str_inspectionstatus")]
    public string inspectionstatus {
        get; set;
    }
    
    /// <summary>
    /// lastinspectiondate and inspectionvaliduntil are non-nullable DateTime, so the property
    /// always holds a value; a new object that never sets it holds DateTime.MinValue.
    /// </summary>
    [Column("time_lastinspectiondate")]
    public DateTime lastinspectiondate {
        get; set;
    }
    
    /// <summary>
    /// The column name keeps its mixed case while the property is all lower case; the Column
    /// attribute is the only link between them, so changing either string breaks the mapping.
    /// </summary>
    [Column("time_inspectionValidUntil")]
    public DateTime inspectionvaliduntil {
        get; set;
    }
    
    /// <summary>
    /// The odometer reading is text, so ordering compares characters rather than numbers and puts
    /// "90000" after "100000".
    /// </summary>
    [Column("str_odometer")]
    public string odometer {
        get; set;
    }
    
    [Column("str_manufacturer")]
    public string manufacturer {
        get; set;
    }
    
    [Column("str_model")]
    public string model {
        get; set;
    }
    
    /// <summary>
    /// type is declared as a non-nullable string while typeclass uses string?, which marks it as
    /// possibly null when nullable reference types are enabled.
    /// </summary>
    [Column("str_type")]
    public string type {
        get; set;
    }
    
    [Column("str_typeclass")]
    public string? typeclass {
        get; set;
    }
    
    /// <summary>
    /// vehicleyear and modelyear are separate nullable integers, so either one can be missing on
    /// its own.
    /// </summary>
    [Column("int_vehicleyear")]
    public int? vehicleyear {
        get; set;
    }
    
    [Column("int_modelyear")]
    public int? modelyear {
        get; set;
    }
    
    /// <summary>
    /// Like the other int_ flag columns, reusedlicenseplate is a nullable integer rather than a
    /// bool, so null, 0 and any other number can all be stored.
    /// </summary>
    [Column("int_reusedlicenseplate")]
    public int? reusedlicenseplate {
        get; set;
    }
    
    [Column("str_vehiclestatus")]
    public string? vehiclestatus {
        get; set;
    }
    
    [Column("str_origin")]
    public string? origin {
        get; set;
    }
    
    /// <summary>
    /// manufacturingdate is text rather than DateTime, unlike the registration dates below, so its
    /// format is not checked.
    /// </summary>
    [Column("str_manufacturingdate")]
    public string? manufacturingdate {
        get; set;
    }
    
    [Column("str_manufacturingcountry")]
    public string? manufacturingcountry {
        get; set;
    }
    
    /// <summary>
    /// firstregistrationdate and firstdateintraffic are non-nullable, so both always hold a value,
    /// while lastchangeofownership below is nullable and may be absent.
    /// </summary>
    [Column("time_firstregistrationdate")]
    public DateTime firstregistrationdate {
        get; set;
    }
    
    [Column("time_firstdateintraffic")]
    public DateTime firstdateintraffic {
        get; set;
    }
    
    [Column("int_leasing")]
    public int? leasing {
        get; set;
    }
    
    [Column("int_boughtoncredit")]
    public int? boughtoncredit {
        get; set;
    }
    
    [Column("int_numberofowners")]
    public int? numberofowners {
        get; set;
    }
    
    [Column("time_lastchangeofownership")]
    public DateTime? lastchangeofownership {
        get; set;
    }
    
    /// <summary>
    /// tax and malustax are nullable integers, so fractional amounts cannot be stored; taxmonth is
    /// free text.
    /// </summary>
    [Column("int_tax")]
    public int? tax {
        get; set;
    }
    
    [Column("int_malustax")]
    public int? malustax {
        get; set;
    }
    
    [Column("str_taxmonth")]
    public string? taxmonth {
        get; set;
    }
    
    /// <summary>
    /// Horsepower and kilowatt figures come in three numbered text columns each, so a consumer has
    /// to parse them before any arithmetic; no slot is derived from another.
    /// </summary>
    [Column("str_powerhp1")]
    public string? powerhp1 {
        get; set;
    }
    
    [Column("str_powerhp2")]
    public string? powerhp2 {
        get; set;
    }
    
    [Column("str_powerhp3")]
    public string? powerhp3 {
        get; set;
    }
    
    [Column("str_powerkw1")]
    public string? powerkw1 {
        get; set;
    }
    
    [Column("str_powerkw2")]
    public string? powerkw2 {
        get; set;
    }
    
    [Column("str_powerkw3")]
    public string? powerkw3 {
        get; set;
    }
    
    /// <summary>
    /// cylindervolume and topspeed are text, so numeric checks or sums need parsing first.
    /// </summary>
    [Column("str_cylindervolume")]
    public string? cylindervolume {
        get; set;
    }
    
    [Column("str_topspeed")]
    public string? topspeed {
        get; set;
    }
    
    /// <summary>
    /// The three numbered fuel columns and fuelcombination are independent free-text values.
    /// </summary>
    [Column("str_fuel1")]
    public string? fuel1 {
        get; set;
    }
    
    [Column("str_fuel2")]
    public string? fuel2 {
        get; set;
    }
    
    [Column("str_fuel3")]
    public string? fuel3 {
        get; set;
    }
    
    [Column("str_fuelcombination")]
    public string? fuelcombination {
        get; set;
    }
    
    /// <summary>
    /// consumption1 to consumption3 and co21 to co23 are non-nullable string while most
    /// neighbouring text columns use string?; with nullable reference types enabled, the compiler
    /// treats only the string? ones as possibly null.
    /// </summary>
    [Column("str_consumption1")]
    public string consumption1 {
        get; set;
    }
    
    [Column("str_consumption2")]
    public string consumption2 {
        get; set;
    }
    
    [Column("str_consumption3")]
    public string consumption3 {
        get; set;
    }
    
    [Column("str_co21")]
    public string co21 {
        get; set;
    }
    
    [Column("str_co22")]
    public string co22 {
        get; set;
    }
    
    [Column("str_co23")]
    public string co23 {
        get; set;
    }
    
    [Column("str_transmission")]
    public string? transmission {
        get; set;
    }
    
    /// <summary>
    /// fourwheeldrive is a nullable integer flag, not a bool.
    /// </summary>
    [Column("int_fourwheeldrive")]
    public int? fourwheeldrive {
        get; set;
    }
    
    [Column("str_soundlevel1")]
    public string? soundlevel1 {
        get; set;
    }
    
    [Column("str_soundlevel2")]
    public string? soundlevel2 {
        get; set;
    }
    
    [Column("str_soundlevel3")]
    public string? soundlevel3 {
        get; set;
    }
    
    /// <summary>
    /// numberofpassengers and passengerairbag are nullable integers, so a missing value stays null
    /// rather than becoming 0.
    /// </summary>
    [Column("int_numberofpassengers")]
    public int? numberofpassengers {
        get; set;
    }
    
    [Column("int_passengerairbag")]
    public int? passengerairbag {
        get; set;
    }
    
    [Column("str_pulley1")]
    public string? pulley1 {
        get; set;
    }
    
    [Column("str_pulley2")]
    public string? pulley2 {
        get; set;
    }
    
    [Column("str_chassicode1")]
    public string? chassicode1 {
        get; set;
    }
    
    [Column("str_chassicode2")]
    public string? chassicode2 {
        get; set;
    }
    
    [Column("str_chassi")]
    public string? chassi {
        get; set;
    }
    
    [Column("str_color")]
    public string? color {
        get; set;
    }
    
    /// <summary>
    /// length, width and height are whole numbers, and this type states no unit for them.
    /// </summary>
    [Column("int_length")]
    public int? length {
        get; set;
    }
    
    [Column("int_width")]
    public int? width {
        get; set;
    }
    
    [Column("int_height")]
    public int? height {
        get; set;
    }
    
    /// <summary>
    /// The weight and trailer-limit columns are nullable integers, so they compare numerically, but
    /// a missing value spreads through arithmetic: in C#, 2000 plus a null int? yields null.
    /// </summary>
    [Column("int_kerbweight")]
    public int? KerbWeight {
        get; set;
    }
    
    [Column("int_grossweight")]
    public int? GrossWeight {
        get; set;
    }
    
    [Column("int_ladenmass")]
    public int? LadenMass {
        get; set;
    }
    
    [Column("int_unbrakedtrailermaxgrossweight")]
    public int? UnbrakedTrailerMaxGrossWeight {
        get; set;
    }
    
    [Column("int_brakedtrailermaxgrossweight")]
    public int? BrakedTrailerMaxGrossWeight {
        get; set;
    }
    
    [Column("int_brakedtrailermaxtotalweightb")]
    public int? BrakedTrailerMaxTotalWeightB {
        get; set;
    }
    
    [Column("int_brakedtrailermaxtotalweightbextended")]
    public int? BrakedTrailerMaxTotalWeightBExtended {
        get; set;
    }
    
    /// <summary>
    /// The column name is spelled weigth while the property is spelled Weight; the Column attribute
    /// bridges the two, so that string must stay as written to keep matching the table.
    /// </summary>
    [Column("int_brakedtrailermaxcombinedgrossweigth")]
    public int? BrakedTrailerMaxCombinedGrossWeight {
        get; set;
    }
    
    /// <summary>
    /// Tire and rim sizes for front and back are free text, stored exactly as imported.
    /// </summary>
    [Column("str_tirefront")]
    public string? tirefront {
        get; set;
    }
    
    [Column("str_tireback")]
    public string? tireback {
        get; set;
    }
    
    [Column("str_rimfront")]
    public string? rimfront {
        get; set;
    }
    
    [Column("str_rimback")]
    public string? rimback {
        get; set;
    }
    
    /// <summary>
    /// The three axle widths and three minimum axle widths are separate nullable integers, and
    /// nothing in this type requires a minimum to stay at or below its matching width.
    /// </summary>
    [Column("int_axlewidth1")]
    public int? axlewidth1 {
        get; set;
    }
    
    [Column("int_axlewidth2")]
    public int? axlewidth2 {
        get; set;
    }
    
    [Column("int_axlewidth3")]
    public int? axlewidth3 {
        get; set;
    }
    
    [Column("int_axlewidthmin1")]
    public int? axlewidthmin1 {
        get; set;
    }
    
    [Column("int_axlewidthmin2")]
    public int? axlewidthmin2 {
        get; set;
    }
    
    [Column("int_axlewidthmin3")]
    public int? axlewidthmin3 {
        get; set;
    }
    
    [Column("str_category")]
    public string? category {
        get; set;
    }
    
    [Column("str_eeg")]
    public string? eeg {
        get; set;
    }
    
    /// <summary>
    /// The nox and thcnox groups each have three numbered text columns using string?, like most
    /// other measurement fields.
    /// </summary>
    [Column("str_nox1")]
    public string? nox1 {
        get; set;
    }
    
    [Column("str_nox2")]
    public string? nox2 {
        get; set;
    }
    
    [Column("str_nox3")]
    public string? nox3 {
        get; set;
    }
    
    [Column("str_thcnox1")]
    public string? thcnox1 {
        get; set;
    }
    
    [Column("str_thcnox2")]
    public string? thcnox2 {
        get; set;
    }
    
    [Column("str_thcnox3")]
    public string? thcnox3 {
        get; set;
    }
    
    /// <summary>
    /// ecoclass, emissionclass and euroncap are free text, so any rating is stored as given without
    /// validation.
    /// </summary>
    [Column("str_ecoclass")]
    public string ecoclass {
        get; set;
    }
    
    [Column("str_emissionclass")]
    public string emissionclass {
        get; set;
    }
    
    [Column("str_euroncap")]
    public string euroncap {
        get; set;
    }

    /// <summary>
    /// Navigation property
    /// </summary>
    public virtual ICollection<imported_vehicle_history> ImportedVehicleHistory { get; set; }
}
