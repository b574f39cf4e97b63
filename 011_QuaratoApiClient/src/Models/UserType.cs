namespace Quarato.ApiClient.Models
{
    /// <summary>
    /// Members take the implicit values User = 0 and Admin = 1, so reordering them changes those
    /// values.
    /// </summary>
    public enum UserType
    {
        User,
        Admin
    }
}
