/*
 * Success result for an imported note; Id reads the note's id on each access, so it shows the key
 * set by saving.
 */
using ZalsaLio.Core.Infrastructure.Edi;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Edi
{
    public class SuccessfulImportEdiDtoResult : IImportEdiDtoResult
    {
        private readonly edinote _edi;
        public int? Id => this._edi.id;

        public bool Success => true;

        public SuccessfulImportEdiDtoResult(edinote edi)
        {
            this._edi = edi;
        }
    }
}
