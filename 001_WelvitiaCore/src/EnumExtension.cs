using System;
using System.ComponentModel;
using System.Reflection;

namespace Welvitia.Core
{
    public static class EnumExtension
    {
        /// <summary>
        /// Descripción del enumerado del texto del Localizador
        /// </summary>
        /// <param name="value">Valor de la enumeración</param>
        /// <returns>Texto de la descripción</returns>
        public static string Translate(this Enum value)
        {
            // GetField only finds a declared member, so a value that is not a single named member
            // (a combination of flags or an undefined number) yields null here and the next line
            // fails; the lookup is by name, so two members sharing one number resolve to the name
            // ToString picks.
            FieldInfo field = value.GetType().GetField(value.ToString());
            LocalizedDescriptionAttribute attribute = field.GetCustomAttribute<LocalizedDescriptionAttribute>();
            // A member without LocalizedDescriptionAttribute gives an empty string rather than an
            // exception, unlike ToReference and ToReferenceName.
            if (attribute != null)
                return attribute.Description;
            else
                return string.Empty;
        }

        /// <summary>
        /// Valor de la referencia mediante la clase ReferenceValueAttribute al enumerado
        /// </summary>
        /// <param name="value">Valor del enumerado a buscar su valor</param>
        /// <returns>Valor de la referencia</returns>
        public static string ToReference(this Enum value)
        {
            // Same name-based lookup as Translate: the value must be a single declared member.
            FieldInfo field = value.GetType().GetField(value.ToString());
            ReferenceValueAttribute attribute = field.GetCustomAttribute<ReferenceValueAttribute>();
            // A missing ReferenceValueAttribute is treated as a programming error, so callers that
            // may meet unmarked members should test AnyReference first.
            if (attribute != null)
            {
                return attribute.Value;
            }
            else
            {
                // The message carries the enum type plus the numeric code and member name, so the
                // failing member can be found without a debugger.
                throw new NotImplementedException(string.Format(Properties.Resources.Exception_Enum_ReferenceValueNotImplemented, value.GetType().ToString(), Formats.CodeAndName(Convert.ValueToInt32(value), value.ToString(), false)));
            }
        }

        /// <summary>
        /// Comprueba si el enumerado tiene algún ReferenceValueAttribute
        /// </summary>
        /// <param name="value">Valor del enumerado a buscar su valor</param>
        /// <returns>Valor del enumerado a buscar su valor</returns>
        public static bool AnyReference(this Enum value)
        {
            // Guard for ToReference: true exactly when ToReference would return instead of
            // throwing.
            FieldInfo field = value.GetType().GetField(value.ToString());
            ReferenceValueAttribute attribute = field.GetCustomAttribute<ReferenceValueAttribute>();
            return attribute != null;
        }

        /// <summary>
        /// Nombre de la referencia mediante la clase ReferenceNameAttribute al enumerado
        /// </summary>
        /// <param name="value">Valor del enumerado a buscar su valor</param>
        /// <returns>Nombre de la referencia</returns>
        public static string ToReferenceName(this Enum value)
        {
            // Same lookup as ToReference but for ReferenceNameAttribute, which is read separately,
            // so a member may carry a value without a name or the reverse.
            FieldInfo field = value.GetType().GetField(value.ToString());
            ReferenceNameAttribute attribute = field.GetCustomAttribute<ReferenceNameAttribute>();
            if (attribute != null)
            {
                return attribute.Name;
            }
            else
            {
                throw new NotImplementedException(string.Format(Properties.Resources.Exception_Enum_ReferenceNameNotImplemented, value.GetType().ToString(), Formats.CodeAndName(Convert.ValueToInt32(value), value.ToString(), false)));
            }
        }

        /// <summary>
        /// Comprueba si el enumerado tiene algún ReferenceNameAttribute
        /// </summary>
        /// <param name="value">Valor del enumerado a buscar su nombre</param>
        /// <returns>Valor del enumerado a buscar su nombre</returns>
        public static bool AnyReferenceName(this Enum value)
        {
            // Guard for ToReferenceName: true exactly when ToReferenceName would return instead of
            // throwing.
            FieldInfo field = value.GetType().GetField(value.ToString());
            ReferenceNameAttribute attribute = field.GetCustomAttribute<ReferenceNameAttribute>();
            return attribute != null;
        }

        /// <summary>
        ///  Convertir el movimiento a documento propiedad
        /// </summary>
        /// <param name="value">Valor que contiene el origen del movimiento de cartera</param>
        /// <returns>Documento propiedad del movimiento</returns>
        public static PropertyDocumentType ToPropertyDocument(this PortfolioMovementOrigin value)
        {
            // Every origin must be listed on one side; a new PortfolioMovementOrigin member falls
            // to the default and throws until it is added here.
            switch (value)
            {
                // Invoice, portfolio move, payment and advance-payment origins on the customer
                // side all map to the customer document.
                case PortfolioMovementOrigin.AddCustomerInvoice:
                case PortfolioMovementOrigin.DeleteCustomerInvoice:
                case PortfolioMovementOrigin.MoveCustomerPortfolio:
                case PortfolioMovementOrigin.ModifyCustomerPayment:
                case PortfolioMovementOrigin.AddCustomerPayment:
                case PortfolioMovementOrigin.DeleteCustomerPayment:
                case PortfolioMovementOrigin.AddCustomerAdvancePayment:
                case PortfolioMovementOrigin.ReturnCustomerAdvancePayment:
                case PortfolioMovementOrigin.DeleteCustomerAdvancePayment:
                case PortfolioMovementOrigin.InvoiceCustomerAdvancePayment:
                case PortfolioMovementOrigin.ManageCustomerPayment:
                    return PropertyDocumentType.Customer;
                // Mirror of the customer list; each supplier origin matches a customer one.
                case PortfolioMovementOrigin.AddSupplierInvoice:
                case PortfolioMovementOrigin.DeleteSupplierInvoice:
                case PortfolioMovementOrigin.MoveSupplierPortfolio:
                case PortfolioMovementOrigin.ModifySupplierPayment:
                case PortfolioMovementOrigin.AddSupplierPayment:
                case PortfolioMovementOrigin.DeleteSupplierPayment:
                case PortfolioMovementOrigin.AddSupplierAdvancePayment:
                case PortfolioMovementOrigin.ReturnSupplierAdvancePayment:
                case PortfolioMovementOrigin.DeleteSupplierAdvancePayment:
                case PortfolioMovementOrigin.InvoiceSupplierAdvancePayment:
                case PortfolioMovementOrigin.ManageSupplierPayment:
                    return PropertyDocumentType.Supplier;
                default:
                    throw new NotImplementedException();
            }
        }
    }
}
