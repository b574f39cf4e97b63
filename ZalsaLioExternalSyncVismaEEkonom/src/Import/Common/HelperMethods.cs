/*
 * Shared conversion helpers for the Visma eEkonomi imports. They turn credit and debit into one
 * signed sum, pull a number out of voucher text, build a document number from year and voucher,
 * and translate Visma house-work types into the core enum.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Types.Enums;
using System.Globalization;
using System.Text.RegularExpressions;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Common
{
    public static class HelperMethods
    {
        /// <summary>
        /// A nonzero credit wins and is negated; otherwise the debit is returned. Credit 0 with
        /// debit 150 gives 150, and credit 200 gives -200 whatever the debit. A null credit is not
        /// equal to 0, so the result is null even when the debit has a value.
        /// </summary>
        public static decimal? GetSum(decimal? creditAmount, decimal? debitAmount)
        {
            return creditAmount == 0 ? debitAmount : -creditAmount;
        }

        public static int ParseStrInfoToDocumentNo(this string input)
        {
            // Takes only the first run of digits: "A-0042/7" gives 42, and text without digits
            // gives 0. A digit run beyond the int range throws OverflowException.
            return input.Any(char.IsDigit) ? int.Parse(Regex.Match(input, @"\d+").Value) : 0;
        }

        public static int GetCorrectDocumentNo(DateTime? date, string voucherNumber)
        {
            if (date == null) throw new ArgumentNullException(nameof(date));
            
            if (string.IsNullOrWhiteSpace(voucherNumber)) throw new ArgumentException("Argument is null or whitespace.", nameof(voucherNumber));

            var culture = CultureInfo.InvariantCulture;
            // "%y" gives the year within the century without a leading zero, and the voucher
            // number is appended as text. For 2024 with "V123" the result is 24123, for 2005 it is
            // 5123, and a voucher without digits gives 240 in 2024.
            return Convert.ToInt32(String.Format("{0}{1}", date.Value.ToString("%y", culture),
                ParseStrInfoToDocumentNo(voucherNumber)));
        }

        public static HouseWorkType? TranslateHouseWorkType(VismaHouseWorkType vismaType)
        {
            // Five named Visma types and every unlisted value translate to null, meaning no core
            // house-work type.
            return vismaType switch
            {
                VismaHouseWorkType.None => null,
                VismaHouseWorkType.RotConstructionWork => HouseWorkType.RotConstructionWork,
                VismaHouseWorkType.RotElectricalWork => HouseWorkType.RotElectricalWork,
                VismaHouseWorkType.RotGlassSheetMetalWork => HouseWorkType.RotGlassSheetMetalWork,
                VismaHouseWorkType.RotGroundWork => HouseWorkType.RotGroundWork,
                VismaHouseWorkType.RotBrickWork => HouseWorkType.RotBrickWork,
                VismaHouseWorkType.RotPaintDecorateWork => HouseWorkType.RotPaintDecorateWork,
                VismaHouseWorkType.RotPlumbWork => HouseWorkType.RotPlumbWork,
                VismaHouseWorkType.RutCleanJobWork => HouseWorkType.RutCleanJobWork,
                VismaHouseWorkType.RutCareClothTextile => HouseWorkType.RutCareClothTextile,
                VismaHouseWorkType.RutCook => null,
                VismaHouseWorkType.RutSnowRemove => HouseWorkType.RutSnowRemove,
                VismaHouseWorkType.RutGarden => HouseWorkType.RutGarden,
                VismaHouseWorkType.RutBabySitt => HouseWorkType.RutBabySitt,
                VismaHouseWorkType.RutOtherCare => HouseWorkType.RutOtherCare,
                VismaHouseWorkType.RutHouseWorkHelp => null,
                VismaHouseWorkType.RutRemovalServices => HouseWorkType.RutRemovalServices,
                VismaHouseWorkType.RutITServices => HouseWorkType.RutITServices,
                VismaHouseWorkType.RotHeatPump => null,
                VismaHouseWorkType.RotHeatPump2 => null,
                VismaHouseWorkType.RutHomeAppliances => HouseWorkType.RutHomeAppliances,
                _ => null
            };
        }
    }
}
