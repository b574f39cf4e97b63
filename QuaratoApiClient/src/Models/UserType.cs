namespace Quarato.ApiClient.Models
{
    /// <summary>
    /// Members take the implicit values Normal = 0 and Admin = 1, so reordering them changes those
    /// values.
    /// </summary>
    public enum UserType
    {
        Normal,
        Admin
    }
}
