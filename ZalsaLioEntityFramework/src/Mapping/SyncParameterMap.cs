/*
 * Turns a multi-line "name=source" parameter text into a name-to-value dictionary. A source may be
 * a quoted literal, a key in MappingOverrides, or "Type.Property" read by reflection from the
 * first object in MappingObjectList whose class name matches. The static overloads build an
 * instance and drop null objects first.
 */
using ZalsaLio.EntityFramework;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ZalsaLio.EntityFramework.Mapping {
    public class SyncParameterMap {
        public string ParameterString { get; set; }
        public List<Object> MappingObjectList { get; set; }
        public Dictionary<string,string> MappingOverrides { get; set; }

        public SyncParameterMap() {
            MappingObjectList = new List<Object>();
        }

        /// <summary>
        /// ParameterString must be set before calling. Lines without "=" are ignored, and only the
        /// text between the first and second "=" is used as the source.
        /// </summary>
        public Dictionary<String, String> GetMappedData() {
            var returnValue = new Dictionary<String, String>();
            // Environment.NewLine is used as the split pattern, so on Windows lines separated by a
            // bare "\n" stay joined as one line.
            var splitLines = Regex.Split(this.ParameterString, Environment.NewLine);
            foreach(var line in splitLines) {
                if(line.Contains("=")) {
                    var lineSplit = line.Split('=');
                    var paramName = lineSplit[0];
                    var paramMap = lineSplit[1];

                    // A quoted source is stored without its quotes; for example name="abc" maps
                    // name to abc.
                    if(paramMap.StartsWith("\"") && paramMap.EndsWith("\"")) {
                        returnValue.Add(paramName, paramMap.Substring(1, paramMap.Length - 2));
                    }

                    // Dictionary.Add throws on a repeated name. This happens when the same name
                    // appears on two lines, or when one line matches both the quoted case and one
                    // of the branches below.
                    if(this.MappingOverrides != null && this.MappingOverrides.ContainsKey(paramMap)) {
                        returnValue.Add(paramName, this.MappingOverrides[paramMap]);
                    }
                    else if(paramMap.Contains(".")) {
                        var mapSplit = paramMap.Split('.');
                        var mapObjectTypeName = mapSplit[0];
                        var mapObjectPropertyName = mapSplit[1];

                        var subMapObject = this.MappingObjectList.FirstOrDefault(x => x != null ? x.GetType().Name.ToLower() == mapObjectTypeName.ToLower() : false);
                        if(subMapObject != null) {
                            var subMapPropertyInfo = subMapObject.GetType().GetProperty(mapObjectPropertyName, System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.IgnoreCase);
                            if(subMapPropertyInfo != null) {
                                var subMapPropertyValue = subMapPropertyInfo.GetValue(subMapObject);
                                if(subMapPropertyValue != null) {
                                    returnValue.Add(paramName, subMapPropertyValue.ToString());
                                }
                            }
                        }
                    }
                }
            }

            return returnValue;
        }



        /// <summary>
        /// Overrides are matched against the raw source text of each line, before any dotted
        /// lookup.
        /// </summary>
        public static Dictionary<string, string> GetMappedData(string parameterString, Dictionary<string, string> mappingOverrides = null, params object[] mappingObjectList) {
            var map = new SyncParameterMap();
            map.ParameterString = parameterString;
            map.MappingOverrides = mappingOverrides;

            foreach(var obj in mappingObjectList) {
                if(obj != null) {
                    map.MappingObjectList.Add(obj);
                }
            }

            return map.GetMappedData();
        }

        /// <summary>
        /// Same as the overload above with no overrides, so only quoted and dotted sources resolve.
        /// </summary>
        public static Dictionary<string, string> GetMappedData(string parameterString, params object[] mappingObjectList) {
            var map = new SyncParameterMap();
            map.ParameterString = parameterString;
            map.MappingOverrides = null;

            foreach(var obj in mappingObjectList) {
                if(obj != null) {
                    map.MappingObjectList.Add(obj);
                }
            }

            return map.GetMappedData();
        }
    }
}
