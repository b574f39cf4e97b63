/*
 * Comment categories numbered consecutively from 0 to 11, with Supplierinvoice as the default zero
 * value.
 */
namespace ZalsaLio.Core.Types.Enums
{
    public enum CommentType
    {
        Supplierinvoice = 0,
        Timereport = 1,
        Salaryreport = 2,
        Preinvoice = 3,
        Keycard = 4,
        Vehicle = 5,
        GPSUnit = 6,
        Contract = 7,
        Workorder = 8,
        Project = 9,
        CrmEvent = 10,
        CrmEventExternal = 11,
    }
}
