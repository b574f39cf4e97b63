/*
 * Resolves a named property against XML rule fragments stored on object_value rows, testing them
 * against a model serialized with ToXml. FindValue returns the int_no of the first rule whose
 * conditions for one integration all hold in the model; if none holds, it returns the value of a
 * rule flagged default. GetModelValue instead reads text out of the model at a dotted path that
 * the rule names. The name-based overloads find the property in PropertyList, collect its
 * non-empty rows from ValueList as ValueMapping objects and delegate to the list-based overloads,
 * so both lists must be filled first.
 */
using ZalsaLio.Core.Types.Extensions.Object;
using ZalsaLio.Core.Types.Extensions.Object.ToXml;
using ZalsaLio.Core.Types.Extensions.String.ToBoolean;
using ZalsaLio.Core.Types.Extensions.String.RemoveSpecialWhitespaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace ZalsaLio.EntityFramework.Mapping
{
    public class CustomValueMap
    {
        public List<object_property> PropertyList { get; set; }

        /// <summary>
        /// Rebuilt from PropertyList on every read, so changes to the returned list are not kept.
        /// </summary>
        public List<int> PropertyIdList
        {
            get
            {
                return this.PropertyList.Select(x => x.id).ToList();
            }
        }

        public List<object_value> ValueList { get; set; }

        public CustomValueMap()
        {
            this.PropertyList = new List<object_property>();
            this.ValueList = new List<object_value>();
        }

        /// <summary>
        /// Names compare case-sensitively and the first match wins. An unknown name, or an id of 0,
        /// returns null before any XML is read.
        /// </summary>
        public int? FindValue<T>(string integration, string property, T model)
        {
            var propertyId = this.PropertyList.FirstOrDefault(x => x.str_name == property)?.id ?? 0;
            if (propertyId == 0) { return null; }

            List<ValueMapping> mappings = new List<ValueMapping>();
            foreach (var item in this.ValueList.Where(x => x.int_property == propertyId))
            {
                if (!string.IsNullOrEmpty(item.str_xmldata))
                {
                    mappings.Add(new ValueMapping() { XML = item.str_xmldata, Value = item.int_no });
                }
            }
            return FindValue(integration, mappings, model);
        }
        public string GetModelValue<T>(string integration, string property, T model)
        {
            var propertyId = this.PropertyList.FirstOrDefault(x => x.str_name == property)?.id ?? 0;
            if (propertyId == 0) { return null; }

            List<ValueMapping> mappings = new List<ValueMapping>();
            foreach (var item in this.ValueList.Where(x => x.int_property == propertyId))
            {
                if (!string.IsNullOrEmpty(item.str_xmldata))
                {
                    mappings.Add(new ValueMapping() { XML = item.str_xmldata });
                }
            }
            return GetModelValue(integration, mappings, model);
        }

        /// <summary>
        /// Rules are tried in list order and the first match returns at once. A default applies
        /// only when none matches, and a later default overwrites an earlier one.
        /// </summary>
        public int? FindValue<T>(string integration, List<ValueMapping> mappings, T model)
        {
            var modelDoc = model.ToXml();

            int? defaultValue = null;

            foreach (var mapping in mappings)
            {
                var mappingElements = mapping.   XMLDocument.Descendants().Where(x => x.Name.ToString().Equals("mapping", StringComparison.OrdinalIgnoreCase));
                
                foreach (var mappingElement in mappingElements)
                {
                    var conditions = mappingElement.Descendants().Where(x => x.Name.ToString().Equals(integration, StringComparison.OrdinalIgnoreCase)).ToList();
                    if (conditions.Any())
                    {
                        // One dictionary per mapping element, so all of its conditions for this
                        // integration must hold together.
                        var conditionsDic = new Dictionary<string, string>();
                        foreach (var condition in conditions)
                        {
                            var isDefault = condition.Attribute("default")?.Value ?? string.Empty;
                            if (isDefault.ToBoolean())
                            {
                                defaultValue = mapping.Value;
                            }

                            string property = condition.Attribute("property")?.Value ?? string.Empty;
                            string value = condition.Attribute("value")?.Value ?? string.Empty;

                            // A missing property or value stops collecting, yet what was gathered
                            // is still tested. An empty dictionary makes IsMappingAMatch return
                            // true, so such an element matches at once. A repeated property name
                            // keeps its first value.
                            if (string.IsNullOrEmpty(property)) { break; }
                            if (string.IsNullOrEmpty(value)) { break; }

                            if (!conditionsDic.ContainsKey(property))
                            {
                                conditionsDic.Add(property, value);
                            }
                        }

                        if (IsMappingAMatch(conditionsDic, modelDoc))
                        {
                            return mapping.Value;
                        }
                    }
                }
            }

            return defaultValue;
        }

        /// <summary>
        /// Each key splits at its last dot: "Order.Block.Type" gives ParentPath "Order.Block",
        /// Property "Type" and Paths [Order, Block, Type], while a dotless key is its own
        /// ParentPath and Property. Every condition must find a supporting element, so an empty
        /// dictionary returns true.
        /// </summary>
        private bool IsMappingAMatch(Dictionary<string, string> mapping, XDocument modelDoc)
        {
            var xmlNodesCollection = mapping.Select(pair => new
            {
                ParentPath = pair.Key.Contains(".") ? pair.Key.Substring(0, pair.Key.LastIndexOf(".")) : pair.Key,
                Paths = pair.Key.Split('.'),
                Property = pair.Key.Contains(".") ? pair.Key.Substring(pair.Key.LastIndexOf(".") + 1) : pair.Key,
                Value = pair.Value.RemoveSpecialWhitespaces().Trim()
            }).ToList();

            // Validate whether parameters must probable come from the same XML path were met
            // E.g.
            // Block["OperatingPlaceVerk"].Parameter["Verkstadstyp"] = "WS"
            //  AND
            // Block["OperatingPlaceVerk"].Parameter["Verkstadstyp"] = "WS"
            //  ALL must learn to the same block (in this case)
            foreach (var mappedPath in xmlNodesCollection)
            {
                // Candidates are elements anywhere in the model whose name equals Property and
                // whose text equals Value, both trimmed, passed through RemoveSpecialWhitespaces
                // and compared ignoring case. A null root leaves elements null, which counts as no
                // match.
                var elements = modelDoc.Root?.DescendantsAndSelf().Where(x => string.Equals(x.Name.ToString().RemoveSpecialWhitespaces().Trim(), mappedPath.Property, StringComparison.OrdinalIgnoreCase) && string.Equals(x.Value.RemoveSpecialWhitespaces().Trim(), mappedPath.Value, StringComparison.OrdinalIgnoreCase)).ToList();

                // The group includes this condition itself. A candidate survives only if its
                // parent's first child named after each grouped Property, matched exactly by name,
                // holds that Value. Conditions sharing a ParentPath must therefore be met by
                // siblings under one parent, and the root element drops out because it has no
                // parent element.
                var sameParentPathsCollection = xmlNodesCollection.Where(x => x.ParentPath == mappedPath.ParentPath);
                foreach (var sameParentPaths in sameParentPathsCollection)
                {
                    elements = elements?.Where(x => string.Equals(x.Parent?.Element(sameParentPaths.Property)?.Value.RemoveSpecialWhitespaces().Trim(), sameParentPaths.Value, StringComparison.OrdinalIgnoreCase)).ToList();
                }

                if (!(elements?.Any() ?? false))
                {
                    return false;
                }

                // The segments before the last are checked against ancestors, nearest first. For
                // [Order, Block, Type], i = 1 reads ancestor 0 and needs Block, and i = 0 reads
                // ancestor 1 and needs Order. Higher ancestors are ignored, so the path may start
                // below the model root.
                for (var i = mappedPath.Paths.Length - 2; i >= 0; i--)
                {
                    elements = elements?.Where(x => string.Equals(x.Ancestors().ElementAtOrDefault(mappedPath.Paths.Length - 2 - i)?.Name.ToString(), mappedPath.Paths[i], StringComparison.OrdinalIgnoreCase)).ToList();
                }

                if (!(elements?.Any() ?? false))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Conditions without a property attribute are skipped, as are filtered ones that lack a
        /// collection. The first other condition decides the result, because every remaining branch
        /// returns, and no other conditions or rules are tried after it. If none qualifies, the
        /// result is null.
        /// </summary>
        public string GetModelValue<T>(string integration, List<ValueMapping> mappings, T model)
        {
            var doc = model.ToXml();

            foreach (var mapping in mappings)
            {
                var mappingElements = mapping.XMLDocument.Descendants().Where(x => x.Name.ToString().Equals("mapping", StringComparison.OrdinalIgnoreCase));

                foreach (var mappingElement in mappingElements)
                {
                    var conditions = mappingElement.Descendants().Where(x => x.Name.ToString().Equals(integration, StringComparison.OrdinalIgnoreCase)).ToList();
                    if (conditions.Any())
                    {
                        foreach (var condition in conditions)
                        {
                            var conditionsDic = new Dictionary<string, string>();
                            var property = condition.Attribute("property")?.Value ?? string.Empty;

                            if (!string.IsNullOrEmpty(property))
                            {
                                // Filters are the descendants named exactly condition. As in
                                // FindValue, one without a property or value stops collecting.
                                var filters = condition.Descendants("condition");
                                foreach (var flt in filters)
                                {
                                    string fproperty = flt.Attribute("property")?.Value ?? string.Empty;
                                    string fvalue = flt.Attribute("value")?.Value ?? string.Empty;

                                    if (string.IsNullOrEmpty(fproperty)) { break; }
                                    if (string.IsNullOrEmpty(fvalue)) { break; }

                                    if (!conditionsDic.ContainsKey(fproperty))
                                    {
                                        conditionsDic.Add(fproperty, fvalue);
                                    }
                                }

                                if (conditionsDic.Any())
                                {
                                    var collectionName = condition.Attribute("collection")?.Value ?? string.Empty;

                                    if (string.IsNullOrEmpty(collectionName)) { continue; }

                                    // Nodes are tested in document order with exact,
                                    // case-sensitive text and no trimming, unlike IsMappingAMatch.
                                    // The first node meeting every filter returns its child named
                                    // by property, or null if that child is missing.
                                    var mappingNode = GetXmlNodes(doc, collectionName);
                                    foreach (var node in mappingNode)
                                    {
                                        bool match = true;
                                        foreach (var item in conditionsDic)
                                        {
                                            if (node.Element(item.Key)?.Value != item.Value)
                                            {
                                                match = false;
                                                break;
                                            }
                                        }

                                        if (match)
                                        {
                                            return node.Element(property)?.Value;
                                        }
                                    }

                                    return null;
                                }

                                // Without filters the property attribute is itself a path, and the
                                // first value found there is returned, trimmed.
                                return GetXmlNodeValues(doc, property).FirstOrDefault();
                            }
                        }
                    }
                }
            }

            return null;
        }

        private string[] GetXmlNodeValues(XDocument doc, string property)
        {
            return GetXmlNodes(doc, property).Select(x => x.Value.Trim()).ToArray();
        }
        /// <summary>
        /// Walks direct children one dotted segment at a time from below the root element, so the
        /// root's own name is not part of the path. For example, "Lines.Line" returns every Line
        /// under every Lines child of the root, with names matched exactly.
        /// </summary>
        private XElement[] GetXmlNodes(XDocument doc, string property)
        {
            var path = property.Split('.');

            IEnumerable<XElement> xel = doc.Root.Elements(path[0]);
            if (path.Length == 1)
            {
                return xel.ToArray();
            }
            for (var i = 1; i < path.Length; i++)
            {
                xel = xel.Elements(path[i]);
            }
            return xel.ToArray();
        }

        /// <summary>
        /// Value is the code FindValue returns on a match. It stays null for rules built by
        /// GetModelValue.
        /// </summary>
        public class ValueMapping
        {
            private string xml;
            public string XML
            {
                get { return this.xml; }
                set { this.xml = value; }
            }

            public XDocument XMLDocument
            {
                // The wrapper lets a fragment with several top-level elements parse, and a null
                // fragment gives an empty root. Each read parses the text anew, so malformed text
                // throws at every access and edits to the returned document are lost.
                get { return XDocument.Parse("<root>" + this.xml + "</root>"); }
            }

            private int? m_value;
            public int? Value
            {
                get { return this.m_value; }
                set { this.m_value = value; }
            }
        }
    }

}
