/*
 * Holds access groups read from the database and the users assigned to each; GetGroups builds each
 * group from one reader row and then attaches its Users.
 */
using System.Collections.Generic;
using System.Data.Common;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Repository.Models
{
    public class MelroroGroupModel
    {
        /// <summary>
        /// Reads columns by their query aliases; Name may be NULL, but ExternalReference must not
        /// be.
        /// </summary>
        public static MelroroGroupModel FromDbReader(DbDataReader reader)
            => new MelroroGroupModel
            {
                Id = reader.GetInt32("Id"),
                Name = reader.GetNullableString("Name"),
                ExternalReference = reader.GetString("ExternalReference")
            };

        public int Id { get; set; }

        public string Name { get; set; }

        public string ExternalReference { get; set; }

        public List<MelroroGroupUserModel> Users { get; set; }
    }

    public class MelroroGroupUserModel
    {
        public int Id { get; set; }

        public string Name { get; set; }

        public string ExternalId { get; set; }
    }
}
