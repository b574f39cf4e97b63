/*
 * Reply to TelvaVio edit calls, where ErrorCode "0" means success; Newtonsoft matches these names
 * case-insensitively.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi 
{
    public class TelvaVioExportResponse
    {
        public string ErrorCode { get; set; }
        
        public string Message { get; set; }
        
        public ResponseData Data { get; set; }
    }
}
