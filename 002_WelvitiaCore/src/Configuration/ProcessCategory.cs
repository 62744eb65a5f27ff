/*
 * Process categories tagged with numeric strings that do not follow declaration order.
 */
namespace Welvitia.Core.Configuration
{
    /// <summary>
    /// Integer values follow declaration order (Tools is 0, Finance is 11), so moving a member
    /// changes its integer but not its string.
    /// </summary>
    public enum ProcessCategory
    {
        [ReferenceValue("8")]
        Tools,
        [ReferenceValue("2")]
        Sales,
        [ReferenceValue("3")]
        Purchases,
        [ReferenceValue("4")]
        Stores,
        [ReferenceValue("5")]
        Manufacturing,
        [ReferenceValue("6")]
        Treasury,
        [ReferenceValue("18")]
        Comercial,
        [ReferenceValue("19")]
        Services,
        [ReferenceValue("29")]
        HumanResources,
        [ReferenceValue("28")]
        PointOfSales,
        [ReferenceValue("7")]
        Configuration,
        [ReferenceValue("26")]
        Finance
    }
}
