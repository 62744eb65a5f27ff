using Welvitia.Core;

namespace Welvitia.Core
{
    /// <summary>
    /// Métodos de extensión de de la clase Lines y su colección.
    /// </summary>
    public static class LineExtension
    {
        /// <summary>
        /// Devuelve true cuando el tipo de línea es un producto.
        /// </summary>
        /// <param name="lineType">Tipo de línea a comprobar.</param>
        public static bool IsProduct(this LineType lineType)
        {
            // This is an exact comparison, so any other line type returns false.
            return lineType == LineType.Product;
        }
        /// <summary>
        /// Devuelve true cuando el tipo de línea es un encabezado.
        /// </summary>
        /// <param name="lineType">Tipo de línea a comprobar.</param>
        public static bool IsHeading(this LineType lineType)
        {
            return lineType == LineType.Heading;
        }
        /// <summary>
        /// Devuelve true cuando el tipo de línea es un capitulo.
        /// </summary>
        /// <param name="lineType">Tipo de línea a comprobar.</param>
        public static bool IsChapter(this LineType lineType)
        {
            return lineType == LineType.Chapter;
        }
        /// <summary>
        /// Devuelve true cuando el tipo de línea es un comentario.
        /// </summary>
        /// <param name="lineType">Tipo de línea a comprobar.</param>
        public static bool IsComment(this LineType lineType)
        {
            return lineType == LineType.Comment;
        }
    }
}
