/*
 * Holds the user fields that UserFullModel and UserModelFullV1 extend.
 */
using Quarato.Shared.Enums;

namespace Quarato.Shared.Models
{
    public class UserModel
    {
        public int UserNo { get; set; }

        public string Name { get; set; }

        public string Tag { get; set; }

        /// <summary>
        /// An unset value is 0, which is UserType.User.
        /// </summary>
        public UserType UserType { get; set; }

        public double AlcoholLockFrequency { get; set; }
    }
}
