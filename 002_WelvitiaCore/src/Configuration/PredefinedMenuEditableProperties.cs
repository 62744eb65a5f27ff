/*
 * Menu properties that can be edited, each tagged with a string name; None has a null
 * ReferenceValue.
 */
namespace Welvitia.Core.Configuration
{
    public enum PredefinedMenuEditableProperties
    {
        [ReferenceValue(null)]
        None,
        [ReferenceValue("Posicion")]
        Position,
        [ReferenceValue("Nivel")]
        Level,
        [ReferenceValue("Estilo")]
        Style
    }
}
