/*
 * Builds and saves a new article from an imported charge, making sure its unit exists first. The
 * unit is looked up by name in the unit list passed to the constructor. If it is missing, it is
 * added through the unit repository and appended to that same list, so later calls reuse it. The
 * article is then added through the article repository, which persists it, with type and category
 * taken from the constructor.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Also;
using ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Melroro;
using ZalsaLio.ExternalSync.Also.Interfaces;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices.Factories
{
    public class ArticleFactory
    {
        readonly IArticleRepository _articleRepository;
        readonly IUnitRepository _unitRepository;
        /// <summary>
        /// This list is shared and changed in place: Create appends new units to it, so every
        /// holder of the same list sees them.
        /// </summary>
        readonly List<UnitModel> _units;
        private readonly int _default_type;
        private readonly int _default_category;

        public ArticleFactory(
            IArticleRepository articleRepository
            , IUnitRepository unitRepository
            , List<UnitModel> units
            , int defaultType
            , int defaultCategory)
        {
            _articleRepository = articleRepository;
            _unitRepository = unitRepository;
            _units = units;
            _default_type = defaultType;
            _default_category = defaultCategory;
        }

        public article Create(Charge charge)
        {
            // The match is exact and case-sensitive, and charge.Unit is only ever "GB" or "st".
            var unit = _units.FirstOrDefault(x => x.Name == charge.Unit);
            if (unit == null)
            {
                unit = _unitRepository.Add(charge.Unit);
                _units.Add(unit);
            }
            // The prices come from the charge's per-unit values, and product type is fixed at 2
            // for every article made here.
            return _articleRepository.Add(new article()
            {
                dec_price = charge.SalesPriceOfUnit,
                dec_pricebuy = charge.CostsOfUnit,
                str_name = charge.ServiceName,
                str_no = charge.MaterialNumber,
                int_deleted = 0,
                time_created = System.DateTime.Now,
                time_modified = System.DateTime.Now,
                int_unit = unit.No,
                int_flags = 0,
                int_type = _default_type,
                int_producttype = 2,
                int_category = _default_category
            });
        }
    }
}
