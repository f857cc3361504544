/*
 * Names the kinds of rule, numbered implicitly from zero in declaration order.
 */
namespace CalraVia.SVM.Model.RulesImplementation
{
    enum RuleType
    {
        /// <summary>
        /// Being first, Unknown is zero, which is the value of any RuleType field left unassigned.
        /// </summary>
        Unknown,
        Equality,
        Inequality,        
        Inclusion,
        Exclusion,
        Minimum,
        Maximum,
        MinimumWithValue,
        MaximumWithValue,
        Dependency,
        Conflict, 
        InverseDependency,
        InverseConflict,
        ValueDependency, 
        ValueConflict,
        ExistOnValue,
        NotExistOnValue,
        InRange, 
        OutOfRange,
        ComplexInRange,
        ComplexOutOfRange,
        NetMask,
        DynamicValueConflict,
        DynamicValueDependency,
        DynamicMinimumWithValue,
        DynamicMaximumWithValue,
        SubnetMaskCheck, 
        DynamicValueDependencyForAddresses,
        AddressesOverlap
    };
}
