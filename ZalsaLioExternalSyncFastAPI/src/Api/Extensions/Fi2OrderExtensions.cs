/*
 * Extension methods read and write an order's local status class and its Comment and Description
 * texts, and render chosen parts of the order as an fi2order XML fragment. The text getters and
 * setters both go through FindOrCreateFi2OrderDescr. Ongoing, Complete and Canceled go through
 * FindOrCreateFi2OrderClass under the local status scheme id. SerializeToXml looks each piece up
 * on its own and writes an element for each one it finds, inside a root element that carries the
 * order id and namespace.
 */
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order;
using System.Linq;
using System.Security;
using System.Text;
using System.Xml.Linq;


namespace ZalsaLio.ExternalSync.FastAPI.Api.Extensions;

public static class Fi2OrderExtensions
{
	/// <summary>
	/// Returns null both when no class uses the local status scheme and when that class has no
	/// code. Unlike the text getters, it never adds an entry.
	/// </summary>
	public static string? GetLocalOrderStatus ( this Fi2Order order )
	{
		var fi2OrderClass = order.Fi2OrderClass
			.FirstOrDefault(x => x.Fi2ClassScheme.Fi2SchemeId == "Class_Fi2OrderLocalStatus_01");

		return fi2OrderClass?.Fi2ClassCode;
	}

	/// <summary>
	/// Reading adds an empty Comment entry when none exists, so a later SerializeToXml writes an
	/// empty Comment element.
	/// </summary>
	public static string? GetComment ( this Fi2Order order )
	{
		Fi2OrderDescr commentDescr = order.FindOrCreateFi2OrderDescr("Comment");

		return commentDescr.Text;
	}

	/// <summary>
	/// As with Comment, a missing Description entry is created just by reading it.
	/// </summary>
	public static string? GetDescription( this Fi2Order order )
	{
		Fi2OrderDescr descriptionDescr = order.FindOrCreateFi2OrderDescr("Description");

		return descriptionDescr.Text;
	}

	public static void SetComment ( this Fi2Order order, string comment )
	{
		Fi2OrderDescr commentDescr = order.FindOrCreateFi2OrderDescr("Comment");

		commentDescr.Text = comment;
	}

	public static void SetDescription( this Fi2Order order, string description )
	{
		Fi2OrderDescr descriptionDescr = order.FindOrCreateFi2OrderDescr("Description");

		descriptionDescr.Text = description;
	}

	/// <summary>
	/// The first entry with a matching usage wins, and any duplicates after it are left alone. A
	/// missing entry is appended with no text and no language.
	/// </summary>
	static Fi2OrderDescr FindOrCreateFi2OrderDescr( this Fi2Order order, string usage )
	{
		Fi2OrderDescr? fi2OrderDescr = order.Fi2OrderDescr.FirstOrDefault(x => x.Usage == usage);
		if( fi2OrderDescr != null )
		{
			return fi2OrderDescr;
		}

		fi2OrderDescr = new()
		{
			Usage = usage
		};

		order.Fi2OrderDescr.Add(fi2OrderDescr);

		return fi2OrderDescr;
	}

	public static void Ongoing ( this Fi2Order order )
	{
		Fi2OrderClass fi2OrderClass = order.FindOrCreateFi2OrderClass("Class_Fi2OrderLocalStatus_01");

		fi2OrderClass.Fi2ClassCode = "Påbörjad";
	}

	public static void Complete ( this Fi2Order order )
	{
		Fi2OrderClass fi2OrderClass = order.FindOrCreateFi2OrderClass("Class_Fi2OrderLocalStatus_01");

		fi2OrderClass.Fi2ClassCode = "Avslutad";
	}

	public static void Canceled ( this Fi2Order order )
	{
		Fi2OrderClass fi2OrderClass = order.FindOrCreateFi2OrderClass("Class_Fi2OrderLocalStatus_01");

		fi2OrderClass.Fi2ClassCode = "Annullerad";
	}

	/// <summary>
	/// Matches on the scheme id only. A newly created entry's scheme has no name or url, so
	/// SerializeToXml writes both as empty elements.
	/// </summary>
	static Fi2OrderClass FindOrCreateFi2OrderClass( this Fi2Order order, string schemeId )
	{
		Fi2OrderClass? fi2OrderClass = order.Fi2OrderClass.FirstOrDefault(x => x.Fi2ClassScheme.Fi2SchemeId == schemeId );
		if( fi2OrderClass != null )
		{
			return fi2OrderClass;
		}

		fi2OrderClass = new()
		{
			Fi2ClassScheme = new()
			{
				Fi2SchemeId = schemeId
			}
		};

		order.Fi2OrderClass.Add(fi2OrderClass);

		return fi2OrderClass;
	}

	/// <summary>
	/// Only the first match of each lookup is written, in a fixed order: terms class, local status,
	/// Comment, Description, then the fi2space parent.
	/// </summary>
	public static string SerializeToXml( this Fi2Order order )
	{
		var statusClass = order.Fi2OrderClass
			.FirstOrDefault(x => x.Fi2ClassScheme.Fi2SchemeId == "Class_Fi2OrderTermsClass_01");

		var localStatusClass = order.Fi2OrderClass
			.FirstOrDefault(x => x.Fi2ClassScheme.Fi2SchemeId == "Class_Fi2OrderLocalStatus_01");

		var commentDescr = order.Fi2OrderDescr
			.FirstOrDefault( x => x.Usage == "Comment" );

		var descriptionDescr = order.Fi2OrderDescr
			.FirstOrDefault( x => x.Usage == "Description" );

		var parentObject = order.Fi2OrderParentobject
			.FirstOrDefault( x => x.Fi2Item == "fi2space" );

		var localOrderStatus = order.GetLocalOrderStatus();


		StringBuilder sb = new StringBuilder();

		if( statusClass != null )
		{
			// Class codes and scheme fields are inserted as they are, so they must already be
			// valid XML text; only the description texts below are escaped.
			sb.AppendLine
			(
				$"<fi2order_class>\r\n\t\t\t\t\t<fi2class_code>{statusClass.Fi2ClassCode}</fi2class_code>\r\n\t\t\t\t\t<fi2class_scheme>\r\n\t\t\t\t\t\t<fi2scheme_id>{statusClass.Fi2ClassScheme.Fi2SchemeId}</fi2scheme_id>\r\n\t\t\t\t\t\t<fi2scheme_name>{statusClass.Fi2ClassScheme.Fi2SchemeName}</fi2scheme_name>\r\n\t\t\t\t\t\t<fi2scheme_url>{statusClass.Fi2ClassScheme.Fi2SchemeUrl}</fi2scheme_url>\r\n\t\t\t\t\t</fi2class_scheme>\r\n\t\t\t\t</fi2order_class>"
			);
		}

		// A non-empty status means the same lookup found localStatusClass, so it is not null here.
		if( string.IsNullOrEmpty( localOrderStatus ) == false )
		{
			sb.AppendLine
			(
				$"<fi2order_class>\r\n\t\t\t\t\t<fi2class_code>{localOrderStatus}</fi2class_code>\r\n\t\t\t\t\t<fi2class_scheme>\r\n\t\t\t\t\t\t<fi2scheme_id>{localStatusClass.Fi2ClassScheme.Fi2SchemeId}</fi2scheme_id>\r\n\t\t\t\t\t\t<fi2scheme_name>{localStatusClass.Fi2ClassScheme.Fi2SchemeName}</fi2scheme_name>\r\n\t\t\t\t\t\t<fi2scheme_url>{localStatusClass.Fi2ClassScheme.Fi2SchemeUrl}</fi2scheme_url>\r\n\t\t\t\t\t</fi2class_scheme>\r\n\t\t\t\t</fi2order_class>"
			);
		}

		if( commentDescr != null )
		{
			// SecurityElement.Escape turns &, <, >, quotes and apostrophes into entities; for
			// example "a<b" becomes "a&lt;b".
			sb.AppendLine
			(
				$"""<fi2order_descr lang="sv" usage="Comment">{SecurityElement.Escape(commentDescr.Text)}</fi2order_descr>"""
			);
		}

		if( descriptionDescr != null )
		{
			sb.AppendLine
			(
				$"""<fi2order_descr lang="sv" usage="Description">{SecurityElement.Escape(descriptionDescr.Text)}</fi2order_descr>	"""
			);
		}

		if( parentObject != null )
		{
			sb.AppendLine
			(
				$"<fi2order_parentobject fi2item=\"fi2space\">\r\n\t\t\t        <fi2parent_ids>\r\n\t\t\t            <fi2_id>{parentObject.Fi2ParentIds.Fi2Id}</fi2_id>\r\n\t\t\t        </fi2parent_ids>\r\n\t\t\t    </fi2order_parentobject>"
			);
		}

		// Each fragment ends with a line break from AppendLine. When nothing is found, the root
		// holds only whitespace.
		return
		$"<fi2order id=\"{order.Id}\" xmlns=\"http://www.fi2.se/schemas/1.31\">\r\n\t\t\t\t{sb}\r\n\t\t\t</fi2order>";
	}
}
