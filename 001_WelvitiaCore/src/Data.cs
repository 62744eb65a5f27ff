using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Reflection;
using Welvitia.Core.Models;

namespace Welvitia.Core
{
    /// <summary>
    /// Métodos para manejar filas, tablas y valores de datos, y para componer valores en SQL y en filtros de DataView.
    /// </summary>
    public static class Data
    {
        /// <summary>
        /// Obtiene una tabla de la base de datos a partir de las partes de una SELECT.
        /// </summary>
        public delegate DataTable GetDataTableDelegate(string tables, string fields, string condition, string order, string group);

        #region Tablas y filas

        public static bool ExistTable(DataSet data, string table)
        {
            return data != null && table != null && data.Tables.Contains(table);
        }

        public static bool ExistRows(DataSet data, string table)
        {
            return ExistTable(data, table) && ExistRows(data.Tables[table]);
        }

        public static bool ExistRows(DataTable table)
        {
            return table != null && table.Rows.Count > 0;
        }

        /// <summary>
        /// Devuelve la primera fila vigente que cumple el filtro (de DataView) y cuyo campo tiene el valor indicado.
        /// Sin campo sólo se aplica el filtro. El valor se compara como texto, según CaseSensitive de la tabla.
        /// </summary>
        public static DataRow FindRow(DataTable table, string field, object value, string filter = null)
        {
            if (table == null) return null;

            DataRow[] rows = string.IsNullOrEmpty(filter) ? table.Select() : table.Select(filter);
            StringComparison comparison = table.CaseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            foreach (DataRow row in rows)
            {
                if (string.IsNullOrEmpty(field) || string.Equals(Convert.ValueToString(row[field]), Convert.ValueToString(value), comparison))
                    return row;
            }

            return null;
        }

        /// <summary>
        /// Crea una fila nueva (sin añadirla a la tabla) con un identificador temporal negativo,
        /// menor que cualquier identificador de la tabla.
        /// </summary>
        public static DataRow CreateRowID(DataTable table, string field)
        {
            long id = 0;
            foreach (DataRow item in table.Rows)
            {
                if (item.RowState != DataRowState.Deleted) id = Math.Min(id, Convert.ValueToInt64(item[field]));
            }

            DataRow row = table.NewRow();
            SetValue(row, field, id - 1, false, null, true);

            return row;
        }

        /// <summary>
        /// Copia los valores de las columnas de origen en las columnas del mismo nombre del destino; las de sólo lectura se omiten.
        /// </summary>
        public static void CopyRow(DataRow source, DataRow target)
        {
            foreach (DataColumn column in source.Table.Columns)
            {
                DataColumn targetColumn = target.Table.Columns[column.ColumnName];
                if (targetColumn != null && !targetColumn.ReadOnly) target[targetColumn] = source[column];
            }
        }

        /// <summary>
        /// Copia la tabla (estructura y datos) sin ligarla a ningún DataSet.
        /// </summary>
        public static DataTable CopyTable(DataTable table)
        {
            return table?.Copy();
        }

        /// <summary>
        /// Asigna el valor al campo de la fila: null pasa a DBNull y el valor se convierte al tipo de la columna.
        /// </summary>
        /// <param name="ignoreIfNotExists">No hace nada si la tabla no tiene el campo.</param>
        /// <param name="cutType">Cómo se recorta un texto que excede el tamaño del campo; null no recorta.</param>
        /// <param name="ignoreReadOnly">Escribe también en columnas de sólo lectura.</param>
        public static void SetValue(DataRow row, string field, object value, bool ignoreIfNotExists = false, CutTypeString? cutType = null, bool ignoreReadOnly = false)
        {
            if (ignoreIfNotExists && !row.Table.Columns.Contains(field)) return;
            DataColumn column = row.Table.Columns[field];
            if (column == null)
            {
                row[field] = value; // Lanza la excepción de columna inexistente.
                return;
            }

            if (value is string text && column.MaxLength > 0)
            {
                switch (cutType)
                {
                    case CutTypeString.Yes:
                        value = Formats.String(text, column.MaxLength, false, true);
                        break;
                    case CutTypeString.FromRightNotExceedFieldSize:
                        value = Formats.String(text, column.MaxLength, false, false);
                        break;
                }
            }

            if (value == null)
                value = DBNull.Value;
            else if (!Convert.ValueIsDBNull(value) && !column.DataType.IsInstanceOfType(value))
                value = Convert.ValueToType(value, column.DataType) ?? DBNull.Value;

            bool unlock = ignoreReadOnly && column.ReadOnly;
            if (unlock) column.ReadOnly = false;
            try
            {
                row[column] = value;
            }
            finally
            {
                if (unlock) column.ReadOnly = true;
            }
        }

        /// <summary>
        /// Asigna a las columnas de la fila los valores de las propiedades del modelo con su nombre de columna
        /// (atributo Column, la correspondencia indicada o el nombre de la propiedad). Las columnas que la fila no tiene se omiten.
        /// </summary>
        /// <param name="exclude">Propiedades que no se asignan.</param>
        /// <param name="columns">Nombre de columna por nombre de propiedad, para las que no coinciden.</param>
        public static void SetValuesFromModel(DataRow row, object model, List<string> exclude = null, IDictionary<string, string> columns = null)
        {
            if (model == null) return;

            foreach (PropertyInfo property in Reflection.GetSetProperties(model, BindingFlags.Instance | BindingFlags.Public))
            {
                string column = ColumnOfProperty(property, exclude, columns);
                if (column == null || !row.Table.Columns.Contains(column)) continue;

                CutTypeStringAttribute cut = property.GetAttributeFrom<CutTypeStringAttribute>();
                SetValue(row, column, Reflection.GetPropertyValue(model, property, true), false, cut?.CutType);
            }
        }

        /// <summary>
        /// Asigna a las propiedades del modelo los valores de las columnas de la fila con su nombre de columna
        /// (atributo Column, la correspondencia indicada o el nombre de la propiedad), convertidos al tipo de cada propiedad.
        /// </summary>
        /// <param name="exclude">Propiedades que no se asignan.</param>
        /// <param name="columns">Nombre de columna por nombre de propiedad, para las que no coinciden.</param>
        public static void SetValuesToModel(DataRow row, object model, List<string> exclude = null, IDictionary<string, string> columns = null)
        {
            if (model == null) return;

            foreach (PropertyInfo property in Reflection.GetSetProperties(model, BindingFlags.Instance | BindingFlags.Public))
            {
                string column = ColumnOfProperty(property, exclude, columns);
                if (column == null || !row.Table.Columns.Contains(column)) continue;

                Reflection.SetPropertyValue(model, property, row[column], true);
            }
        }

        private static string ColumnOfProperty(PropertyInfo property, List<string> exclude, IDictionary<string, string> columns)
        {
            if (exclude != null && exclude.Contains(property.Name, StringComparer.OrdinalIgnoreCase)) return null;
            if (property.GetAttributeFrom<NotMappedAttribute>() != null) return null;
            if (columns != null && columns.TryGetValue(property.Name, out string column)) return column;

            return property.GetAttributeFrom<ColumnAttribute>()?.Name ?? property.Name;
        }

        #endregion

        #region Campos

        public static bool ContainsField(List<DataField> fields, string field)
        {
            return FindField(fields, field) != null;
        }

        /// <summary>
        /// Busca el campo por su nombre, sin distinguir mayúsculas; null si no existe.
        /// </summary>
        public static DataField FindField(List<DataField> fields, string field)
        {
            return fields?.FirstOrDefault(item => string.Equals(item.Field, field, StringComparison.OrdinalIgnoreCase));
        }

        #endregion

        #region Valores

        public static bool ValueIsDBNull(object value)
        {
            return Convert.ValueIsDBNull(value);
        }

        public static object EmptyToDBNull(object value, bool whiteSpaceIsDBNull = false)
        {
            return Convert.StringIsEmpty(value, whiteSpaceIsDBNull) ? DBNull.Value : value;
        }

        public static object NothingToDBNull(object value)
        {
            return value ?? DBNull.Value;
        }

        /// <summary>
        /// Un valor numérico cero, o null, pasa a DBNull; cualquier otro valor se devuelve igual.
        /// </summary>
        public static object ZeroToDBNull(object value)
        {
            if (value == null || Convert.ValueToDecimalNullable(value) == decimal.Zero) return DBNull.Value;

            return value;
        }

        private static object EmptyValue(bool emptyToDBNull)
        {
            return emptyToDBNull ? DBNull.Value : null;
        }

        /// <summary>
        /// Valor booleano para asignar a una fila; vacío da DBNull (o null).
        /// </summary>
        public static object ValueToBoolean(object value, bool emptyToDBNull)
        {
            bool? result = Convert.StringIsEmpty(value) ? null : Convert.ValueToBooleanNullable(value);

            return result.HasValue ? result.Value : EmptyValue(emptyToDBNull);
        }

        /// <summary>
        /// Fecha para asignar a una fila, sin la hora salvo que se pida; una fecha vacía da DBNull (o null).
        /// </summary>
        public static object ValueToDate(object value, bool emptyToDBNull, bool date1900IsEmpty, bool keepTime)
        {
            DateTime? date = Convert.ValueToDateTimeNullable(value);
            if (Convert.DateTimeIsEmpty(date, date1900IsEmpty)) return EmptyValue(emptyToDBNull);

            return keepTime ? date.Value : date.Value.Date;
        }

        /// <summary>
        /// Hora para asignar a una fila (ver <see cref="Convert.ValueToTime"/>); sin hora da DBNull (o null).
        /// </summary>
        public static object ValueToTime(object value, bool emptyToDBNull, bool includeSeconds, bool includeMilliseconds)
        {
            DateTime? time = Convert.ValueToTime(value, includeSeconds, includeMilliseconds);

            return time.HasValue ? time.Value : EmptyValue(emptyToDBNull);
        }

        /// <summary>
        /// Texto para asignar a una fila, recortado a maxLength (si es mayor que cero); vacío da DBNull (o null).
        /// </summary>
        public static object ValueToString(object value, bool emptyToDBNull, bool whiteSpaceIsNull, int maxLength, bool cutRight)
        {
            string text = Convert.ValueToStringNullable(value, whiteSpaceIsNull);
            if (text == null) return EmptyValue(emptyToDBNull);

            return Formats.String(text, maxLength, false, cutRight);
        }

        /// <summary>
        /// Valor convertido al tipo (ver <see cref="Convert.ValueToType(object, Type, bool)"/>) para asignar a una fila: null pasa a DBNull.
        /// </summary>
        /// <param name="emptyIsNull">Un texto vacío o en blanco cuenta como sin valor.</param>
        public static object ValueToType(object value, Type type, bool allowNull, bool emptyIsNull)
        {
            if (emptyIsNull && Convert.StringIsEmpty(value, true)) value = null;

            return Convert.ValueToType(value, type, allowNull) ?? DBNull.Value;
        }

        #endregion

        #region SQL

        private const string SQL_NULL = "NULL";

        /// <summary>
        /// Texto con las comillas simples dobladas, entre comillas si se pide. Sin valor da NULL (o vacío sin comillas).
        /// </summary>
        public static string ToSQLString(object value, bool withQuotes)
        {
            if (value == null || Convert.ValueIsDBNull(value)) return withQuotes ? SQL_NULL : string.Empty;

            string text = System.Convert.ToString(value, CultureInfo.InvariantCulture).Replace("'", "''");

            return withQuotes ? "'" + text + "'" : text;
        }

        /// <summary>
        /// Número con punto decimal y sin separador de miles; sin valor da NULL.
        /// </summary>
        public static string ToSQLNumber(object value)
        {
            if (value == null || Convert.ValueIsDBNull(value)) return SQL_NULL;

            return Convert.ValueToDecimal(value).ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// 1 o 0; sin valor da NULL.
        /// </summary>
        public static string ToSQLBoolean(object value)
        {
            if (value == null || Convert.ValueIsDBNull(value)) return SQL_NULL;

            return Convert.ValueToBoolean(value) ? "1" : "0";
        }

        /// <summary>
        /// Fecha y hora con el formato indicado entre el delimitador (por ejemplo '2024-01-31 10:30:00' o #2024-01-31#); sin fecha da NULL.
        /// </summary>
        public static string ToSQLDateTime(this object value, string format = "yyyy-MM-dd HH:mm:ss", string delimiter = "'", bool invariantCulture = true)
        {
            DateTime? date = Convert.ValueToDateTimeNullable(value);
            if (date == null) return SQL_NULL;

            return delimiter + date.Value.ToString(format, invariantCulture ? CultureInfo.InvariantCulture : CultureInfo.CurrentCulture) + delimiter;
        }

        public static string ToSQLDate(DateTime value, string format = "yyyy-MM-dd", string delimiter = "'", bool invariantCulture = true)
        {
            return ToSQLDateTime(value.Date, format, delimiter, invariantCulture);
        }

        /// <summary>
        /// Valor en SQL según la categoría del tipo: número, booleano, fecha o texto entre comillas.
        /// </summary>
        public static string ToSQLDataType(object value, Type type)
        {
            if (value == null || Convert.ValueIsDBNull(value)) return SQL_NULL;

            switch (Convert.ToCategoryData(type))
            {
                case CategoryData.Integer:
                case CategoryData.Decimal:
                    return ToSQLNumber(value);
                case CategoryData.Boolean:
                    return ToSQLBoolean(value);
                case CategoryData.DateTime:
                case CategoryData.DateTimeOffset:
                    return ToSQLDateTime(value);
                default:
                    return ToSQLString(value, true);
            }
        }

        /// <summary>
        /// Lista de valores en SQL separados por comas, para un IN (...).
        /// </summary>
        public static string ToSQLValues<T>(List<T> values)
        {
            return string.Join(",", values.Select(value => ToSQLDataType(value, typeof(T))));
        }

        #endregion

        #region DataView

        public static string ToDataViewString(string value)
        {
            return "'" + Convert.ValueToString(value).Replace("'", "''") + "'";
        }

        public static string ToDataViewBoolean(bool value)
        {
            return value ? "true" : "false";
        }

        public static string ToDataViewDate(DateTime value)
        {
            return "#" + value.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) + "#";
        }

        public static string ToDataViewDateTime(DateTime value)
        {
            return "#" + value.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) + "#";
        }

        #endregion
    }
}
