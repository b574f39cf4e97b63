/*
 * Names the receiver kinds of a logged e-mail by their stored integer values.
 */
namespace Melroro.Tools.Email.Enums
{
    /// <summary>email_log_receiver.int_receiver_type (0 = to, 1 = cc, 2 = bcc).</summary>
    public enum email_log_receiver_types
    {
        Regular = 0,
        Cc = 1,
        Bcc = 2,
    }
}
