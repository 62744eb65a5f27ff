using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Reflection;
using System.Text;
using Welvitia.Core;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Properties;

namespace Welvitia.Core
{
    /// <summary>
    /// Métodos extendidos de <see cref="Object"/>.
    /// </summary>
    public static class ObjectExtensions
    {
        /// <summary>
        /// Devuelve el atributo personalizado de un método o propiedad de un objeto, buscando por el nombre de la misma.
        /// </summary>
        /// <typeparam name="T">El objeto es del tipo <see cref="Attribute"/> cuyo atributo se desea recuperar.</typeparam>
        /// <param name="instance">El objeto del que se quiere recuperar el atributo.</param>
        /// <param name="propertyName">El método o propiedad del que se desea recuperar el atributo.</param>
        /// <returns>El atributo pedido si lo tiene definido o Nothing si no.</returns>
        public static T GetAttributeFrom<T>(this object instance, string propertyName) where T : System.Attribute
        {
            var attrType = typeof(T);
            // GetProperty returns null for an unknown name, and the next line would then throw;
            // only public instance properties are found.
            var property = instance.GetType().GetProperty(propertyName);
            // Inherited attributes are not searched (inherit false), and only the first match is
            // returned.
            return (T)property.GetCustomAttributes(attrType, false).FirstOrDefault();
        }
        /// <summary>
        /// Devuelve el atributo personalizado de un método o propiedad de un tipo, buscando por el nombre de la misma.
        /// </summary>
        /// <typeparam name="T">El objeto es del tipo <see cref="Attribute"/> cuyo atributo se desea recuperar.</typeparam>
        /// <param name="type">El tipo del que se quiere recuperar el atributo.</param>
        /// <param name="propertyName">El método o propiedad del que se desea recuperar el atributo.</param>
        public static T GetAttributeFrom<T>(this Type type, string propertyName) where T : System.Attribute
        {
            var attrType = typeof(T);
            // The same lookup as the instance overload, but it works from a Type without needing
            // an instance.
            var property = type.GetProperty(propertyName);
            return (T)property.GetCustomAttributes(attrType, false).FirstOrDefault();
        }
        /// <summary>
        /// Devuelve el atributo personalizado de una propiedad seleccionada.
        /// </summary>
        /// <typeparam name="T">El objeto es del tipo <see cref="Attribute"/> cuyo atributo se desea recuperar.</typeparam>
        /// <param name="property">El método o propiedad del que se desea recuperar el atributo.</param>
        public static T GetAttributeFrom<T>(this PropertyInfo property) where T : System.Attribute
        {
            var attrType = typeof(T);
            // Returns null when the attribute is absent, which callers such as SetValuesFromModel
            // treat as "not marked".
            return (T)property.GetCustomAttributes(attrType, false).FirstOrDefault();
        }
        /// <summary>
        /// Valida todas las propiedades de tipo DataAnnotations que incluún respeto a los atributos definidos.
        /// </summary>
        /// <param name="instance">El objeto que contiene aplicada las DataAnnotations.</param>
        /// <param name="validateAllProperties">Indica si se tienen que validar todas las propiedades.</param>
        public static void ValidateDataAnnotations(this object instance, bool validateAllProperties)
        {
            var results = new List<ValidationResult>();
            var context = new ValidationContext(instance);
            // validateAllProperties false checks only the Required attributes; true also checks
            // ranges, lengths and the like.
            if (!Validator.TryValidateObject(instance, context, results, validateAllProperties))
            {
                var message = new StringBuilder();
                foreach (string m in results.Select(o => o.ErrorMessage))
                {
                    // Each error goes on its own line with a "- " prefix, so the exception message
                    // lists every failure together.
                    message.AppendLine("- " + m);
                }
                throw new ModelException(message.ToString());
            }
        }
    }
}
