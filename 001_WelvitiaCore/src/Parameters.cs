namespace Welvitia.Core
{
    /// <summary>
    /// Métodos para leer los valores de los parámetros de configuración.
    /// </summary>
    public static class Parameters
    {
        /// <summary>
        /// Clave con la que se cifran los valores secretos de los parámetros (p. ej. la contraseña del correo).
        /// Se lee del valor "ParametersKey" del registro de Welvitia.
        /// </summary>
        public static string ValueKey()
        {
            return WindowsRegister.ReadWelvitiaValue("ParametersKey");
        }

        /// <summary>
        /// Parte indicada (empezando en 1) de un parámetro con varias partes, sin espacios alrededor:
        /// la parte 2 de "A;B;C" con ';' es "B". Una parte que no existe da vacío.
        /// </summary>
        public static string ValuePart(string parameter, int part, char separator)
        {
            string[] parts = Convert.ValueToString(parameter).Split(separator);

            return part >= 1 && part <= parts.Length ? parts[part - 1].Trim() : string.Empty;
        }
    }
}
