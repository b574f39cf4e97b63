using System.Text.Json.Serialization;
 
namespace DrivingLogService.Evdatix.Models
{
    /// <summary>
    /// Has no members. EvdatixQuery.Waypointlist is a sequence of CoordinateWithOffset, not of this
    /// type.
    /// </summary>
    public class Waypointlist
    {
 
    }
}
