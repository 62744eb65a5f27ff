using System;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Models;
using Welvitia.Core.Properties;

namespace Welvitia.Core.Tools
{
    /// <summary>
    /// Distintas utilidades para procesar expresiones que contengan información de modelos.
    /// </summary>
    public static class DataExpressions
    {
        /// <summary>
        /// Función que trabaja sobre un modelo en concreto con varias expresiones. 
        /// Se le pasa la expresión a convertir, y el modelo con los datos que aporta,
        /// y si se pasa un true en isSql, indicamos que nos convierta el contenido, teniendo en cuenta que será insertado en SQL.
        /// </summary>
        /// <param name="expression">Expresión a convertir</param>
        /// <param name="data">Modelo donde obtener los datos</param>
        /// <param name="isSql">Indicador de si es SQL o no</param>
        /// <returns>La expresión convertida</returns>
        public static string Convert(string expression, Welvitia.Core.Models.Data data, bool isSql)
        {
            // Checked before anything is processed, so a missing record fails straight away and
            // not on the first data marker.
            if (data == null)
                throw new HandledException(Resources.Exception_DataNotFound);

            MarkerExpression me = new MarkerExpression(isSql);
            me.ExpressionValueRequested += new EventHandler<RequestedMarkerExpressionValueArgs>(
                (object sender, RequestedMarkerExpressionValueArgs e) =>
            {
                // Only data markers can be filled from the record; any other kind is reported as
                // not found.
                if (e.Type != MarkerExpressionType.Data)
                {
                    e.CancelRequestReason = CancelRequestType.FieldNotFound;
                    return;
                }
                string modelName = e.DataMarker.ModelName;
                string fieldName = e.DataMarker.FieldName;
                // A marker with no model name refers to the record's own table.
                if (string.IsNullOrWhiteSpace(modelName))
                    modelName = data.Table;
                string originalFieldName = modelName+"."+fieldName;
                // The qualified "Model.Field" key is tried first; the bare field name is used only
                // when the marker's model is the record's table, compared without regard to case.
                if (data.Contains(originalFieldName))
                {
                    e.Value = data[originalFieldName].Value;
                }
                else if (string.Equals(data.Table, modelName, StringComparison.OrdinalIgnoreCase) && data.Contains(fieldName))
                {
                    e.Value = data[fieldName].Value;
                }
                else
                {
                    e.CancelRequestReason = CancelRequestType.FieldNotFound;
                }
            });
            return me.Process(expression);
        }

        /// <summary>
        /// Replaces every data marker with null, so with SQL output each field becomes an SQL null;
        /// markers of other kinds are reported as not found.
        /// </summary>
        public static string ConvertSQLNull(string expression)
        { 
            MarkerExpression me = new MarkerExpression(true);
            me.ExpressionValueRequested += new EventHandler<RequestedMarkerExpressionValueArgs>(
                (object sender, RequestedMarkerExpressionValueArgs e) =>
                {
                    if (e.Type != MarkerExpressionType.Data)
                    {
                        e.CancelRequestReason = CancelRequestType.FieldNotFound;
                        return;
                    }
                    e.Value = null;
                });
            return me.Process(expression);
        }
    }
}
