/*
 * Turns a charge into a manual pre-invoice line model. It reuses the article with the charge's
 * material number, or creates and saves one through ArticleFactory when none exists. The unit is
 * taken from the cached collection by the article's unit number, then from the repository by the
 * charge's unit name, and is created only when both lookups fail. The returned line is not saved
 * here, and it always has NoCost set to true.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Also;
using ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Melroro;
using ZalsaLio.ExternalSync.Also.Interfaces;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices.Factories
{
    public class PreInvoiceLineManualFactory
    {
        readonly IArticleRepository _articleRepository;
        readonly ArticleFactory _articleFactory;
        readonly IUnitRepository _unitRepository;
        readonly ICollection<UnitModel> _units;

        public PreInvoiceLineManualFactory(
            IArticleRepository articleRepository
            , ArticleFactory articleFactory
            , IUnitRepository unitRepository
            , ICollection<UnitModel> units)
        {
            _articleRepository = articleRepository;
            _articleFactory = articleFactory;
            _unitRepository = unitRepository;
            _units = units;
        }

        public PreInvoiceLineManualModel Create(Charge charge)
        {
            // A newly created article already has the charge's prices, so the price fallbacks
            // below only matter for existing articles whose prices are null.
            var article = _articleRepository.GetByArticleNo(charge.MaterialNumber) ?? _articleFactory.Create(charge);

            // The cache is searched by unit number here but by name in ArticleFactory, and the
            // repository lookup by name covers units the cache lacks.
            var unit = _units.FirstOrDefault(x => x.No == article.int_unit) ?? _unitRepository.GetByName(charge.Unit);
            if (unit == null)
            {
                unit = _unitRepository.Add(charge.Unit);
                // Appending keeps the cache current, so later charges with the same unit skip the
                // database.
                _units.Add(unit);
            }


            // Article prices take precedence, and the charge's prices apply only where the
            // article's are null. A non-numeric or empty ContractId gives WorkorderId 0.
            int workorderId;
            if (!int.TryParse(charge.ContractId, out workorderId))
            {
                workorderId = 0;
            }
            // Example: an existing article with dec_price null and a charge with SalesPriceOfUnit
            // 10 gives Price 10.
            return new PreInvoiceLineManualModel()
            {
                Price = article.dec_price ?? charge.SalesPriceOfUnit, //Försäljningspris
                PriceBuy = article.dec_pricebuy ?? charge.CostsOfUnit, // Kostnadspris
                    End = charge.ActualChargeEnd,
                    Start = charge.ActualChargeStart,
                    Created = charge.BillingStartDate,
                    Name = charge.ServiceName,
                    ArticleNo = charge.MaterialNumber,
                    WorkorderId = workorderId,
                    Quantity = charge.UDRCValue,
                    UnitModel = unit,
                    NoCost = true
            };

        }
    }
}
