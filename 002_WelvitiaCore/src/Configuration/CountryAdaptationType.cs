/*
 * Country adaptations tagged with three-letter codes; only None carries a null ReferenceValue.
 */
namespace Welvitia.Core.Configuration
{
    public enum CountryAdaptationType
    {
        [ReferenceValue(null)]
        None,
        [ReferenceValue("ESP")]
        Spain,
        [ReferenceValue("VEN")]
        Venezuela,
        [ReferenceValue("MEX")]
        Mexico,
        [ReferenceValue("USA")]
        UnitedStates
    }
}
