/*
 * Plain result pairing a project id with its CustomText1 value.
 */
namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public class ProjectDtoResult
    {
        public int Id { get; set; }
        public string CustomText1 { get; set; }
    }
}
