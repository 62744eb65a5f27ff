using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Reflection;

namespace Welvitia.Core
{
    /// <summary>
    /// Atributo que permite indicar si un campo se adapta (cuts) cuando se efectúa alguna operación sobre ellos.
    /// </summary>
    /// <remarks>Se utiliza principalmente cuando los valores son alfanuméricos.</remarks>
    public class CutTypeStringAttribute : Attribute
    {
        /// <summary>
        /// Obtiene el tipo de corte.
        /// </summary>
        public CutTypeString CutType { get; private set; }
        /// <summary>
        /// El constructor de la clase.
        /// </summary>
        public CutTypeStringAttribute(CutTypeString cutType)
        {
            // The cut type is fixed when the attribute is applied and has no public setter, so it
            // cannot change at run time.
            CutType = cutType;
        }
    }
    /// <summary>
    /// Atributo que identifica la propiedad que maneja los campos con extensión. El tipo de la propiedad tiene que ser una lista de <see cref="Models.DataField"/>.
    /// 
    /// <para>- Ejemplo:</para>
    /// <code>
    /// public class Clase
    /// {
    ///     //...
    ///     
    ///     [ExtendedDataFields()]
    ///     List&lt;DataField&gt; DataFields { get; set; }
    /// }
    /// </code>
    /// </summary>
    /// <remarks>Es necesario que la clase tenga también el atributo Entity.</remarks>
    public class ExtendedDataFieldsAttribute : Attribute
    {
        /// <summary>
        /// El constructor de la clase.
        /// </summary>
        public ExtendedDataFieldsAttribute() { }
    }
    /// <summary>
    /// Atributo que indica el tipo de valor de la propiedad.
    /// </summary>
    /// <remarks>Despues se puede recuperar desde la funcion <see cref="ObjectExtensions.GetAttributeFrom{T}(System.Reflection.PropertyInfo)"/></remarks>
    public class EnumValueTypeAttribute : Attribute
    {
        /// <summary>
        /// Obtiene el tipo de valor del Enum.
        /// </summary>
        public EnumValueType ValueType { get; private set; }
        /// <summary>
        /// Constructor de la clase.
        /// </summary>
        /// <param name="valueType">Tipo de valor del Enum</param>
        public EnumValueTypeAttribute(EnumValueType valueType)
        {
            // The value type is read back by reflection through GetAttributeFrom, so it has a
            // private setter and is fixed at declaration.
            ValueType = valueType;
        }
    }
}
