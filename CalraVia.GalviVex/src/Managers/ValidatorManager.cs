using System.Collections.Generic;
using System.Text.RegularExpressions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Validity;

namespace CalraVia.GalviVex.Managers
{
    /// <summary>
    /// The formal checks of a value against its parameter or column: mandatory, type, range and
    /// regular expression.
    /// </summary>
    internal class ValidatorManager
    {
        /// <summary>
        /// Checks every parameter and cell and keeps the result in its FormalValidity and status.
        /// </summary>
        internal static void DoFormalChecks(Entities model)
        {
            model.GetValueEntities().ForEach(ntt =>
            {
                ValidityItem item;
                DoFormalCheck(ntt, ntt.Value, model.LocalizationStrings, out item);
                ntt.FormalValidity = item;
            });
        }

        /// <summary>
        /// True when the value passes; otherwise item is the error, with the text of the string
        /// table (the regular expression's message for a value that does not match it). With
        /// setEntityStatus the entity's status follows the result.
        /// </summary>
        internal static bool DoFormalCheck(ModelEntity ntt, object value, List<string> locStrings, out ValidityItem item, bool setEntityStatus = true)
        {
            string message = GetFormalError(ntt, value == null ? string.Empty : value.ToString());
            item = message == null ? null : FormalValidityItems.Create(ntt, message);
            if (setEntityStatus)
                ntt.ParameterStatus = item == null ? EntityStatus.Ok : EntityStatus.Error;
            return item == null;
        }

        private static string GetFormalError(ModelEntity ntt, string text)
        {
            if (text.Trim().Length == 0)
                return ntt.Mandatory ? Localize.GetString("validation.Mandatory", ntt.GetDescription()) : null;

            if (ntt.Type == ModelEntityType.Int || ntt.Type == ModelEntityType.NumericRange)
            {
                int number;
                if (!int.TryParse(text.Trim(), out number))
                    return Localize.GetString("validation.NotInteger", ntt.GetDescription(), text);
                if (ntt.Range != null && (number < ntt.Range.Min || number > ntt.Range.Max))
                    return Localize.GetString("validation.OutOfRange", ntt.GetDescription(), text, ntt.Range.Min.ToString(), ntt.Range.Max.ToString());
            }

            if (ntt.RegExp.Length > 0 && !Regex.IsMatch(text, ntt.RegExp))
                return Localize.GetString(ntt.RegExpMsg);

            return null;
        }
    }
}
