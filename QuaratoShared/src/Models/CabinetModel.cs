/*
 * Holds the base cabinet fields that CabinetFullModel, CabinetInfoModel and CabinetModelFullV1
 * inherit.
 */
using System;

namespace Quarato.Shared.Models
{
    public class CabinetModel
    {
        public string Idcab { get; set; }

        public string Name { get; set; }

        public double AlcoholLockFrequency { get; set; }

        /// <summary>
        /// Nullable, so a cabinet can come without any update time.
        /// </summary>
        public DateTime? UpdatedAt { get; set; }
    }
}
