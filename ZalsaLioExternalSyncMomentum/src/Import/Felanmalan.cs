/*
 * Maps one Momentum fault report XML file onto an object through XmlSerializer, and
 * ImportWorkorder fills one for each file in the import folder. Every header value stays a string,
 * so dates and numbers here are never parsed and cannot fail deserialization; only the nested
 * Orderrad rows carry typed fields. ShouldImport reads OrderNr and the rows. ImportModel reads the
 * contact fields, Anmarkning and the rows to fill a workorder.
 */
using System.Xml.Serialization;
using System.Xml;

namespace ZalsaLio.ExternalSync.Momentum.Import
{
    [XmlRoot(ElementName = "Felanmalan")]
    public class Felanmalan
    {
        /// <summary>
        /// When empty or missing, ShouldImport rejects the file. Otherwise it becomes the part
        /// before the colon in ImportModel.ExternalReference.
        /// </summary>
        [XmlElement(ElementName = "OrderNr")]
        public string OrderNr { get; set; }
        [XmlElement(ElementName = "KundNr")]
        public string KundNr { get; set; }
        [XmlElement(ElementName = "Hyresgast")]
        public string Hyresgast { get; set; }
        [XmlElement(ElementName = "Attention")]
        public string Attention { get; set; }
        [XmlElement(ElementName = "Adress")]
        public string Adress { get; set; }
        [XmlElement(ElementName = "PostNr")]
        public string PostNr { get; set; }
        [XmlElement(ElementName = "PostAdress")]
        public string PostAdress { get; set; }
        [XmlElement(ElementName = "TelefonHem")]
        public string TelefonHem { get; set; }
        [XmlElement(ElementName = "TelefonArbete")]
        public string TelefonArbete { get; set; }
        [XmlElement(ElementName = "TelefonMobil")]
        public string TelefonMobil { get; set; }
        [XmlElement(ElementName = "Bestallare")]
        public string Bestallare { get; set; }
        [XmlElement(ElementName = "KontaktPerson")]
        public string KontaktPerson { get; set; }
        [XmlElement(ElementName = "KontaktTelefon")]
        public string KontaktTelefon { get; set; }
        [XmlElement(ElementName = "Konto")]
        public string Konto { get; set; }
        [XmlElement(ElementName = "MottagetAv")]
        public string MottagetAv { get; set; }
        [XmlElement(ElementName = "MottagetKanal")]
        public string MottagetKanal { get; set; }
        [XmlElement(ElementName = "InfoLapp")]
        public string InfoLapp { get; set; }
        [XmlElement(ElementName = "Husdjur")]
        public string Husdjur { get; set; }
        [XmlElement(ElementName = "Avslutat")]
        public string Avslutat { get; set; }
        [XmlElement(ElementName = "Uttagen")]
        public string Uttagen { get; set; }
        [XmlElement(ElementName = "ProjektNr")]
        public string ProjektNr { get; set; }
        /// <summary>
        /// When not empty, becomes the first paragraph of the workorder description.
        /// </summary>
        [XmlElement(ElementName = "Anmarkning")]
        public string Anmarkning { get; set; }
        [XmlElement(ElementName = "Prioritet")]
        public string Prioritet { get; set; }
        [XmlElement(ElementName = "Skapad")]
        public string Skapad { get; set; }
        [XmlElement(ElementName = "Uppdaterad")]
        public string Uppdaterad { get; set; }
        /// <summary>
        /// XmlElement on an array means each Orderrad element sits directly under Felanmalan with
        /// no wrapper element. Their document order sets the row order in the reference and the
        /// description.
        /// </summary>
        [XmlElement(ElementName = "Orderrad")]
        public Orderrad[] Orderrad { get; set; }

    }
}
