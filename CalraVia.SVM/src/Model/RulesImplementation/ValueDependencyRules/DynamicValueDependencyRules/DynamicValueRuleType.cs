/*
 * Names two dynamic value rule kinds, numbered zero and one.
 */
namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules
{
    enum DynamicValueRuleType 
    {
        DynamicValueDependency = 0,
        DynamicValueConflict
    }
}
