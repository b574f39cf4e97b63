/*
 * One fi2spsys_area entry: an area code and its scheme, the measured value with its unit, and the
 * measurement date kept as unparsed text. Fi2SpatiSystem holds a list of these.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem
{
    [XmlRoot(ElementName ="fi2spsys_area")]
    public class Fi2SpsysArea
    {
        [XmlElement(ElementName ="fi2area_code")]
        public string Fi2AreaCode { get; set; }
        [XmlElement(ElementName ="fi2area_scheme")]
        public Fi2AreaScheme Fi2AreaScheme { get; set; }
        [XmlElement(ElementName ="fi2area_value")]
        public Fi2AreaValue Fi2AreaValue {get;set;}
        [XmlElement(ElementName ="fi2area_measureddate")]
        public string Fi2AreaMeasureddate { get; set; }
    }
}
