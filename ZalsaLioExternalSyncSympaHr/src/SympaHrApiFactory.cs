/*
 * Default ISympaHrApiFactory, which builds a new SympaHrApi on every call.
 */
using ZalsaLio.ExternalSync.SympaHr.Interfaces;

namespace ZalsaLio.ExternalSync.SympaHr
{
    public class SympaHrApiFactory : ISympaHrApiFactory
    {
		public ISympaHrApi Create(string baseUrl, string username, string password)
		{
			return new SympaHrApi(baseUrl, username, password);
		}
	}
}
