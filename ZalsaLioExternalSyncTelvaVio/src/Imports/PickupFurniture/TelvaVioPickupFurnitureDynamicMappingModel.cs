/*
 * Adapts one imported pickup-furniture item into the mapping model consumed by the work order
 * import service. Company and default project come from the config, and the item's FId becomes the
 * external reference. A table of default field values is computed from the item. DefaultMappings
 * builds a new array on every read, and each entry pairs a work order field key with a lambda that
 * takes an item.
 */
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.Core.Services.WorkorderImport;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports.PickupFurniture
{
	public class TelvaVioPickupFurnitureDynamicMappingModel : IWorkorderDynamicMappingModel<ImportedPickUpFurniture>
	{
		private IImportOrdersConfig _config;

		public TelvaVioPickupFurnitureDynamicMappingModel(ImportedPickUpFurniture model, IImportOrdersConfig config)
		{
			Model = model;
			_config = config;
		}

		public int CompanyId => _config.Company;
		public string DefaultProject => _config.DefaultProject;
		/// <summary>
		/// Fixed to false for this import.
		/// </summary>
		public bool AllowUpdate => false;
		/// <summary>
		/// A null FId becomes an empty string rather than null.
		/// </summary>
		public string ExternalReference => Model.FId ?? "";
		public ImportedPickUpFurniture Model { get; }
		/// <summary>
		/// Fixed system name that, together with ExternalReference, tags where the order came from.
		/// </summary>
		public string ExternalSystem => "telvavioPickUpFurniture";

		/// <summary>
		/// Most entries copy an item field directly. The salesman is always "system", and the
		/// invoice-marking and number fields are always a dash. Contact name, phone and email fill
		/// both the contact fields and the separate buyer fields.
		/// </summary>
		public IEnumerable<IDymanicMappingDefaultValue<ImportedPickUpFurniture>> DefaultMappings => new[]
		{
			new DymanicMappingDefaultValue<ImportedPickUpFurniture>("workorder_workingsite",(x)=>GetWorkingSite(x)),
			new DymanicMappingDefaultValue<ImportedPickUpFurniture>("workorder_city",(x)=>x.City),
			new DymanicMappingDefaultValue<ImportedPickUpFurniture>("workorder_description",(x)=>GetDescription(x)),
			new DymanicMappingDefaultValue<ImportedPickUpFurniture>("workorder_contactperson",(x)=>x.ContactName),
			new DymanicMappingDefaultValue<ImportedPickUpFurniture>("workorder_contactphone",(x)=>x.ContactPhoneNumber),
			new DymanicMappingDefaultValue<ImportedPickUpFurniture>("workorder_contactemail",(x)=>x.ContactEmail),
			new DymanicMappingDefaultValue<ImportedPickUpFurniture>("workorder_salesman",(x)=>"system"),
			new DymanicMappingDefaultValue<ImportedPickUpFurniture>("workorder_invoicemarkingseparate",(x)=>"-"),
			new DymanicMappingDefaultValue<ImportedPickUpFurniture>("workorder_no_separate",(x)=>"-"),
			new DymanicMappingDefaultValue<ImportedPickUpFurniture>("workorder_buyeremail_separate",(x)=>x.ContactEmail),
			new DymanicMappingDefaultValue<ImportedPickUpFurniture>("workorder_buyerphone_separate",(x)=>x.ContactPhoneNumber),
			new DymanicMappingDefaultValue<ImportedPickUpFurniture>("workorder_buyername_separate",(x)=>x.ContactName)
		};

		/// <summary>
		/// Joins company name and address with a comma and a space. A null part becomes empty text,
		/// so CompanyName null and Address "x" gives ", x".
		/// </summary>
		private string GetWorkingSite(ImportedPickUpFurniture importedPickUpFurniture)
		{
			return $"{importedPickUpFurniture.CompanyName}, {importedPickUpFurniture.Address}";
		}

		/// <summary>
		/// Builds a multi-line description from the article description, article count and other
		/// information under fixed labels. Null fields appear as empty text.
		/// </summary>
		private string GetDescription(ImportedPickUpFurniture importedPickUpFurniture)
		{
			return $"Artikel beskrivning:\n  {importedPickUpFurniture.ArticleDescription} \n Antal artiklar : {importedPickUpFurniture.ArticleCount} \n Övrig information :\n {importedPickUpFurniture.OtherInformation}";
		}
	}
}
