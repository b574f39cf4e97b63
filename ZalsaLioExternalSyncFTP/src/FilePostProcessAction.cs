/*
 * Actions on a transferred file; export settings never map to None.
 */
namespace ZalsaLio.ExternalSync.FTP
{
    public enum FilePostProcessAction
    {
        None,
        Move,
        Delete
    }
}
