/*
 * Holds one external sync's settings as plain settable properties with no checks, so any value,
 * null included, is kept as set. The one computed member, Resync, reads Status each time it is
 * asked, so it always agrees with the current Status.
 */
using System;

namespace ZalsaLio.Core.Types.__ExternalSync
{
	/// <summary>
	/// Settings of one external sync. Parameter1 to Parameter4 are virtual and can be overridden by
	/// derived types; the other parameters cannot.
	/// </summary>
	public class ExternalSyncConfig
	{
		/// <summary>
		/// Id is the only non-nullable number here. An unset config has Id 0, while every other
		/// number and date stays null until set.
		/// </summary>
		public int Id { get; set; }
		public int? Company { get; set; }
		public int? ResourceType { get; set; }
		/// <summary>
		/// Null or any value other than 2 leaves Resync false. Enums.ExternalSyncStatus also gives
		/// ManualSync and ReportedToNext the value 2, so storing either one makes Resync true.
		/// </summary>
		public int? Status { get; set; }
		public int? Activity { get; set; }
		public DateTime? Sync { get; set; }
		public string SyncKey { get; set; }
		public int? Group { get; set; }
		public string Name { get; set; }
		public virtual string Parameter1 { get; set; }
		public virtual string Parameter2 { get; set; }
		public virtual string Parameter3 { get; set; }
		public virtual string Parameter4 { get; set; }
		public string Parameter5 { get; set; }
		public string Parameter6 { get; set; }
		public string Parameter7 { get; set; }
		public string Parameter8 { get; set; }
		public string Parameter9 { get; set; }
		public string Parameter10 { get; set; }
		public string Parameter11 { get; set; }
		public string Parameter12 { get; set; }
		public string Parameter13 { get; set; }
		public string Parameter14 { get; set; }
		public string Parameter15 { get; set; }
		public string Parameter16 { get; set; }
		public string Parameter17 { get; set; }
		public string Parameter18 { get; set; }
		public string Parameter19 { get; set; }
		public string Parameter20 { get; set; }
		public int? Priority { get; set; }
		public DateTime? Created { get; set; }
		public DateTime? Modified { get; set; }
		public DateTime? LastRun { get; set; }
		public int? Interval { get; set; }
		/// <summary>
		/// These four are kept as text and are not parsed here.
		/// </summary>
		public string StartAfter { get; set; }
		public string StartBefore { get; set; }
		public string ResyncAfter { get; set; }
		public string ResyncBefore { get; set; }
		public int? ResyncInterval { get; set; }
		public DateTime? LastResync { get; set; }
		public DateTime? LastRunCompleted { get; set; }
		/// <summary>
		/// These two are set independently, and nothing here keeps ProcessedUnits at or below
		/// TotalUnits.
		/// </summary>
		public int? TotalUnits { get; set; }
		public int? ProcessedUnits { get; set; }
		public int? Weekdays { get; set; }
		public string Metadata { get; set; }
		public string SyncError { get; set; }
		public string TrashCustomerNo { get; set; }
		public int? AutoResync { get; set; }

		/// <summary>
		/// Resync has no storage of its own. It is true only while Status equals 2, so changing
		/// Status changes it.
		/// </summary>
		public bool Resync => Status == (int)Enums.ExternalSyncStatus.Resync;

		public int? Api { get; set; }
	}
}
