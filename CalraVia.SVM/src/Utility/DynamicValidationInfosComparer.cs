/*
 * Treats two entries as equal when their values are equal, regardless of Id.
 */
using System;
using System.Collections.Generic;

namespace CalraVia.SVM.Utility
{
    internal class DynamicValidationInfosComparer : IEqualityComparer<DynamicValidationInfos>
    {
        public bool Equals(DynamicValidationInfos x, DynamicValidationInfos y)
        {
            return x.Value.Equals(y.Value);
        }

        public int GetHashCode(DynamicValidationInfos obj)
        {
            // Returns the comparer's own hash, which is the same for every entry, so set
            // operations fall back to Equals.
            return base.GetHashCode();
        }
    }
}
