/*
 * Turns a rule name from the validation XML into a Rule object built from the same XML node.
 * GetRule lowercases the name and matches it against the string constants, so each constant's
 * value, not its C# name, is what the XML must contain. The matching case hands the node to one
 * concrete rule constructor, which reads its own settings from it; Rule's XmlNode constructor
 * requires a severity attribute, so building a known rule can still throw. A name with no case
 * throws BTException with a localized err.NameNotValid message.
 */
namespace CalraVia.SVM.Factory
{
    using CalraVia.Core.Exceptions;
    using CalraVia.SVM.Localization;
    using CalraVia.SVM.Model.RulesImplementation;
    using CalraVia.SVM.Model.RulesImplementation.CustomRules;
    using CalraVia.SVM.Model.RulesImplementation.DependencyRules;
    using CalraVia.SVM.Model.RulesImplementation.EqualityRules;
    using CalraVia.SVM.Model.RulesImplementation.ExistOnValueRules;
    using CalraVia.SVM.Model.RulesImplementation.NumerosityRules;
    using CalraVia.SVM.Model.RulesImplementation.RangeRules;
    using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules;
    using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules;
    using System;
    using System.Xml;

    /// <summary>
    /// Holds no state, so any instance gives the same result for the same input.
    /// </summary>
    internal class RuleFactory
    {
        /// <summary>
        /// Every value here is lowercase because GetRule compares against the lowercased rule name;
        /// a value containing capitals could never be matched. For example, the XML name that
        /// yields DynamicValueDependencyForAddressesRule is dynamicopenaddressdependency, even
        /// though the constant is named with _FORADDRESSES.
        /// </summary>
        private const string SVM_XML_RULES_NETMASK = "netmask";
        private const string SVM_XML_RULES_EQUALITY = "equality";
        private const string SVM_XML_RULES_INEQUALITY = "inequality";
        private const string SVM_XML_RULES_INCLUSION = "inclusion";
        private const string SVM_XML_RULES_EXCLUSION = "exclusion";
        private const string SVM_XML_RULES_DYNAMICVALUECONFLICT = "dynamicvalueconflict";
        private const string SVM_XML_RULES_DYNAMICVALUEDEPENDENCY = "dynamicvaluedependency";
        private const string SVM_XML_RULES_DYNAMICMINIMUM_WITHVALUE = "dynamicminimum_with_value";
        private const string SVM_XML_RULES_DYNAMICMAXIMUM_WITHVALUE = "dynamicmaximum_with_value";
        private const string SVM_XML_RULES_MINIMUM = "minimum";
        private const string SVM_XML_RULES_MAXIMUM = "maximum";
        private const string SVM_XML_RULES_MINIMUM_WITHVALUE = "minimum_with_value";
        private const string SVM_XML_RULES_MAXIMUM_WITHVALUE = "maximum_with_value";
        private const string SVM_XML_RULES_DEPENDENCY = "dependency";
        private const string SVM_XML_RULES_CONFLICT = "conflict";
        private const string SVM_XML_RULES_INVERSEDEPENDENCY = "inversedependency";
        private const string SVM_XML_RULES_INVERSECONFLICT = "inverseconflict";
        private const string SVM_XML_RULES_VALUEDEPENDENCY = "valuedependency";
        private const string SVM_XML_RULES_VALUECONFLICT = "valueconflict";
        private const string SVM_XML_RULES_EXISTONVALUE = "existonvalue";
        private const string SVM_XML_RULES_NOTEXISTONVALUE = "notexistonvalue";
        private const string SVM_XML_RULES_INRANGE = "inrange";
        private const string SVM_XML_RULES_OUTOFRANGE = "outofrange";
        private const string SVM_XML_RULES_COMPLEXINRANGE = "complexinrange";
        private const string SVM_XML_RULES_COMPLEXOUTOFRANGE = "complexoutofrange";
        private const string SVM_XML_RULES_DYNAMICVALUEDEPENDENCY_FORADDRESSES = "dynamicopenaddressdependency";
        private const string SVM_XML_RULES_SUBNETMASKCHECK = "subnetmaskcheck";
        private const string SVM_XML_RULES_ADDRESSESOVERLAP = "addressesoverlap";

        /// <summary>
        /// ruleName must not be null, since ToLower is called on it directly. A new rule object is
        /// built on every call; nothing is cached or shared between calls with the same name.
        /// </summary>
        internal Rule GetRule(string ruleName, XmlNode n)
        {
            // Lowercasing makes the lookup case-insensitive: Equality, EQUALITY and equality all
            // select EqualityRule.
            switch (ruleName.ToLower())
            {
                case SVM_XML_RULES_EQUALITY:
                    return new EqualityRule(n);
                case SVM_XML_RULES_INEQUALITY:
                    return new InequalityRule(n);
                case SVM_XML_RULES_INCLUSION:
                    return new InclusionRule(n);
                case SVM_XML_RULES_EXCLUSION:
                    return new ExclusionRule(n);
                case SVM_XML_RULES_MINIMUM:
                    return new MinimumRule(n);
                case SVM_XML_RULES_MAXIMUM:
                    return new MaximumRule(n);
                case SVM_XML_RULES_MINIMUM_WITHVALUE:
                    return new MinimumWithValueRule(n);
                case SVM_XML_RULES_MAXIMUM_WITHVALUE:
                    return new MaximumWithValueRule(n);
                case SVM_XML_RULES_DEPENDENCY:
                    return new DependencyRule(n);
                case SVM_XML_RULES_CONFLICT:
                    return new ConflictRule(n);
                case SVM_XML_RULES_INVERSEDEPENDENCY:
                    return new InverseDependencyRule(n);
                case SVM_XML_RULES_INVERSECONFLICT:
                    return new InverseConflictRule(n);
                case SVM_XML_RULES_VALUEDEPENDENCY:
                    return new ValueDependecyRule(n);
                case SVM_XML_RULES_VALUECONFLICT:
                    return new ValueConflictRule(n);
                case SVM_XML_RULES_EXISTONVALUE:
                    return new ExistOnValueRule(n);
                case SVM_XML_RULES_NOTEXISTONVALUE:
                    return new NotExistOnValueRule(n);
                case SVM_XML_RULES_INRANGE:
                    return new InRangeRule(n);
                case SVM_XML_RULES_OUTOFRANGE:
                    return new OutOfRangeRule(n);
                case SVM_XML_RULES_COMPLEXINRANGE:
                    return new ComplexInRangeRule(n);
                case SVM_XML_RULES_COMPLEXOUTOFRANGE:
                    return new ComplexOutOfRangeRule(n);
                // Case order does not matter: the labels are distinct constants, so exactly one
                // case can match.
                case SVM_XML_RULES_NETMASK:
                    return new NetmaskRule(n);
                case SVM_XML_RULES_DYNAMICVALUECONFLICT:
                    return new DynamicValueConflictRule(n);
                case SVM_XML_RULES_DYNAMICVALUEDEPENDENCY:
                    return new DynamicValueDependencyRule(n);
                case SVM_XML_RULES_DYNAMICMAXIMUM_WITHVALUE:
                    return new DynamicMaximumWithValueRule(n);
                case SVM_XML_RULES_DYNAMICMINIMUM_WITHVALUE:
                    return new DynamicMinimumWithValueRule(n);
                // This rule reads its source and target from interfacesLeaf and addressesLeaf
                // children instead of the masterLeaf and slaveLeaf used by dynamicvaluedependency.
                case SVM_XML_RULES_DYNAMICVALUEDEPENDENCY_FORADDRESSES:
                    return new DynamicValueDependencyForAddressesRule(n);
                case SVM_XML_RULES_SUBNETMASKCHECK:
                    return new SubnetMaskCheckRule(n);
                // CheckAddressesOverlap reads a list of address sources from the node's child
                // elements rather than from fixed named children.
                case SVM_XML_RULES_ADDRESSESOVERLAP:
                    return new CheckAddressesOverlap(n);
                // The message is formatted with the name as given, before lowercasing, so the text
                // shows the caller's spelling.
                default: throw new BTException(Localize.GetString( "err.NameNotValid", ruleName));
            }
        }
    }
}
