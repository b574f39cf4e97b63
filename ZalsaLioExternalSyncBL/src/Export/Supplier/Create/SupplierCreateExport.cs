/*
 * Maps a supplier XML model onto a PostSupplierRequestItem, rejects ids longer than eight
 * characters and posts the supplier.
 */
using BlInfoApiWrapper.Dto;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using System;

namespace ZalsaLio.ExternalSync.BL.Export.Supplier.Create
{
    public class SupplierCreateExport : IBLExportProvider
	{
		private readonly IBLRepository _repository;

		public SupplierCreateExport(IBLRepository repository)
		{
			_repository = repository;
		}

		public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
		{
			var sup = new PostSupplierRequestItem();
			// Root is dereferenced without a null check, so a model with no root throws
			// NullReferenceException here.
			sup.Id = model.Data.Root.Element("str_number")?.Value;
			sup.OrganisationId = model.Data.Root.Element("str_organisation_number")?.Value;
			sup.Name = model.Data.Root.Element("str_name")?.Value;
			// Address2 takes str_mailing_address, and Address1 takes str_mailing_address2.
			sup.Address2 = model.Data.Root.Element("str_mailing_address")?.Value;
			sup.Address1 = model.Data.Root.Element("str_mailing_address2")?.Value;
			sup.Zipcode = model.Data.Root.Element("str_zipcode")?.Value;
			sup.City = model.Data.Root.Element("str_city")?.Value;
            sup.Phone = model.Data.Root.Element("str_telephone")?.Value;
			sup.Email = model.Data.Root.Element("str_email")?.Value;
			sup.Bg = model.Data.Root.Element("str_bgiro")?.Value;
            sup.Pg = model.Data.Root.Element("str_pgiro")?.Value;
			sup.PaymentTerms = model.Data.Root.Element("str_code_of_terms_of_payment")?.Value;

			// A null id passes. "12345678" passes, while "123456789" throws a bare Exception
			// before anything is posted.
			if (sup.Id != null && sup.Id.Length > 8)
				throw new Exception();

			_repository.PostSupplier(sup);
			
			return new SupplierCreateExportResult(sup);
		}
	}
}
