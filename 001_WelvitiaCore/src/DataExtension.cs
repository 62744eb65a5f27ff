using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data;
using System.Linq;
using System.Reflection;
using Welvitia.Core;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Models;
using Welvitia.Core.Properties;

namespace Welvitia.Core
{
    /// <summary>
    /// Métodos de extensión de la clase Data.
    /// </summary>
    public static class DataExtension
    {
        /// <summary>
        /// Asigna los valores del modelo a los campos del Data. El nombre del campo de cada propiedad se determina segun el atributo Column definido en el model.
        /// <para>El modelo y el Data deben de ser de la misma tabla, si no el resultado del proceso es impreciso.</para>
        /// <para>Las propiedades del modelo marcadas como NotMapped no se asignan al Data.</para>
        /// </summary>
        /// <param name="data">Objeto Data que se rellena de valores.</param>
        /// <param name="obj">Objeto modelo que se recorre.</param>
        public static void SetValuesFromModel(this Models.Data data, object obj)
        {
            // A null model leaves the Data untouched, even when its Fields list is still null.
            if (obj == null) return;
            if (data.Fields == null)
            {
                // The list is created here so that fields for the model's properties can be added
                // below.
                data.Fields = new List<DataField>();
            }
            // Non-public properties are included, so a private property with a setter also needs a
            // Column attribute.
            var properties = Welvitia.Core.Reflection.GetSetProperties(obj, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
            foreach (var property in properties)
            {
                var notMapped = property.GetAttributeFrom<NotMappedAttribute>();
                if (notMapped != null) continue;
                var column = property.GetAttributeFrom<ColumnAttribute>();
                // Every mapped property must declare Column; the first one without it stops the
                // copy, and the fields already written stay in the Data.
                if (column == null) throw new ModelException(String.Format(Resources.Exception_DataAnnotations_RequiredColumn, Formats.CodeInMessage(property.Name)));
                var value = Welvitia.Core.Reflection.GetPropertyValue(obj, property, true);
                // A column missing from the Data is added, so after this call the Data may hold
                // fields that the table did not have.
                if (!data.Contains(column.Name))
                {
                    data.Fields.Add(new DataField() { Field = column.Name });
                }
                // IsKey is only ever set to true here, never cleared, so a key flag already on the
                // field stays set.
                if (property.IsDefined(typeof(KeyAttribute))) data[column.Name].IsKey = true;
                data[column.Name].Value = value;
            }
        }
        /// <summary>
        /// Asigna los valores de los campos del Data al modelo. El nombre del campo de cada propiedad se determina segun el atributo Column definido en el model.
        /// <para>El modelo y el Data deben de ser de la misma tabla, si no el resultado del proceso es impreciso.</para>
        /// <para>Las propiedades del modelo marcadas como NotMapped no se asignan desde el Data.</para>
        /// </summary>
        /// <param name="data">Objeto Data del que se leen los valores.</param>
        /// <param name="obj">Objeto modelo que se rellena de valores.</param>
        public static void SetValuesToModel(this Models.Data data, object obj)
        {
            // This direction needs existing fields: an empty or null Fields list returns at once
            // and leaves the model unchanged.
            if (obj == null) return;
            if (data.Fields == null || data.Fields.Count == 0) return;
            var properties = Welvitia.Core.Reflection.GetSetProperties(obj, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
            foreach (var property in properties)
            {
                var notMapped = property.GetAttributeFrom<NotMappedAttribute>();
                if (notMapped != null) continue;
                var column = property.GetAttributeFrom<ColumnAttribute>();
                if (column == null) throw new ModelException(String.Format(Resources.Exception_DataAnnotations_RequiredColumn, Formats.CodeInMessage(property.Name)));
                // Unlike SetValuesFromModel, a column missing from the Data is an error rather
                // than being added.
                if (!data.Contains(column.Name)) throw new ModelException(String.Format(Resources.Exception_DataAnnotations_NotExistColumn, Formats.CodeInMessage(data.Table), Formats.CodeInMessage(column.Name), Formats.CodeInMessage(property.Name)));
                var value = data[column.Name].Value;
                // The stored value is assigned as it is, so a null field value reaches the
                // property as null.
                Welvitia.Core.Reflection.SetPropertyValue(obj, property, value, true);
            }
        }

        /// <summary>
        /// Devuelve si la lista de campos contiene el campo indicado.
        /// </summary>
        /// <param name="data">Objeto Fields</param>
        /// <param name="field">Nombre del campo a buscar.</param>
        public static bool ContainsField(this List<DataField> data, string field)
        {
            return Data.ContainsField(data, field);
        }
        /// <summary>
        /// Busca el campo dentro de la lista de campos.
        /// </summary>
        /// <param name="data">Objeto Fields</param>
        /// <param name="field">Nombre del campo a buscar.</param>
        public static DataField FindField(this List<DataField> data, string field)
        {
            return Data.FindField(data, field);
        }
        /// <summary>
        /// Devuelve el valor del campo indicado.
        /// </summary>
        /// <param name="data">Objeto Fields</param>
        /// <param name="field">Nombre del campo a buscar.</param>
        public static object GetFieldValue(this List<DataField> data, string field)
        {
            // FindField's result is used without a null check, so a field that is not found fails
            // here instead of returning null.
            return Data.FindField(data, field).Value;
        }
        /// <summary>
        /// Asigna el valor al campo indicado.
        /// </summary>
        /// <param name="data">Objeto Fields</param>
        /// <param name="field">Nombre del campo a buscar.</param>
        /// <param name="value">Valor a asignar.</param>
        public static void SetFieldValue(this List<DataField> data, string field, object value)
        {
            // As in GetFieldValue, the field must exist, because no new field is created.
            Data.FindField(data, field).Value = value;
        }
        /// <summary>
        /// Devuelve un <see cref="Welvitia.Core.ParametersDictionary"/> con los campos y valores de la lista de DataField.
        /// </summary>
        public static ParametersDictionary ToParametersDictionary(this List<DataField> data)
        {
            var fields = new ParametersDictionary();
            if (data != null)
            {
                foreach (var field in data)
                {
                    // Add throws on a repeated name, and the dictionary ignores case, so "Code"
                    // and "CODE" in the list clash.
                    fields.Add(field.Field, field.Value);
                }
            }
            return fields;
        }

    }
}
