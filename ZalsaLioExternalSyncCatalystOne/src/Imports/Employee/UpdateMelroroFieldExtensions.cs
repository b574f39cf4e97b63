/*
 * Writes a value into the user's custom field whose id is configured. It creates the field, and an
 * empty field list if needed, when the field is absent. It returns whether the user changed and
 * therefore needs to be sent back to CatalystOne.
 */
using System.Linq;
using ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi;

namespace ZalsaLio.ExternalSync.CatalystOne.Imports.Employee
{
    public static class UpdateMelroroFieldExtensions
    {
        public static bool TryCreateOrUpdateMelroroField(this User user, IImportCatalysOneEmployeeConfig config, string value)
        {
            // Without a configured field id nothing is written.
            if (!config.MelroroFieldId.HasValue)
                return false;

            // The field is matched by its id, not by its name.
            var field = user.CUSTOM_FIELDS?.FIELD?.FirstOrDefault(x => x.FIELD_ID == config.MelroroFieldId);
            if (field == null)
            {
                if (user.CUSTOM_FIELDS == null)
                {
                    user.CUSTOM_FIELDS = new CatalystOneApi.Customfields
                    {
                        FIELD = new System.Collections.Generic.List<CatalystOneApi.CustomField>()
                    };
                }

                // The new field takes its name from the same "id:name" setting that supplied the
                // id.
                user.CUSTOM_FIELDS.FIELD.Add(new CatalystOneApi.CustomField
                {
                    FIELD_ID = config.MelroroFieldId.Value,
                    NAME = config.MelroroFieldName,
                    VALUE = new CatalystOneApi.CustomFieldValue
                    {
                        value = value
                    }
                });
                return true;
            }

            // An identical value, compared case-sensitively, counts as no change, so the user is
            // not re-sent.
            if (field.VALUE.value == value)
                return false;

            field.VALUE.value = value;
            return true;
        }
    }
}
