/*
 * Control properties that can be edited, each tagged with a name string; None has a null
 * ReferenceValue.
 */
namespace Welvitia.Core.Configuration
{
    public enum PredefinedControlEditableProperties
    {
        [ReferenceValue(null)]
        None,
        [ReferenceValue("Visible")]
        Visible,
        [ReferenceValue("TabIndex")]
        TabIndex
    }
}
