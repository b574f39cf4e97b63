using System;
using System.Collections.Generic;

namespace ZalsaLio.Core.Types.ModelValueMapping;

/// <summary>
/// The two overloads differ only in their params element type, so a call with no arguments, or with
/// a bare null, is ambiguous. Pass at least one Type or one string.
/// </summary>
public interface IModelValueMappingRepository
{
	/// <summary>
	/// Get all property mapping configured properties on provided types.
	/// Supports generics if type is in the form:
	///
	/// Type[T] where T is another type like "ZalsaLio.Models.Article.Article`[ZalsaLio.Core.Properties.BusinessCentralDimensions]"
	///
	/// and will gather all properties of all specified types.
	/// </summary>
	/// <param name="types"></param>
	/// <returns></returns>
	IEnumerable<IModelValueMappingDtoResult> GetValueMappings(params Type[] types);

	/// <summary>
	/// Return mappings with selected property.
	/// Property format: {TypeName}.{PropertyName}
	/// Example:
	/// Article.ArticleText
	///
	/// For nested properties, use the following format:
	/// {TypeName}.{PropertyName}.{NestedPropertyName}
	///
	/// Valid examples:
	/// Article.Articledimensions.Articletext.Articletext1
	/// Article.Articledimensions.Articletext.Articletext2
	/// </summary>
	/// <param name="properties"></param>
	/// <returns></returns>
	IEnumerable<IModelValueMappingDtoResult> GetValueMappings(params string[] properties);
}
