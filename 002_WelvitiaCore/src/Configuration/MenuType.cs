namespace Welvitia.Core.Configuration
{
    /// <summary>
    /// Each kind reads a different property, as noted per member.
    /// </summary>
    public enum MenuType
    {
        Text,       // Lista de opciones (ver Menu.Position)
        Table,      // Tabla (ver TableReference)
        Process,    // Proceso (ver ProcessReference)
        Sentence,   // Frase (ver Tag)
    }
}
