/*
 * Plain record pairing a cabinet id with an integer Size and a last-update time.
 */
using System;

namespace Quarato.Shared.Models
{
    public class CabinetFileModel
    {
        public string CabinetId { get; set; }

        public int Size { get; set; }

        /// <summary>
        /// Not nullable, unlike CabinetModel.UpdatedAt, so an unset value is DateTime.MinValue.
        /// </summary>
        public DateTime UpdatedAt { get; set; }
    }
}
