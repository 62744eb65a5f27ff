/*
 * Editable field properties, table field alignment and table control kinds. Only the first enum
 * tags its members with strings, and its None member carries null.
 */
namespace Welvitia.Core.Configuration
{
    public enum PredefinedFieldEditableProperties
    {
        [ReferenceValue(null)]
        None,
        [ReferenceValue("Requerido")]
        Required,
        [ReferenceValue("ValorPorDefecto")]
        DefaultValue,
        [ReferenceValue("Visible")]
        Visible
    }

    /// <summary>
    /// Left is first, so an unset alignment is Left.
    /// </summary>
    public enum TableFieldAlignment
    {
        Left,
        Right,
        Center
    }

    public enum TableControlType
    {
        Grid,
        TabControl,
        TabPage,
        Label,
        Hyperlink,
        TextBox,
        CheckBox,
        ComboBox,
        GroupBox,
        Expander,
        Image,
        TableGrid
    }
}
