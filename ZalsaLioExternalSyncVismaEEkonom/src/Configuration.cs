/*
 * Static settings for the token request. ClientAuth is the Base64 of "ClientId:ClientSecret",
 * computed once when the type initializes, so later changes to either field do not update it.
 */
using System;
using System.Text;

namespace ZalsaLio.ExternalSync.VismaEEkonomi
{
    public class Configuration
    {
        public static string Url = "connect/token";
        public static string ClientId = "CLIENT_ID_PLACEHOLDER";
        public static string ClientSecret = "CLIENT_SECRET_PLACEHOLDER";
        public static string ClientAuth = Convert.ToBase64String(Encoding.UTF8.GetBytes(ClientId + ":" + ClientSecret));
        public static string RedirectUri = "https://localhost:44300/callback";
    }
}
