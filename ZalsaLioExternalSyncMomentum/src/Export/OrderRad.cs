/*
 * Defines the XML shape of an order row for XmlSerializer. A row holds a number, a status code, an
 * optional completion date and a Forbrukning child with date, article type, quantity and remark.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Momentum.Export
{
	[XmlRoot("OrderRad")]
	public class OrderRad
	{
		[XmlElement("OrderRadNr")]
		public int OrderRadNr { get; set; }

		[XmlElement("OrderstatusKod")]
		public string OrderstatusKod { get; set; }

		[XmlElement("UtfortDatum")]
		public DateTime? UtfortDatum { get; set; }

		/// <summary>
		/// XmlSerializer reads this Specified flag, so a null UtfortDatum leaves the element out of
		/// the output.
		/// </summary>
		[XmlIgnore] public bool UtfortDatumSpecified => UtfortDatum != null;

		[XmlElement("Forbrukning")]
		public Forbrukning Forbrukning { get; set; }
	}

	[XmlRoot("Forbrukning")]
	public class Forbrukning
	{
		[XmlElement("Datum")]
		public DateTime Datum { get; set; }

		[XmlElement("ArtikelTyp")]
		public string ArtikelTyp { get; set; }

		[XmlElement("Antal")]
		public int Antal { get; set; }

		[XmlElement("Anmarkning")]
		public string Anmarkning { get; set; }
	}
}
