using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Welvitia.Core
{
    /// <summary>
    /// Métodos para leer y asignar propiedades de objetos por reflexión.
    /// </summary>
    public static class Reflection
    {
        /// <summary>
        /// Propiedades con set (sin indexadores) del tipo del objeto.
        /// </summary>
        public static List<PropertyInfo> GetSetProperties(object obj, BindingFlags flags)
        {
            return obj.GetType().GetProperties(flags).Where(property => property.CanWrite && property.GetIndexParameters().Length == 0).ToList();
        }

        /// <summary>
        /// Valor de la propiedad.
        /// </summary>
        /// <param name="useAttributes">Aplica los atributos DataType y EnumValueType de la propiedad al valor.</param>
        public static object GetPropertyValue(object obj, PropertyInfo property, bool useAttributes)
        {
            object value = property.GetValue(obj, null);
            if (useAttributes && value != null)
            {
                value = Convert.PropertyValueWithDataTypeAttribute(property, value);
                if (value is Enum) value = Convert.PropertyValueToEnumValueTypeAttribute(property, value);
            }

            return value;
        }

        /// <summary>
        /// Asigna el valor a la propiedad, convertido a su tipo: DBNull pasa a null, y null a un tipo no anulable da su valor por defecto.
        /// </summary>
        /// <param name="useAttributes">Aplica los atributos EnumValueType y DataType de la propiedad al valor.</param>
        public static void SetPropertyValue(object obj, PropertyInfo property, object value, bool useAttributes)
        {
            if (Convert.ValueIsDBNull(value)) value = null;
            if (useAttributes && value != null)
            {
                value = Convert.PropertyValueFromEnumValueTypeAttribute(property, value);
                value = Convert.PropertyValueWithDataTypeAttribute(property, value);
            }
            if (value == null || !property.PropertyType.IsInstanceOfType(value))
                value = Convert.ValueToTypeNullable(value, property.PropertyType);

            property.SetValue(obj, value, null);
        }

        /// <summary>
        /// Copia en el destino los valores de las propiedades del origen que tienen el mismo nombre y un tipo asignable.
        /// Si una propiedad se oculta con new, cuenta la del tipo más derivado.
        /// </summary>
        /// <param name="excludeProperties">Propiedades que no se copian.</param>
        public static void SetPropertiesValues(this object source, object target, string[] excludeProperties = null, BindingFlags flags = BindingFlags.Instance | BindingFlags.Public)
        {
            PropertyInfo[] targetProperties = target.GetType().GetProperties(flags);
            HashSet<string> copied = new HashSet<string>();
            foreach (PropertyInfo property in source.GetType().GetProperties(flags).OrderByDescending(item => Depth(item.DeclaringType)))
            {
                if (!property.CanRead || property.GetIndexParameters().Length > 0) continue;
                if (excludeProperties != null && excludeProperties.Contains(property.Name)) continue;
                if (!copied.Add(property.Name)) continue;

                PropertyInfo targetProperty = targetProperties
                    .Where(item => item.Name == property.Name && item.CanWrite && item.GetIndexParameters().Length == 0 && item.PropertyType.IsAssignableFrom(property.PropertyType))
                    .OrderByDescending(item => Depth(item.DeclaringType))
                    .FirstOrDefault();
                if (targetProperty != null) targetProperty.SetValue(target, property.GetValue(source, null), null);
            }
        }

        private static int Depth(Type type)
        {
            int depth = 0;
            for (; type != null; type = type.BaseType) depth++;

            return depth;
        }
    }
}
