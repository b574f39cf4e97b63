/*
 * Records how one externally synced object of a given type maps to a written-back id, a numeric
 * read-back id and an optional Guid.
 */
using System;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Types.__ExternalSync
{
	public class ExternalSyncReadBack
	{
		public int ExternalSyncId { get; set; }
		public ExternalSyncObjectType ObjectType { get; set; }
		public string WriteBackId { get; set; }
		public int? ReadBackId { get; set; }
		public Guid? GuidId { get; set; }
		public DateTime? Created { get; set; }
	}
}
