/*
 * Turns the mapping XML in Xml into groups of property value mappings, built lazily on the first
 * read of MappingGroups. ParseXmlDocument wraps Xml in a root element and caches the parsed
 * document. ParseMappingGroups picks out the mapping children, and ParsePropertyValueMapping turns
 * each of their child elements into one PropertyValueMapping. Xml must be set before the first
 * read, because later changes to it are ignored.
 */
namespace ZalsaLio.Infrastructure.ModelValueMapping;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using Core.Types.Extensions.String.ToBoolean;
using Core.Types.ModelValueMapping;

/// <summary>
/// Model value mapping object
/// </summary>
public class ModelValueMappingDtoResult : IModelValueMappingDtoResult
{
    /// <summary>
    /// Filled on the first parse, or with an empty document when parsing fails, and reused after
    /// that.
    /// </summary>
    private XDocument _document;
    /// <summary>
    /// Stays null when the document has no root, so each read of MappingGroups runs
    /// ParseMappingGroups again and returns null again.
    /// </summary>
    private IEnumerable<IModelValueMappingGroup> _mappingGroups;

    /// <summary>
    /// Property
    /// </summary>
    public string Property { get; set; }

    /// <summary>
    /// Mapping XML
    /// </summary>
    public string Xml { get; set; }

    public int? NoValue { get; set; }

    public string FieldType { get; set; }

    /// <summary>
    /// Model value mappings
    /// </summary>
    public IEnumerable<IModelValueMappingGroup> MappingGroups => _mappingGroups ?? (_mappingGroups = ParseMappingGroups());

    public string DefaultValue { get; set; }

    /// <summary>
    /// Parsing model value mappings from XML document
    /// </summary>
    private IEnumerable<IModelValueMappingGroup> ParseMappingGroups()
    {
        var rootElement = ParseXmlDocument().Root;
        if (rootElement == null)
        {
            // This is reached only after a parse failure, whose empty XDocument has no root. A
            // null or empty Xml still parses to an empty root and gives an empty list.
            return null;
        }

        // The group list is materialized, but each group's Mappings is a lazy query. Every
        // enumeration therefore builds new objects and reads the current FieldType and
        // DefaultValue.
        return rootElement.Elements()
            .Where(x => x.Name.LocalName.Equals("mapping", StringComparison.OrdinalIgnoreCase))
            .Select(MappingGroupSelector())
            .Cast<IModelValueMappingGroup>()
            .ToList();
    }

    private Func<XElement, ModelValueMappingGroup> MappingGroupSelector()
    {
        // Every child element of a mapping becomes one mapping, whatever its name.
        return mappingElement => new ModelValueMappingGroup
        {
            Mappings = mappingElement.Elements().Select(PropertyValueMappingSelector())
        };
    }

    private Func<XElement, PropertyValueMapping> PropertyValueMappingSelector()
    {
        return ParsePropertyValueMapping;
    }

    /// <summary>
    /// Gives the fallback for a missing Value attribute. A FieldType of freetext, date or number
    /// (any case) gives null, so Value becomes empty. Any other FieldType, including null, gives
    /// DefaultValue: FieldType List with DefaultValue 0 gives 0.
    /// </summary>
    private string SetDefaultValue()
    {
        switch (FieldType?.ToLower())
        {
            case "freetext":
                return null;
            case "date":
                return null;
            case "number":
                return null;
            default:
                break;
        }

        return DefaultValue;
    }

    /// <summary>
    /// The Xml document
    /// </summary>
    private XDocument ParseXmlDocument()
    {
        if (_document != null)
        {
            return _document;
        }

        try
        {
            // The wrapper lets Xml hold several top-level elements, so two mapping siblings become
            // two children of one root.
            _document = XDocument.Parse($"<root>{Xml}</root>");
        }
        catch
        {
            // Any parse error is swallowed and the rootless document is cached, so malformed Xml
            // is never parsed again.
            _document = new XDocument();
        }

        return _document;
    }

    /// <summary>
    /// Model value mapping group
    /// </summary>
    private class ModelValueMappingGroup : IModelValueMappingGroup
    {
        /// <summary>
        /// Mappings
        /// </summary>
        public IEnumerable<IPropertyValueMapping> Mappings { get; set; }
    }

    /// <summary>
    /// Property value mapping
    /// </summary>
    private class PropertyValueMapping : IPropertyValueMapping
    {
        /// <summary>
        /// Integration name
        /// </summary>
        public string Integration { get; set; }

        /// <summary>
        /// Property name
        /// </summary>
        public string Property { get; set; }

        /// <summary>
        /// Value
        /// </summary>
        public string Value { get; set; }

        /// <summary>
        /// New text template
        /// </summary>
        public string TextTemplate { get; set; }

        /// <summary>
        /// Regex expression
        /// </summary>
        public string Regex { get; set; }

        /// <summary>
        /// Default
        /// </summary>
        public bool Default { get; set; }

        /// <summary>
        /// Default value
        /// </summary>
        public string DefaultValue { get; set; }

        /// <summary>
        /// Find By
        /// </summary>
        public string FindBy { get; set; }

        /// <summary>
        /// Conditions
        /// </summary>
        public IEnumerable<IPropertyValueMappingCondition> Conditions { get; set; }
    }

    /// <summary>
    /// Property value mapping condition
    /// </summary>
    private class PropertyValueMappingCondition : IPropertyValueMappingCondition
    {
        /// <summary>
        /// Property
        /// </summary>
        public string Property { get; set; }

        /// <summary>
        /// Value
        /// </summary>
        public string Value { get; set; }
    }

    /// <summary>
    /// Attributes are matched by local name, ignoring case, and the first match wins. A missing
    /// Property, FindBy or Regex becomes empty, while a missing DefaultValue stays null. Default is
    /// false when absent. TextTemplate comes from a child element's text, and Conditions are built
    /// lazily from child Condition elements.
    /// </summary>
    private PropertyValueMapping ParsePropertyValueMapping(XElement elem)
    {
        // Integration takes the full element name, so a namespaced element gives the
        // {namespace}local form.
        return new PropertyValueMapping
        {
            Integration = elem.Name.ToString(),
            Property = elem.Attributes().FirstOrDefault(attr => attr.Name.LocalName.Equals("Property", StringComparison.OrdinalIgnoreCase))?.Value ?? string.Empty,
            Value = elem.Attributes().FirstOrDefault(attr => attr.Name.LocalName.Equals("Value", StringComparison.OrdinalIgnoreCase))?.Value ?? SetDefaultValue() ?? string.Empty,
            FindBy = elem.Attributes().FirstOrDefault(attr => attr.Name.LocalName.Equals("FindBy", StringComparison.OrdinalIgnoreCase))?.Value ?? string.Empty,
            Default = elem.Attributes().FirstOrDefault(attr => attr.Name.LocalName.Equals("Default", StringComparison.OrdinalIgnoreCase))?.Value.ToBoolean() ?? false,
            DefaultValue = elem.Attributes().FirstOrDefault(attr => attr.Name.LocalName.Equals("DefaultValue", StringComparison.OrdinalIgnoreCase))?.Value,
            Regex = elem.Attributes().FirstOrDefault(element => element.Name.LocalName.Equals("Regex", StringComparison.OrdinalIgnoreCase))?.Value ?? string.Empty,
            TextTemplate = elem.Elements().FirstOrDefault(element => element.Name.LocalName.Equals("TextTemplate", StringComparison.OrdinalIgnoreCase))?.Value ?? string.Empty,
            Conditions = elem.Elements().Where(element => element.Name.LocalName.Equals("Condition", StringComparison.OrdinalIgnoreCase))
                .Select(x => new PropertyValueMappingCondition
                {
                    Property = x.Attributes().FirstOrDefault(attr => attr.Name.LocalName.Equals("Property", StringComparison.OrdinalIgnoreCase))?.Value ?? string.Empty,
                    Value = x.Attributes().FirstOrDefault(attr => attr.Name.LocalName.Equals("Value", StringComparison.OrdinalIgnoreCase))?.Value ?? string.Empty
                })
        };
    }
}
