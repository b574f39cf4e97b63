using ZalsaLio.Core.Infrastructure.ExternalSyncToken;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces
{
    /// <summary>
    /// http://developers.vismaonline.com/docs/getting_started
    /// http://developers.vismaonline.com/docs/applications
    /// http://developers.vismaonline.com/docs/api_authorization
    /// 
    /// 
    /// Kundens applikations ansvar
    /// 
    /// Varje kund har ett ansvar att följa informationen på Vismas utvecklarportal och uppdatera applikationerna i tid. Sker inte detta kommer applikationen inte längre att kommunicera mot Vismas APIer.
    ///
    /// Utvecklingsguiden för applikationer är tillgänglig på varje användares företags sida under Struktur och säkerhet , se
    /// beskrivningen nedan .
    ///
    /// Guiden innehåller mer detaljerad information om licenser, åtkomstintervall, förändringar i moments etc.
    ///
    /// Som Externa applikations utvecklare ansvarar ni för:
    ///
    /// Meddela kund om ny version finns av databasen
    /// Komma ihåg att alla specifika anpassningar ni gjort för kund givetvis måste köras i databasen innan kunden använder sig av den nya (testa databaserna innan ni meddelar att de finns tillgängliga)
    /// Meddela kund om eventuella ändringar i licensnivåer/ moments åtkomst du måste kontaktar kund för att de ska uppdatera inställningarna
    /// Meddela kund än av ändringar i nyckel och/eller hemlighet
    /// Meddela kund om användningen av applikationen ska upphöra
    /// </summary>
    public interface ITokenManager
    {
        /// <summary>
        /// Gets a valid access token, refreshing it when it is about to expire
        /// </summary>
        /// <param name="clientAuthBase64">ClientAuth Base64 encoded, to be used each time you perform any other calls.</param>
        /// <param name="expireMarginSeconds"></param>
        /// <returns></returns>
        string GetAccessToken(string clientAuthBase64, int expireMarginSeconds = 120);
    }

    

}
