/*
 * Pair of bounds, each with an addendum added when read, that tests a value as inside or outside
 * the range according to the rule type given at construction.
 */
using System;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    /// <summary>
    /// Implementa un range di confronto
    /// </summary>
    internal class Range
    {
        ulong lowerBound;
        ulong upperBound;
        ulong lowerBoundAddendum;
        ulong upperBoundAddendum;
        private RangeRuleType type;

        /// <summary>
        /// Restituisce il lower bound
        /// </summary>
        internal ulong RealLBound
        {
            // The effective bound is base plus addendum, e.g. bound 100 with addendum 5 gives 105;
            // plain ranges have addendum 0.
            get { return lowerBound + lowerBoundAddendum; }
        }

        /// <summary>
        /// Restituisce il upper bound
        /// </summary>
        internal ulong RealUBound
        {
            get { return upperBound + upperBoundAddendum; }
        }

        internal Range(RangeRuleType t, ulong lb, ulong ub)
            : this(t, lb, ub, 0, 0)
        {
        }

        internal Range(RangeRuleType t, ulong lb, ulong ub, ulong lba, ulong uba)
        {
            type = t;
            lowerBound = lb;
            lowerBoundAddendum = lba;
            upperBound = ub;
            upperBoundAddendum = uba;
        }

        internal bool Evaluate(ulong val)
        {
            
            // Both ends are inclusive: for 10..20, InRange accepts 10 through 20 and OutOfRange
            // accepts values below 10 or above 20, such as 9 or 21; any other type returns false
            // for every value.
            switch (type)
            {
                case RangeRuleType.InRange:
                    if (val >= RealLBound && val <= RealUBound)
                    {
                        return true;
                    }

                    break;
                case RangeRuleType.OutOfRange:
                    if (val < RealLBound || val > RealUBound)
                    {
                        return true;
                    }

                    break;

                
            }

            return false;
        }
    }
}
