/*
 * Wraps an object_value as an article category, reading CategoryNo, Name and Parameter from its
 * int_no, str_name and str_parameter on every access instead of copying them.
 */
using ZalsaLio.Core.Infrastructure.Article;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Article;

public class ArticleCategoryDtoResult : IMelroroArticleCategoryDtoResult
{
    private readonly object_value _value;

    public ArticleCategoryDtoResult(object_value value)
    {
        _value = value;
    }

    public int? CategoryNo => _value.int_no;

    public string? Name => _value.str_name;

    public string? Parameter => _value.str_parameter;
}
