/*
 * Menu display styles; OnlyMenu is first, so it is the default value.
 */
namespace Welvitia.Core.Configuration
{
    public enum MenuStyle
    {
        OnlyMenu,
        MenuAndHome,
        MenuAndButton,
        All
    }
}
