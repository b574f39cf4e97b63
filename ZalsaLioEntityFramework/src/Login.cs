/*
 * Maps rows of the login table to an EF entity holding the salesman, IP address and user agent,
 * the login, last-activity and expiry times, a status, a security value and a secret string.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("login")]
    public class Login
    {
        /// <summary>
        /// Id has no Key attribute and becomes the key through EF's Id naming convention.
        /// </summary>
        [Column("id")]
        public int Id { get; set; }
        [Column("int_salesman")]
        public int? SalesmanId { get; set; }
        [Column("str_ip")]
        public string Ip { get; set; }
        /// <summary>
        /// The three time columns are nullable DateTime, so code reading them must handle null.
        /// </summary>
        [Column("time_login")]
        public DateTime? LoginTime { get; set; }
        [Column("int_status")]
        public int? Status { get; set; }
        [Column("time_lastactivity")]
        public DateTime? LastActivity { get; set; }
        [Column("int_sessionid")]
        public int? SessionId { get; set; }
        /// <summary>
        /// ActiveSeconds counts whole seconds in an int?, so activity shorter than a second is not
        /// represented.
        /// </summary>
        [Column("int_activeseconds")]
        public int? ActiveSeconds { get; set; }
        [Column("str_useragent")]
        public string UserAgent { get; set; }
        [Column("str_purpose")]
        public string Purpose { get; set; }
        [Column("int_mobile")]
        public int? Mobile { get; set; }
        [Column("int_setup_salesman")]
        public int? SetupSalesman { get; set; }
        [Column("int_security")]
        public int? Security { get; set; }
        [Column("str_verified_user")]
        public string VerifiedUser { get; set; }
        [Column("time_expire")]
        public DateTime? Expiry { get; set; }
        [Column("str_secret")]
        public string Secret { get; set; }
    }
}
