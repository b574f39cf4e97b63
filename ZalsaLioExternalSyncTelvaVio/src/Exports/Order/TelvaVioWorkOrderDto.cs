/*
 * Holds one work order's sync state for export and decides from Status and UEStatus whether a
 * status update is due. Status is an int that is compared against values of the ExternalSyncStatus
 * enum cast to int, so a null Status matches none of them.
 */
using System;

namespace ZalsaLio.ExternalSync.TelvaVio.Exports.Order
{
	public class TelvaVioWorkOrderDto : ITelvaVioWorkOrderDto
	{
		public string WorkorderId { get; set; }
		public int ExternalReference { get; set; }
		public string ExternalSystem { get; set; }
		public int? Status { get; set; }
		public DateTime? Modified { get; set; }
		public bool UEStatus { get; set; }
		public int? Company { get; set; }
		/// <summary>
		/// Returns true when Status is cancelled, completed, failed or ready, or whenever UEStatus
		/// is set. For example, a null Status with UEStatus true still returns true.
		/// </summary>
		public bool ShouldUpdateStatus()
		{
			return Status == (int)Core.Types.StatusMapping.ExternalSyncStatus.CANCELLED ||
				Status == (int)Core.Types.StatusMapping.ExternalSyncStatus.COMPLETED ||
				Status == (int)Core.Types.StatusMapping.ExternalSyncStatus.FAILED ||
				Status == (int)Core.Types.StatusMapping.ExternalSyncStatus.READY ||
				UEStatus;
		}

		/// <summary>
		/// Checks the same four statuses as ShouldUpdateStatus but ignores UEStatus, so a null or
		/// any other Status gives false.
		/// </summary>
		public bool ShouldUpdateRearrangementStatus()
		{
			return Status == (int)Core.Types.StatusMapping.ExternalSyncStatus.CANCELLED ||
				Status == (int)Core.Types.StatusMapping.ExternalSyncStatus.FAILED ||
				Status == (int)Core.Types.StatusMapping.ExternalSyncStatus.COMPLETED ||
				Status == (int)Core.Types.StatusMapping.ExternalSyncStatus.READY;
		}

		/// <summary>
		/// Checks the same four statuses as ShouldUpdateRearrangementStatus. The methods are
		/// separate, so adding a status to one leaves the other unchanged.
		/// </summary>
		public bool ShouldUpdatePickUpFurnitureStatus()
		{
			return Status == (int)Core.Types.StatusMapping.ExternalSyncStatus.CANCELLED ||
				Status == (int)Core.Types.StatusMapping.ExternalSyncStatus.FAILED ||
				Status == (int)Core.Types.StatusMapping.ExternalSyncStatus.COMPLETED ||
				Status == (int)Core.Types.StatusMapping.ExternalSyncStatus.READY;
		}
	}
}
