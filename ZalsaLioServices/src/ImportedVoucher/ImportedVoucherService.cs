/*
 * Passes voucher imports and deletions to the repository, wrapping each model in an
 * ImportedVoucherDto first.
 */
using ZalsaLio.Core.Infrastructure.ImportedVouchers;
using ZalsaLio.Core.Services.ImportedVoucher;

namespace ZalsaLio.Services.ImportedVoucher;

public class ImportedVoucherService : IImportedVoucherService
{
    private readonly IImportedVoucherRepository _repository;

    public ImportedVoucherService(IImportedVoucherRepository repository)
    {
        _repository = repository;
    }

    public void Import(IImportedVoucherModel model)
    {
        IImportedVoucherDto dto = new ImportedVoucherDto(model);
            
        _repository.Import(dto);
    }

    public void ImportAll(IImportedVoucherModel model)
    {
        // Built the same way as in Import; only the repository method that is called differs.
        IImportedVoucherDto dto = new ImportedVoucherDto(model);
            
        _repository.ImportAll(dto);
    }

    public void DeleteAll(int companyId) => _repository.DeleteAll(companyId);

    /// <summary>
    /// Forwards the company id unchanged, as DeleteAll does; which data each one removes is decided
    /// by the repository.
    /// </summary>
    public void DeleteAllRaw(int companyId) => _repository.DeleteAllRaw(companyId);
}
