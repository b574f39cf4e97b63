/*
 * Supplies the maintenance's current time as local DateTime.Now.
 */
using System;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance
{
    public class MaintenanceClock : IMaintenanceClock
    {
        public DateTime Now => DateTime.Now;
    }
}
