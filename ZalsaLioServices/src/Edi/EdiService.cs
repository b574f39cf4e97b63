/*
 * Imports an EDI order. The order-marking text is parsed as a workorder reference, and the model
 * plus any parsed segments are wrapped in an ImportEdiDto and handed to the repository. The
 * repository result then becomes a success or failure result. The DTO classes read the wrapped
 * model on each access, so the line list is re-projected every time Lines is enumerated. Workorder
 * and project ids come from the parsed segments and are null when no segments object was produced.
 */
using System.Linq;
using ZalsaLio.Core.Infrastructure.Edi;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.ReferenceSegments;

namespace ZalsaLio.Services.Edi
{
    public class EdiService : IEdiService
    {

        private readonly IEdiRepository _ediRepository;
        private readonly IReferenceSegmentParserStrategy _referenceSegmentParserStrategy;
        public EdiService(IEdiRepository ediRepository, IReferenceSegmentParserStrategy referenceSegmentParserStrategy)
        {
            _ediRepository = ediRepository;
            _referenceSegmentParserStrategy = referenceSegmentParserStrategy;
        }

        public IImportEdiModelResult Import(IImportEdiModel model)
        {
            IReferenceSegments referenceSegments;

            // Import goes ahead whether or not parsing succeeds; whatever TryParse writes to
            // referenceSegments, possibly null, is passed on to the DTO.
            _referenceSegmentParserStrategy.Create(ReferenceType.Workorders)
                .TryParse(model.OrderMarking, out referenceSegments);

            var edi = _ediRepository.Import(new ImportEdiDto(model, referenceSegments));

            // Only a successful repository result is wrapped and returned. Otherwise the
            // repository result, including any id it carries, is dropped in favour of a fixed
            // failure.
            if (edi.Success)
            {
                return new SuccessImportEdiModelResult(edi);
            }

            return new FailedImportEdiModelResult();
        }
    }

    /// <summary>
    /// Fixed failure result: Success is false and Id is null.
    /// </summary>
    public class FailedImportEdiModelResult : IImportEdiModelResult
    {
        public bool Success => false;
        public int? Id => null;
    }

    public class ImportEdiDto : IImportEdiDto
    {
        private readonly IImportEdiModel _model;
        private readonly IReferenceSegments _referenceSegments;

        public ImportEdiDto(IImportEdiModel model, IReferenceSegments referenceSegments)
        {
            _model = model;
            _referenceSegments = referenceSegments;
        }
        /// <summary>
        /// Lazy projection: each enumeration of Lines creates new ImportEdiLineDto wrappers over
        /// the model's current lines.
        /// </summary>
        public System.Collections.Generic.IEnumerable<IImportEdiLineDto> Lines => _model.Lines.Select(x => new ImportEdiLineDto(x));
        public string OrderNumber => _model.OrderNumber;
        public int? Company => _model.Company;
        public string SupplierName => _model.SupplierName;
        public int? Supplier => _model.Supplier;
        public System.DateTime? Date => _model.Date;
        public string Reference => _model.Reference;
        public string OrderMarking => _model.OrderMarking;
        public int? Status => _model.Status;
        /// <summary>
        /// The null-conditional makes this and the three project ids null when no segments object
        /// was produced.
        /// </summary>
        public int? Workorder => _referenceSegments?.WorkorderId;
        public int? Project0 => _referenceSegments?.Project0;
        public int? Project1 => _referenceSegments?.Project1;
        public int? Project2 => _referenceSegments?.Project2;
    }

    public class ImportEdiLineDto : IImportEdiLineDto
    {
        private readonly IImportEdiLineModel _line;

        public ImportEdiLineDto(IImportEdiLineModel line)
        {
            _line = line;
        }
        public string ArticleNo => _line.ArticleNo;
        public string Name => _line.Name;
        public decimal? Quantity => _line.Quantity;
        public decimal? PriceBuy => _line.PriceBuy;
        public string Unit => _line.Unit;
        public decimal? Discount => _line.Discount;
    }

    public class SuccessImportEdiModelResult : IImportEdiModelResult
    {
        private readonly IImportEdiDtoResult _edi;

        public SuccessImportEdiModelResult(IImportEdiDtoResult edi)
        {
            _edi = edi;
        }

        /// <summary>
        /// Both values are read from the repository result on each access.
        /// </summary>
        public bool Success => _edi.Success;
        public int? Id => _edi.Id;
    }
}
