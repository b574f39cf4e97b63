/*
 * Gives a user's role. User is 0 and Admin is 1, so an unset UserType means User.
 */
namespace Quarato.Shared.Enums
{
    public enum UserType
    {
        User,
        Admin
    }
}
