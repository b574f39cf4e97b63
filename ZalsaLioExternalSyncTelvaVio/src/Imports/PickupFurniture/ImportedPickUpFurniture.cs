/*
 * Defines the JSON shapes of the TelvaVio pickup-furniture response as read by Newtonsoft.Json. A
 * result envelope holds an error code and a list of entries, and each entry wraps one item. Every
 * item field is a string, including dates and counts, so no parsing happens during deserialization
 * and later code works with the raw text.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports.PickupFurniture
{
	/// <summary>
	/// Envelope of the response. ErrorCode is read from the errorcode key.
	/// </summary>
	public class ImportedPickUpFurnitureResult
	{
		[JsonProperty("errorcode")]
		public string ErrorCode { get; set; }

		/// <summary>
		/// Message has no JsonProperty attribute, so it binds by property name, which Newtonsoft
		/// matches case-insensitively by default.
		/// </summary>
		public IEnumerable<ImportedPickUpFurnitureDto> Message { get; set; }
	}

	/// <summary>
	/// One list entry. The import loop reads only Item, so an entry without an item key leaves Item
	/// null.
	/// </summary>
	public class ImportedPickUpFurnitureDto
	{
		[JsonProperty("item")]
		public ImportedPickUpFurniture Item { get; set; }
	}

	/// <summary>
	/// Fields of one pickup order, each read from the key named in its attribute.
	/// </summary>
	public class ImportedPickUpFurniture
	{
		[JsonProperty("customerid")]
		public string CustomerId { get; set; }

		[JsonProperty("createuser_name")]
		public string CreateuserName { get; set; }

		[JsonProperty("createuser_email")]
		public string CreateuserEmail { get; set; }

		[JsonProperty("createuser_id")]
		public string CreateuserId { get; set; }

		/// <summary>
		/// Dates stay strings, and nothing here parses them.
		/// </summary>
		[JsonProperty("createdate")]
		public string CreateDate { get; set; }

		[JsonProperty("edituser_name")]
		public string EdituserName { get; set; }

		[JsonProperty("edituser_email")]
		public string EdituserEmail { get; set; }

		[JsonProperty("edituser_id")]
		public string EdituserId { get; set; }

		[JsonProperty("editdate")]
		public string EditDate { get; set; }

		[JsonProperty("erranddate")]
		public string ErrandDate { get; set; }

		[JsonProperty("deliverytype")]
		public string DeliveryType { get; set; }

		[JsonProperty("companyname")]
		public string CompanyName { get; set; }

		[JsonProperty("address")]
		public string Address { get; set; }

		[JsonProperty("city")]
		public string City { get; set; }

		[JsonProperty("articledescription")]
		public string ArticleDescription { get; set; }

		/// <summary>
		/// The count stays a string and is inserted as-is into the work order description.
		/// </summary>
		[JsonProperty("articlecount")]
		public string ArticleCount { get; set; }

		[JsonProperty("otherinformation")]
		public string OtherInformation { get; set; }

		[JsonProperty("attachedfiles")]
		public string AttachedFiles { get; set; }

		[JsonProperty("status")]
		public string Status { get; set; }

		[JsonProperty("comment")]
		public string Comment { get; set; }

		[JsonProperty("externalerrand")]
		public string ExternalErrand { get; set; }

		[JsonProperty("externalreferenceid")]
		public string ExternalReferenceId { get; set; }

		[JsonProperty("externalbusinessid")]
		public string ExternalBusinessId { get; set; }

		[JsonProperty("contactname")]
		public string ContactName { get; set; }

		[JsonProperty("contactphonenumber")]
		public string ContactPhoneNumber { get; set; }

		[JsonProperty("contactemail")]
		public string ContactEmail { get; set; }

		/// <summary>
		/// FId serves as the work order's external reference and is the key for the export call
		/// after a save.
		/// </summary>
		[JsonProperty("f_id")]
		public string FId { get; set; }

		[JsonProperty("createdateuser")]
		public string CreateDateUser { get; set; }

		[JsonProperty("workgroup_id")]
		public string WorkgroupId { get; set; }
	}
}
