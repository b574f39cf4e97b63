/*
 * Offers two supplier results behind one interface: a settable property bag, and a wrapper over an
 * object_value.
 */
namespace ZalsaLio.Infrastructure.Article;

using Core.Infrastructure.Article;
using EntityFramework;

public class MelroroArticleSupplierDtoResult : IMelroroArticleSupplierDtoResult
{
    public int? SupplierNo { get; set; }

    public string? Name { get; set; }

    public string? Parameter { get; set; }
}

/// <summary>
/// Reads SupplierNo, Name and Parameter from the wrapped value on each access rather than copying
/// them at construction.
/// </summary>
public class MelroroArticleSupplierDtoKlarPrisResult : IMelroroArticleSupplierDtoResult
{
    private readonly object_value _value;

    public MelroroArticleSupplierDtoKlarPrisResult(object_value value)
    {
        _value = value;
    }

    public int? SupplierNo => _value.int_no;

    public string? Name => _value.str_name;

    public string? Parameter => _value.str_parameter;

}
