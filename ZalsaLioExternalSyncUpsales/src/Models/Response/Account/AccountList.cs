/*
 * Account list response envelope: the accounts, an error block and paging metadata.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Upsales.Models.Response.Account {
    public class AccountList : IResponse<List<Models.Account>> {
        public List<Models.Account> data { get; set; }
        public Error error { get; set; }
        public Metadata metadata { get; set; }
    }
}
