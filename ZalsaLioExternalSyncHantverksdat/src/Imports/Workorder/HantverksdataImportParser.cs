/*
 * Translates Hantverksdata order status codes into the workorder status values that the import
 * stores.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.Workorder
{
    public static class HantverksdataImportParser
    {
        /// <summary>
        /// Any code not listed maps to 0, so 34 gives 2 but 35 gives 0. Codes 82, 95 and 204 give
        /// 5, the same value the mapping model sets for deleted orders.
        /// </summary>
        public static int ParseStatus(int hvdStatus)
        {
            return hvdStatus switch
            {
                10 => 6,
                20 => 0,
                30 => 0,
                34 => 2,
                37 => 0,
                40 => 2,
                50 => 2,
                60 => 2,
                80 => 6,
                81 => 0,
                82 => 5,
                90 => 1,
                95 => 5,
                200 => 6,
                201 => 6,
                202 => 0,
                204 => 5,
                _ => 0,
            };
        }
    }
}
