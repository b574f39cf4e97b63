/*
 * Nested classes mirror one response shape: Data holds Cases, whose Items list Case entries, each
 * with an id, case number, description, integer update time and a Status that carries only an id.
 */
namespace ZalsaLio.ExternalSync.Ordrestyring.Api;

using System.Collections.Generic;

public class CasesResponse
{
    public DataResponse Data { get; set; }

    public class Case
    {
        public int Id { get; set; }

        public string CaseNumber { get; set; }

        public string Description { get; set; }

        public int UpdatedAt { get; set; }

        public Status Status { get; set; }
    }
    public class Status
    {
        public int Id { get; set; }
    }
    
    public class Cases
    {
        public List<Case> Items { get; set; }
    }
    
    public class DataResponse
    {
        public Cases Cases { get; set; }
    }
}
