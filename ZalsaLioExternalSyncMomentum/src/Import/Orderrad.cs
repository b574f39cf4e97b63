/*
 * Describes one order row inside a Momentum fault report, filled by XmlSerializer as part of
 * Felanmalan; the XmlRoot name applies only when a row is deserialized on its own. Most values are
 * kept as strings, so only NyckelHanteringsId, OnskatStart and KlartSenast can make a file fail to
 * parse. ImportModel reads a few fields. The first row's place and start values fill workorder
 * fields, and every row's room, unit, action, detail and note texts build the description.
 */
using System;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.Momentum.Import
{
    [XmlRoot(ElementName = "Orderrad")]
    public class Orderrad
    {
        /// <summary>
        /// Joined with commas after the order number in ImportModel.ExternalReference and parsed
        /// back as integers on export, so a non-numeric value makes export throw.
        /// </summary>
        [XmlElement(ElementName = "OrderRadNr")]
        public string OrderRadNr { get; set; }
        [XmlElement(ElementName = "Fomrade")]
        public string Fomrade { get; set; }
        [XmlElement(ElementName = "Omrade")]
        public string Omrade { get; set; }
        /// <summary>
        /// The first row's value becomes the workorder project field. Adress, PostNr and PostAdress
        /// of the first row likewise fill the site, postcode and city.
        /// </summary>
        [XmlElement(ElementName = "Fastighet")]
        public string Fastighet { get; set; }
        [XmlElement(ElementName = "Byggnad")]
        public string Byggnad { get; set; }
        [XmlElement(ElementName = "Trapphus")]
        public string Trapphus { get; set; }
        [XmlElement(ElementName = "ProduktNr")]
        public string ProduktNr { get; set; }
        [XmlElement(ElementName = "HusvardId")]
        public string HusvardId { get; set; }
        [XmlElement(ElementName = "Husvard")]
        public string Husvard { get; set; }
        [XmlElement(ElementName = "Adress")]
        public string Adress { get; set; }
        [XmlElement(ElementName = "PostNr")]
        public string PostNr { get; set; }
        [XmlElement(ElementName = "PostAdress")]
        public string PostAdress { get; set; }
        [XmlElement(ElementName = "Vaning")]
        public string Vaning { get; set; }
        [XmlElement(ElementName = "ObjektId")]
        public string ObjektId { get; set; }
        [XmlElement(ElementName = "UtrymmeKod")]
        public string UtrymmeKod { get; set; }
        /// <summary>
        /// Rows are grouped under this text in the description; a null value gives a blank heading
        /// line.
        /// </summary>
        [XmlElement(ElementName = "UtrymmeText")]
        public string UtrymmeText { get; set; }
        [XmlElement(ElementName = "EnhetKod")]
        public string EnhetKod { get; set; }
        /// <summary>
        /// Followed by a colon and placed first on the row's description line.
        /// </summary>
        [XmlElement(ElementName = "EnhetText")]
        public string EnhetText { get; set; }
        [XmlElement(ElementName = "RepKod")]
        public string RepKod { get; set; }
        [XmlElement(ElementName = "RepText")]
        public string RepText { get; set; }
        [XmlElement(ElementName = "DetaljKod")]
        public string DetaljKod { get; set; }
        /// <summary>
        /// Detail text and Notering go in parentheses, separated by a comma, at the end of the
        /// row's line.
        /// </summary>
        [XmlElement(ElementName = "DetaljText")]
        public string DetaljText { get; set; }
        [XmlElement(ElementName = "ArtikelKod")]
        public string ArtikelKod { get; set; }
        [XmlElement(ElementName = "ArtikelText")]
        public string ArtikelText { get; set; }
        [XmlElement(ElementName = "FelbeskrivningsKod")]
        public string FelbeskrivningsKod { get; set; }
        [XmlElement(ElementName = "FelbeskrivningsText")]
        public string FelbeskrivningsText { get; set; }
        [XmlElement(ElementName = "AtgardsKod")]
        public string AtgardsKod { get; set; }
        [XmlElement(ElementName = "AtgardsText")]
        public string AtgardsText { get; set; }
        [XmlElement(ElementName = "Notering")]
        public string Notering { get; set; }
        [XmlElement(ElementName = "OrderprioritetsKod")]
        public string OrderprioritetsKod { get; set; }
        [XmlElement(ElementName = "OrderprioritetsText")]
        public string OrderprioritetsText { get; set; }
        /// <summary>
        /// ShouldImport accepts the report only if some row has PÅG or REPBYT here.
        /// </summary>
        [XmlElement(ElementName = "OrderstatusKod")]
        public string OrderstatusKod { get; set; }
        [XmlElement(ElementName = "OrderstatusText")]
        public string OrderstatusText { get; set; }
        /// <summary>
        /// An int element: text that is not an integer, including an empty element, makes
        /// deserialization throw, and ImportWorkorder then moves the file to the error folder.
        /// </summary>
        [XmlElement(ElementName = "NyckelHanteringsId")]
        public int NyckelHanteringsId { get; set; }
        [XmlElement(ElementName = "NyckelHanteringsText")]
        public string NyckelHanteringsText { get; set; }
        [XmlElement(ElementName = "NyckelNotering")]
        public string NyckelNotering { get; set; }
        [XmlElement(ElementName = "GarantiDatum")]
        public string GarantiDatum { get; set; }
        [XmlElement(ElementName = "SerieNr")]
        public string SerieNr { get; set; }
        /// <summary>
        /// Nullable, so a missing element leaves null. The first row's value becomes the workorder
        /// start time, and text that is present must be an XML dateTime or parsing fails.
        /// </summary>
        [XmlElement(ElementName = "OnskatStart")]
        public DateTime? OnskatStart { get; set; }
        [XmlElement(ElementName = "KlartSenast")]
        public DateTime? KlartSenast { get; set; }
        [XmlElement(ElementName = "RepId")]
        public string RepId { get; set; }
        [XmlElement(ElementName = "RepNamn")]
        public string RepNamn { get; set; }
        [XmlElement(ElementName = "Felanmalan")]
        public string Felanmalan { get; set; }
        [XmlElement(ElementName = "Inflyttning")]
        public string Inflyttning { get; set; }
        [XmlElement(ElementName = "Avflyttning")]
        public string Avflyttning { get; set; }
        [XmlElement(ElementName = "Produkttyp")]
        public string Produkttyp { get; set; }
        [XmlElement(ElementName = "Produktgrupp")]
        public string Produktgrupp { get; set; }
        [XmlElement(ElementName = "ByggnadKonto")]
        public string ByggnadKonto { get; set; }
        [XmlElement(ElementName = "InstallationsDat")]
        public string InstallationsDat { get; set; }
        [XmlElement(ElementName = "KontoDel1")]
        public string KontoDel1 { get; set; }
        [XmlElement(ElementName = "KontoDel2")]
        public string KontoDel2 { get; set; }
        [XmlElement(ElementName = "KontoDel3")]
        public string KontoDel3 { get; set; }
        [XmlElement(ElementName = "KontoDel4")]
        public string KontoDel4 { get; set; }
        [XmlElement(ElementName = "FOmradeNr")]
        public string FOmradeNr { get; set; }
    }
}
