/*
 * Static helpers for laying out SDC forms. Width strings are parsed into a value plus a WidthType,
 * and those types decide how split containers are sized. Steps are looked up by index, and
 * leaf-description tables are merged. Components that manage validation are filtered out of a
 * list. A theme parser is kept in one static field that all callers share.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.GUI.Template.v2;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Model;
using System;
using CalraVia.Core.Resources;
using CalraVia.Core.SDCCore;
using CalraVia.Core.SDCCore.Interfaces;
using System.Collections;

namespace CalraVia.SDC.Utility
{
    internal class SDCUtility
    {
        private const string SDC_XML_PIXEL = "px";
        private const string SDC_XML_PERCENTUAGE = "%";

        static BTThemeParser _tp;
        
        /// <summary>
        /// For example, "120px" gives 120 and Fixed, and "25%" gives 25 and Percentuage. Any other
        /// suffix, or a non-integer remainder such as "abcpx", throws a BTException with a
        /// localized message.
        /// </summary>
        internal static WidthType GetWidthAndType(string stringWidth, out int width)
        {
            if (stringWidth.EndsWith(SDC_XML_PIXEL) && int.TryParse(stringWidth.Replace(SDC_XML_PIXEL, string.Empty), out width)) 
            {
                return WidthType.Fixed;
            }
            if (stringWidth.EndsWith(SDC_XML_PERCENTUAGE) && int.TryParse(stringWidth.Replace(SDC_XML_PERCENTUAGE, string.Empty), out width))
            {
                return WidthType.Percentuage;
            }
            throw new BTException(string.Format(Localize.GetString("err.WidthNotCorrect"), stringWidth));
        }

        /// <summary>
        /// Backed by a static field, so the value set last is the one every caller sees.
        /// </summary>
        internal static BTThemeParser TP
        {
            get { return _tp; }
            set { _tp = value; }
        }

        /// <summary>
        /// Returns the first step in list order whose Index matches. If none matches, the indexer
        /// on the empty list throws ArgumentOutOfRangeException.
        /// </summary>
        internal static Step GetStepFromIndex(int index, List<Step> stepList)
        {
            IEnumerable<Step> tempColl = from step in stepList where step.Index == index select step;
            List<Step> tempList = tempColl.ToList();
            return (tempList[0]);
        }

        internal static void RemoveSplitControlControls(SplitContainer c)
        {
            c.Panel1.Controls.Clear();
            c.Panel2.Controls.Clear();
        }
        internal static void FormatSplitContainer(SplitContainer c, SplitterColumn column, int parentWidth)
        {
            int tempSplitterDistance;
            // A Fixed width is taken as pixels. Otherwise it is a percentage of parentWidth: 800
            // and 25 give 200, and integer division truncates the result.
            int splitterWidth = column.WType == WidthType.Fixed ? column.Width : parentWidth * column.Width / 100;
            // A percentage Panel1 size is taken from splitterWidth, not parentWidth: 200 and 30
            // give a distance of 60.
            if (column.Panel1WidthType == WidthType.Fixed)
                tempSplitterDistance = (column.Panel1StartSize);
            else
                tempSplitterDistance = splitterWidth * column.Panel1StartSize / 100;

            c.SplitterDistance = tempSplitterDistance;
            // The splitter bar is always 4 pixels wide, whatever the column settings.
            c.SplitterWidth = 4;
        }

        internal static TxtResourceManager GetResourceManager(string langCode)
        {
            // For langCode "en" the table name becomes "SDC.strings.en".
            string tempTableName = string.Format("SDC.strings.{0}", langCode);
            return (LanguageManager.InitLanguage("SDC.Resources", tempTableName, langCode));
        }
        /// <summary>
        /// Entries of ht2 are merged into ht1 itself, which is also returned; a new key gets a copy of
        /// its string list, a matching key appends to the list already in ht1, and a null ht2 leaves
        /// ht1 unchanged.
        /// </summary>
        internal static System.Collections.Hashtable MergeLeafDescriptionHashtable(System.Collections.Hashtable ht1, System.Collections.Hashtable ht2)
        {
            System.Collections.Hashtable result = ht1;
            if (ht2 != null)
            {
                foreach (DictionaryEntry item in ht2)
                {
                    // Appends to the list already stored in ht1, so that list object is changed in
                    // place.
                    if (result.ContainsKey(item.Key))
                    {
                        (result[item.Key] as List<string>).AddRange((item.Value as List<string>));
                    }
                    else
                    {
                        // Copies the list so later appends into ht1 never alter the list held by
                        // ht2.
                        result.Add(item.Key, new List<string>(item.Value as List<string>));
                    }
                }
            }
            return result;
        }

        internal static List<IManageValidationResult> GetComponentsThatManagerValidation(List<SDCComponent> startList)
        {
            // Items that do not implement IManageValidationResult are dropped, and the rest keep
            // their original order.
            var componentsColl = from SDCComponent item in startList where item is IManageValidationResult select item as IManageValidationResult;
            return componentsColl.ToList();
        }

    }
}
