/*
 * Read-only shapes for value mapping results, nested three deep. Each result names a property, has
 * a field type and a default value, and holds mapping groups. Each group holds mappings that name
 * an integration and a property, and say how a value is found, formatted or matched. Each mapping
 * can also carry conditions.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Types.ModelValueMapping;

public interface IModelValueMappingDtoResult
{
	string                                  Property      { get; }
	int?                                    NoValue       { get; }
	IEnumerable<IModelValueMappingGroup>    MappingGroups { get; }
	string                                  FieldType     { get; }
	string                                  DefaultValue  { get; }
}

public interface IModelValueMappingGroup
{
	IEnumerable<IPropertyValueMapping> Mappings { get; }
}

public interface IPropertyValueMapping
{
	string                                  Integration   { get; }
	string                                  Property      { get; }
	string                                  Value         { get; }
	string                                  FindBy        { get; }
	string                                  TextTemplate  { get; }
	string                                  Regex         { get; }
	bool                                    Default       { get; }
	string                                  DefaultValue  { get; }
	/// <summary>
	/// Each condition is a property and value pair; the collection may be empty.
	/// </summary>
	IEnumerable<IPropertyValueMappingCondition> Conditions { get; }
}

public interface IPropertyValueMappingCondition
{
	string Property { get; }
	string Value    { get; }
}
