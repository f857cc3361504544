/*
 * Pairs an entity Id with a leaf value and offers list helpers: filtering by Id, picking the
 * single entry for an Id, and set difference or intersection by value.
 */
using System.Linq;
using System.Collections.Generic;
using System;
using CalraVia.Core.Exceptions;
using CalraVia.SVM.Localization;

namespace CalraVia.SVM.Utility
{
    internal class DynamicValidationInfos
    {
        internal string Id { get; set; }
        internal string Value { get; set; }

        internal DynamicValidationInfos(string id, string value)
        {
            Id = id;
            Value = value;
        }

        internal static List<DynamicValidationInfos> GetValidationInfoById(string id, List<DynamicValidationInfos> infos)
        {
            // A null id means no filtering, and the same list instance is returned, not a copy.
            if (id == null)
            {
                return infos;
            }

            var extract = infos.Where(ntt =>
                {
                    return id.Equals(ntt.Id);
                });

            return extract.ToList();
        }

        internal static DynamicValidationInfos GetSingleValidationInfoById(string id, List<DynamicValidationInfos> infos)
        {
            if (infos == null)
            {
                return null;
            }

            // Without an id the list itself must hold exactly one entry; zero or several entries
            // give null.
            if (id == null)
            {
                if (infos.Count != 1)
                {
                    return null;
                }
                else
                {
                    return infos[0];
                }

            }

            var extract = infos.Where(ntt =>
            {
                return id.Equals(ntt.Id);
            });

            var list = extract.ToList();

            // Zero matches and duplicate matches for the id both give null.
            if (list == null || list.Count != 1)
            {
                return null;
            }

            return list[0];
        }

        /// <summary>
        /// Matching uses only Value and ignores Ids, and Except and Intersect return distinct
        /// elements. For values [{1,A},{2,A},{3,B}] and reference [{9,B}], except gives [{1,A}] and
        /// intersect gives [{3,B}].
        /// </summary>
        internal static List<DynamicValidationInfos> CompareList(List<DynamicValidationInfos> reference, List<DynamicValidationInfos> values, bool except)
        {
            List<DynamicValidationInfos> result = null;
            DynamicValidationInfosComparer c = new DynamicValidationInfosComparer();
            
            if (except)
            {
                var extract = values.Except(reference, c);
                result = extract.ToList();
            }
            else
            {
                var extract = values.Intersect(reference, c);
                result = extract.ToList();
            }
            
            return result;
        }
    }
}
