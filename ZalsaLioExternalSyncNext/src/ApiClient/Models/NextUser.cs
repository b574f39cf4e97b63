/*
 * Defines the JSON shapes used by the Next API client: users, despatches, additional work orders,
 * resources, work orders and work order rows. Each property is bound to a lowercase wire name
 * through System.Text.Json's JsonPropertyName, so the C# names can differ from the JSON. Two pairs
 * share fields by inheritance: NextWorkorderDespatch extends NextWorkorderDespatchBase, and
 * NextWorkorderRow extends NextWorkorderRowBase. In each pair the derived type adds the id and
 * created/changed stamps. When a JSON field is absent, a non-nullable value property keeps its
 * default (0, false, DateTime.MinValue), while a nullable one stays null.
 */
using System;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Next.ApiClient.Models
{
    /// <summary>
    /// Unlike the work order types, Changed and ChangedUserId are non-nullable here, so a JSON null
    /// in either makes deserialization throw instead of giving null.
    /// </summary>
    public class NextUser
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }
        [JsonPropertyName("changed")]
        public DateTime Changed { get; set; }
        [JsonPropertyName("changeduserid")]
        public int ChangedUserId { get; set; }
        [JsonPropertyName("created")]
        public DateTime Created { get; set; }
        [JsonPropertyName("createduserid")]
        public int CreatedUserId { get; set; }
        [JsonPropertyName("active")]
        public bool Active { get; set; }
        [JsonPropertyName("email")]
        public string Email { get; set; }
        [JsonPropertyName("employeeno")]
        public string EmployeeNo { get; set; }
        [JsonPropertyName("id06")]
        public string Id06 { get; set; }
        [JsonPropertyName("login")]
        public string Login { get; set; }
        [JsonPropertyName("name")]
        public string Name { get; set; }
        [JsonPropertyName("primarygroupid")]
        public int PrimaryGroupId { get; set; }
        [JsonPropertyName("signature")]
        public string Signature { get; set; }
    }

    /// <summary>
    /// Despatch fields without the id and created/changed stamps; NextWorkorderDespatch adds those
    /// and the descriptive strings on top.
    /// </summary>
    public class NextWorkorderDespatchBase
    {
        [JsonPropertyName("description")]
        public string Description { get; set; }
        /// <summary>
        /// Distance is decimal, while OperatingTime and the consumption figures on the derived type
        /// are double, so arithmetic that mixes them needs an explicit cast.
        /// </summary>
        [JsonPropertyName("distance")]
        public decimal? Distance { get; set; }
        [JsonPropertyName("distanceitemunitid")]
        public int? DistanceItemUnitId { get; set; }
        [JsonPropertyName("externalid")]
        public string ExternalId { get; set; }
        [JsonPropertyName("fuelconsumptionitemunitid")]
        public int? FuelConsumptionItemUnitId { get; set; }
        /// <summary>
        /// FuelTypeId, MeasuringMethodId and TransportationTypeId are non-nullable, unlike the
        /// other ids here: if the field is absent they read as 0, and a JSON null throws.
        /// </summary>
        [JsonPropertyName("fueltypeid")]
        public int FuelTypeId { get; set; }
        [JsonPropertyName("measuringmethodid")]
        public int MeasuringMethodId { get; set; }
        [JsonPropertyName("operatingtime")]
        public double? OperatingTime { get; set; }
        [JsonPropertyName("operatingtimeitemunitid")]
        public int? OperatingTimeItemUnitId { get; set; }
        /// <summary>
        /// Held as a string, not a DateTime like StartDate and StopDate, so the serializer does not
        /// parse or check it and any date handling falls to the caller.
        /// </summary>
        [JsonPropertyName("performeddate")]
        public string PerformedDate { get; set; }
        [JsonPropertyName("performeduserid")]
        public int? PerformedUserId { get; set; }
        [JsonPropertyName("resourceid")]
        public int? ResourceId { get; set; }
        [JsonPropertyName("resourceno")]
        public string ResourceNo { get; set; }
        [JsonPropertyName("startdate")]
        public DateTime? StartDate { get; set; }
        [JsonPropertyName("stopdate")]
        public DateTime? StopDate { get; set; }
        [JsonPropertyName("transportationtypeid")]
        public int TransportationTypeId { get; set; }
    }

    /// <summary>
    /// Same shape as NextWorkorder except for the number: AdditionalWorkorderNo is a string,
    /// whereas WorkorderNo there is an int, and there is no external number.
    /// </summary>
    public class NextAdditionalWorkorder
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }
        [JsonPropertyName("created")]
        public DateTime Created { get; set; }
        [JsonPropertyName("createduserid")]
        public int CreatedUserId { get; set; }
        /// <summary>
        /// Changed and ChangedUserId are nullable here, so a JSON null leaves them null rather than
        /// failing as it would on NextUser.
        /// </summary>
        [JsonPropertyName("changed")]
        public DateTime? Changed { get; set; }
        [JsonPropertyName("changeduserid")]
        public int? ChangedUserId { get; set; }
        [JsonPropertyName("name")]
        public string Name { get; set; }
        [JsonPropertyName("description")]
        public string Description { get; set; }
        [JsonPropertyName("projectid")]
        public int ProjectId { get; set; }
        [JsonPropertyName("closed")]
        public bool Closed { get; set; }
        [JsonPropertyName("projectnumber")]
        public string ProjectNumber { get; set; }
        [JsonPropertyName("projectname")]
        public string ProjectName { get; set; }
        [JsonPropertyName("additionalworkorderno")]
        public string AdditionalWorkorderNo { get; set; }
    }

    /// <summary>
    /// Resource record; only the three nullable ids at the end are marked to be dropped from output
    /// when null, and every other property is always written.
    /// </summary>
    public class NextResource
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }
        [JsonPropertyName("changed")]
        public DateTime Changed { get; set; }
        [JsonPropertyName("created")]
        public DateTime Created { get; set; }
        [JsonPropertyName("active")]
        public bool Active { get; set; }
        [JsonPropertyName("description")]
        public string Description { get; set; }
        [JsonPropertyName("registrationno")]
        public string RegistrationNo { get; set; }
        [JsonPropertyName("resourceno")]
        public string ResourceNo { get; set; }
        [JsonPropertyName("model")]
        public string Model { get; set; }
        [JsonPropertyName("make")]
        public string Make { get; set; }
        /// <summary>
        /// With WhenWritingNull, serializing EnvironmentalClassId = null and MeasuringMethodId = 3
        /// gives "measuringmethodid":3 and no environmentalclassid key at all; on reading, this
        /// attribute does not change anything.
        /// </summary>
        [JsonPropertyName("environmentalclassid")]
        [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
        public int? EnvironmentalClassId { get; set; }
        [JsonPropertyName("measuringmethodid")]
        [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
        public int? MeasuringMethodId { get; set; }
        [JsonPropertyName("transportationtypeid")]
        [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
        public int? TransportationTypeId { get; set; }
    }

    /// <summary>
    /// Work order header; WorkorderNo is an int, ExternalWorkorderNo a free string, and ProjectId
    /// is non-nullable here, though it is nullable on NextWorkorderDespatch.
    /// </summary>
    public class NextWorkorder
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }
        [JsonPropertyName("created")]
        public DateTime Created { get; set; }
        [JsonPropertyName("createduserid")]
        public int CreatedUserId { get; set; }
        [JsonPropertyName("changed")]
        public DateTime? Changed { get; set; }
        [JsonPropertyName("changeduserid")]
        public int? ChangedUserId { get; set; }
        [JsonPropertyName("name")]
        public string Name { get; set; }
        [JsonPropertyName("description")]
        public string Description { get; set; }
        [JsonPropertyName("projectid")]
        public int ProjectId { get; set; }
        [JsonPropertyName("closed")]
        public bool Closed { get; set; }
        [JsonPropertyName("projectnumber")]
        public string ProjectNumber { get; set; }
        [JsonPropertyName("projectname")]
        public string ProjectName { get; set; }
        [JsonPropertyName("workorderno")]
        public int WorkorderNo { get; set; }
        [JsonPropertyName("externalworkorderno")]
        public string ExternalWorkorderNo { get; set; }
    }

    /// <summary>
    /// Adds the parent WorkorderId, the id, the stamps and descriptive text (fuel type, resource,
    /// locations, user) next to the numeric ids inherited from the base.
    /// </summary>
    public class NextWorkorderDespatch : NextWorkorderDespatchBase
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }
        [JsonPropertyName("workorderid")]
        public int WorkorderId { get; set; }
        [JsonPropertyName("despatchno")]
        public int DespatchNo { get; set; }
        [JsonPropertyName("created")]
        public DateTime Created { get; set; }
        [JsonPropertyName("createduserid")]
        public int CreatedUserId { get; set; }
        [JsonPropertyName("changed")]
        public DateTime? Changed { get; set; }
        [JsonPropertyName("changeduserid")]
        public int? ChangedUserId { get; set; }
        [JsonPropertyName("co2consumption")]
        public double? Co2Consumption { get; set; }
        [JsonPropertyName("deliverynoteid")]
        public int? DeliveryNoteId { get; set; }
        [JsonPropertyName("deliverynoteno")]
        public int? DeliverynoteNo { get; set; }
        [JsonPropertyName("distanceconsumption")]
        public double? DistanceConsumption { get; set; }
        [JsonPropertyName("distanceconsumptionitemunit")]
        public string DistanceConsumptionItemUnit { get; set; }
        [JsonPropertyName("fuelconsumption")]
        public double? FuelConsumption { get; set; }
        [JsonPropertyName("fuelconsumptionitemunit")]
        public string FuelConsumptionItemUnit { get; set; }
        [JsonPropertyName("fueltype")]
        public string FuelType { get; set; }
        [JsonPropertyName("fueltypecontainedenergy")]
        public double? FuelTypeContainedEnergy { get; set; }
        [JsonPropertyName("fueltypeconversionrate")]
        public double? FuelTypeConversionRate { get; set; }
        /// <summary>
        /// Non-nullable bool: if the field is missing from the JSON, it reads as false.
        /// </summary>
        [JsonPropertyName("locked")]
        public bool Locked { get; set; }
        [JsonPropertyName("measuringmethodtype")]
        public string MeasuringMethodType { get; set; }
        [JsonPropertyName("measuringmethodtypecode")]
        public string MeasuringMethodTypeCode { get; set; }
        [JsonPropertyName("operatingtimeitemunit")]
        public string OperatingTimeItemUnit { get; set; }
        [JsonPropertyName("performeduser")]
        public string PerformedUser { get; set; }
        /// <summary>
        /// Nullable here, so a despatch can deserialize with no project, while
        /// NextWorkorder.ProjectId cannot be null.
        /// </summary>
        [JsonPropertyName("projectid")]
        public int? ProjectId { get; set; }
        [JsonPropertyName("resource")]
        public string Resource { get; set; }
        [JsonPropertyName("resourceregistrationno")]
        public string ResourceRegistrationNo { get; set; }
        [JsonPropertyName("startlocation")]
        public string StartLocation { get; set; }
        [JsonPropertyName("stoplocation")]
        public string StopLocation { get; set; }
        [JsonPropertyName("transportationtype")]
        public string TransportationType { get; set; }
    }

    /// <summary>
    /// Adds the row id and created/changed stamps to the NextWorkorderRowBase fields; the changed
    /// pair is nullable, the created pair is not.
    /// </summary>
    public class NextWorkorderRow : NextWorkorderRowBase
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }
        [JsonPropertyName("created")]
        public DateTime Created { get; set; }
        [JsonPropertyName("createduserid")]
        public int CreatedUserId { get; set; }
        [JsonPropertyName("changed")]
        public DateTime? Changed { get; set; }
        [JsonPropertyName("changeduserid")]
        public int? ChangedUserId { get; set; }
    }

    /// <summary>
    /// Every id in the row is a non-nullable int: if the JSON omits workorderdespatchid, it reads
    /// 0, and a JSON null for any id throws.
    /// </summary>
    public class NextWorkorderRowBase
    {
        [JsonPropertyName("workorderid")]
        public int WorkorderId { get; set; }
        [JsonPropertyName("workorderdespatchid")]
        public int WorkorderDespatchId { get; set; }
        [JsonPropertyName("performeduserid")]
        public int PerformedUserId { get; set; }
        [JsonPropertyName("resourceid")]
        public int ResourceId { get; set; }
        [JsonPropertyName("codeno")]
        public string CodeNo { get; set; }
        [JsonPropertyName("description")]
        public string Description { get; set; }
        /// <summary>
        /// DeliveryDate and PerformedDate are raw strings, as on the despatch base, so their format
        /// is not checked when read.
        /// </summary>
        [JsonPropertyName("deliverydate")]
        public string DeliveryDate { get; set; }
        [JsonPropertyName("performeddate")]
        public string PerformedDate { get; set; }
        [JsonPropertyName("itemunitid")]
        public int ItemUnitId { get; set; }
        /// <summary>
        /// Quantity and UsedQuantity are decimal, so a JSON value such as 2.5 is held exactly, with
        /// no binary floating-point rounding.
        /// </summary>
        [JsonPropertyName("quantity")]
        public decimal Quantity { get; set; }
        [JsonPropertyName("usedquantity")]
        public decimal UsedQuantity { get; set; }
        [JsonPropertyName("accountno")]
        public string AccountNo { get; set; }
        [JsonPropertyName("activitycode")]
        public string ActivityCode { get; set; }
    }
}
