using System.Collections.Generic;
using Welvitia.Core.Models;
using System.ServiceModel;

namespace Welvitia.Core
{
    /// <summary>
    /// Métodos de extensión de <see cref="AttachmentReportSettings"/> necesarios cuando <see cref="AttachmentReportSettings.ReportParameters"/>
    /// es un diccionario de parametros para llenar informes.
    /// </summary>
    public static class AttachmentReportSettingsExtension
    {
        /// <summary>
        /// Convierte <see cref="AttachmentReportSettings.ReportParameters"/> a una lista de <see cref="DataField"/>.
        /// </summary>
        /// <param name="value">Valor actual.</param>
        public static List<DataField> ReportParametersToDataFieldList(this AttachmentReportSettings value)
        {
            // A null settings object or null parameters yields an empty list, never null.
            if (value?.ReportParameters != null)
            {
                return ParametersDictionaryExtension.ToDataFieldList(value.ReportParameters);
            }
            return new List<DataField>();
        }

        /// <summary>
        /// Convierte una lista de <see cref="DataField"/> a <see cref="AttachmentReportSettings.ReportParameters"/>.
        /// </summary>
        /// <param name="value">Valor actual.</param>
        /// <param name="data">Lista a convertir.</param>
        public static void ToReportParameters(this AttachmentReportSettings value, List<DataField> data)
        {
            // A fresh dictionary always replaces ReportParameters, so previous parameters are
            // discarded even when data is null or empty.
            ParametersDictionary settings = new ParametersDictionary();
            if (data != null)
            {
                foreach (var field in data)
                {
                    // Fields with a null value are dropped. Reading the settings back through
                    // ReportParametersToDataFieldList will not return them.
                    if (field.Value != null)
                    {
                        settings.Add(field.Field, field.Value);
                    }
                }
            }
            value.ReportParameters = settings;
        }
    }
}
