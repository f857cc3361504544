/*
 * Names two range-check kinds, with explicit values zero and one.
 */
namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    enum RangeRuleType
    {
        InRange = 0,
        OutOfRange = 1
    }
}
