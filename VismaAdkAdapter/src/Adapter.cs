/*
 * Passes three calls straight through to the static Api class of AdkNet4Wrapper, returning its
 * ADKERROR code unchanged. No state is kept here, so callers must check each returned code
 * themselves.
 */
using AdkNet4Wrapper;

namespace VismaAdkAdapter
{
    public class Adapter
    {
        public static Api.ADKERROR AdkSetStr(int pVoucherSeriesData, int adkVerificationSeriesVerSerie, string defaultVaucherSeriesName)
        {
            return Api.AdkSetStr(pVoucherSeriesData, adkVerificationSeriesVerSerie, defaultVaucherSeriesName);
        }

        /// <summary>
        /// fielddata receives whatever Api.AdkGetBool writes, so it is meaningful only when the
        /// returned code reports success.
        /// </summary>
        public static Api.ADKERROR AdkGetBool(int pData, int field, out bool fielddata) { 
            return Api.AdkGetBool(pData, field, out fielddata);
        }

        public static Api.ADKERROR AdkOpen2(string syncVismaApiPath, string strVismaPath, string strVismaUsername, string strVismaPassword)
        {
            return Api.AdkOpen2(syncVismaApiPath, strVismaPath, strVismaUsername, strVismaPassword);
        }
    }
}
