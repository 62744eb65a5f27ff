/*
 * Static helpers for a multi-company database configuration layer. They build and parse company
 * database names, turn service URIs into a standard form, and decide which tables may be imported,
 * auto-edited, history-viewed or have predefined rows. They also parse and rebuild SQL
 * "database.table.field AS alias" names, pick display formats and alignments, and check date
 * ranges, time windows and email lists. Further helpers map report and form type codes, and run
 * embedded VB or C# code markers. Every member is static and no state is shared. The "is modified"
 * and "set modified" pairs all read and write the same "PropiedadesModificadas" flag string
 * through two private helpers. Validators return a resource message on failure and null on
 * success.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Text;
using System.Text.RegularExpressions;
using Welvitia.Core.Models;
using Welvitia.Core.Tools;

namespace Welvitia.Core.Configuration
{
    /// <summary>
    /// Holds only static members and keeps no fields, so callers use it through the type name and
    /// calls never affect each other.
    /// </summary>
    public class Utils
    {
        #region Companies

        /// <summary>
        /// Null or empty names are never company databases. The prefix test ignores case, so
        /// "Emp0001" and "EMP0001" both pass, and so does any other name that starts with those
        /// letters.
        /// </summary>
        public static bool IsCompanyDatabase(string database)
        {
            return !string.IsNullOrEmpty(database) && database.StartsWith("EMP", StringComparison.OrdinalIgnoreCase);
        }

        #endregion Companies

        #region Format & naming

        public const string PREFIX_NOT_PREDEFINED = "_";

        public const string HISTORICAL_DESIGN_TABLE = "CFG_Tablas";

        public const string HISTORICAL_DESIGN_REFERENCE = "Configuraciones";

        /// <summary>
        /// Row count at which ValidateMaxRecordsOfQuery starts returning its warning. Exactly 1000
        /// rows already triggers it.
        /// </summary>
        public const int MAX_RECORDS_QUERY = 1000;
        
        /// <summary>
        /// Anchored pattern. It takes an optional http or https scheme, then a host with at least
        /// one dot-separated segment, then at least one more character from the usual URL set.
        /// </summary>
        public const string REGULAR_EXPRESSION_URL = @"^(?:http(s)?:\/\/)?[\w.-]+(?:\.[\w\.-]+)+[\w\-\._~:/?#[\]@!\$&'\(\)\*\+,;=.]+$";

        /// <summary>
        /// Unanchored pattern that ValidateEmail applies to each ';'-separated piece. It takes a
        /// local part of allowed characters, possibly in dot-separated parts, then '@', then one or
        /// more labels that end in a dot, then a final label.
        /// </summary>
        public const string REGULAR_EXPRESSION_EMAIL = @"[a-zA-Z0-9áéíóúÁÉÍÓÍñÑçÇ!#$%&'*+/=?^_`{|}~-]+(?:\.[a-zA-Z0-9áéíóúÁÉÍÓÍñÑçÇ!#$%&'*+/=?^_`{|}~-]+)*@(?:[a-zA-Z0-9áéíóúÁÉÍÓÍñÑçÇ](?:[a-zA-Z0-9áéíóúÁÉÍÓÍñÑçÇ-]*[a-zA-Z0-9áéíóúÁÉÍÓÍñÑçÇ])?\.)+[a-zA-Z0-9](?:[a-zA-C0-9-]*[a-zA-Z0-9])?";

        /// <summary>
        /// Finds two decimal numbers separated by a comma with optional spaces, and captures each
        /// number in its own group. In "40.4, -3.7" group 1 is "40.4" and group 2 is "-3.7". The
        /// pattern is unanchored, so it also matches inside longer text.
        /// </summary>
        public const string REGULAR_EXPRESSION_GPS = @"([-^]?\b(?:[0-9]*\.)?[0-9]+\b)\s*\,\s*([-^]?\b(?:[0-9]*\.)?[0-9]+\b)";

        public const string REFERENCE_REFRESH = "#REFRESH#";

        /// <summary>
        /// Builds the name as "Emp" plus the id formatted with at least four digits: 7 gives
        /// "Emp0007". Larger ids are not cut, so 12345 gives "Emp12345". A value that
        /// Convert.ValueToInt32 rejects raises its exception to the caller.
        /// </summary>
        public static string GetCompanyDatabase(object value)
        {
            try
            {
                return new StringBuilder()
                    .Append("Emp")
                    .Append(Convert.ValueToInt32(value).ToString("0000")).ToString();
            }
            catch (Exception exception)
            {
                throw exception;
            }
        }

        /// <summary>
        /// Inverse of GetCompanyDatabase. "Emp0007" passes the prefix test, "0007" is converted and
        /// 7 comes back. Any name that fails IsCompanyDatabase, including null, yields 0.
        /// </summary>
        public static short GetCompanyId(string database)
        {
            if (IsCompanyDatabase(database))
                return Convert.ValueToInt16(database.Substring(3));

            return 0;
        }

        /// <summary>
        /// Check name of object predefined by Welvitia
        /// </summary>
        /// <param name="name">Name of object</param>
        /// <returns></returns>
        public static bool IsPredefinedName(string name)
        {
            return Formats.IsPredefinedName(name);
        }

        /// <summary>
        /// Check name of table predefined by Welvitia
        /// </summary>
        /// <param name="name">Name of table</param>
        /// <returns></returns>
        public static bool IsPredefinedTableName(string name)
        {
            return Formats.IsPredefinedTableName(name);
        }

        /// <summary>
        /// Check name of field predefined by Welvitia
        /// </summary>
        /// <param name="name">Name of field</param>
        /// <returns></returns>
        public static bool IsPredefinedFieldName(string name)
        {
            return Formats.IsPredefinedFieldName(name);
        }

        /// <summary>
        /// Checks if a data row is predefined 
        /// </summary>
        /// <param name="row">data row</param>
        /// <returns></returns>
        public static bool IsPredefinedRow(DataRow row)
        {
            // Reads the "Predefinido" column through Convert.ValueToBoolean, so the row's table
            // must have that column or the indexer throws.
            return Convert.ValueToBoolean(row["Predefinido"]);
        }

        /// <summary>
        /// Checks that the data row has GUID, if it doesn't generate the GUID
        /// </summary>
        /// <param name="row">Data row</param>
        public static void CheckGuidRow(DataRow row)
        {
            // A row whose GUID is already set keeps it. Only a DBNull GUID gets a new value,
            // stored as the string form of Guid.NewGuid.
            if (row.IsNull("GUID"))
                row["GUID"] = Guid.NewGuid().ToString();
        }

        #endregion

        #region Sort

        /// <summary>
        /// Walks every CountryAdaptationType value and compares its ToReference text with the code,
        /// ignoring case. The first match is returned. When nothing matches, including a null code
        /// that matches no reference, the result is CountryAdaptationType.None.
        /// </summary>
        public static CountryAdaptationType CountryToAdaptationType(string countryCode)
        {
            foreach (CountryAdaptationType typeAdaptation in Enum.GetValues(typeof(CountryAdaptationType)))
            {
                if (String.Equals(countryCode, typeAdaptation.ToReference(), StringComparison.OrdinalIgnoreCase))
                    return typeAdaptation;
            }

            return CountryAdaptationType.None;
        }

        #endregion Sort

        #region Edition property

        /// <summary>
        /// Treats the modified string as 1-based flags, one character per property. With "0100",
        /// index 2 reads "1" and returns true, while index 1 reads "0" and returns false.
        /// </summary>
        private static bool IsModifiedPropertyIndex(int indexProperty, string modified)
        {
            if (string.IsNullOrWhiteSpace(modified))
                return false;

            // An index of zero or less, or one past the end of the string, counts as not modified
            // rather than throwing. With "01", index 3 returns false.
            if (indexProperty <= 0 | modified.Length < indexProperty)
                return false;

            if (modified.Substring(indexProperty - 1, 1) == "1")
                return true;

            return false;
        }

        /// <summary>
        /// Writes one flag and returns the new string. The caller must store the result back,
        /// because strings are immutable. The index must be at least 1, since Substring(0,
        /// indexProperty - 1) throws for 0.
        /// </summary>
        private static string SetModifiedPropertyIndex(int indexProperty, bool isModified, string modified)
        {
            // Pads a short string so that the Substring calls below stay in range. Setting index 4
            // to true on "01" pads to "0100" and then yields "0101".
            if (modified.Length < indexProperty)
                modified += Strings.Repeat(indexProperty - modified.Length, "0");

            // Keeps every character before and after the target position unchanged and replaces
            // only the one at indexProperty - 1 with "1" or "0".
            return modified.Substring(0, indexProperty - 1) + (isModified ? "1" : "0") + modified.Substring(indexProperty);
        }

        #endregion Edition property
        #region Service URI
        /// <summary>
        /// Checks that there is an objective uri and if the uri is not valid returns null
        /// </summary>
        /// <param name="uri">Uri of proposal</param>
        /// <returns></returns>
        public static string CleanURI(string uri)
        {
            // A null uri throws here. Backslashes become forward slashes next, so that the
            // ".asmx"/".svc" trimming and the later removal of "/" also handle paths written with
            // '\'.
            uri = uri.Trim();
            uri = uri.Replace("\\", "/");

            if (uri.EndsWith(".asmx", StringComparison.OrdinalIgnoreCase))
                uri = uri.Substring(0, uri.LastIndexOf("/"));

            if (uri.EndsWith(".svc", StringComparison.OrdinalIgnoreCase))
                uri = uri.Substring(0, uri.LastIndexOf("/"));

            // Scheme prefixes, the "aliquoserver" segment (exact case only) and every '/' are
            // removed wherever they occur. The example above ends as "host". A path such as
            // "host/app" collapses to "hostapp".
            uri = uri.Replace("http://", "");
            uri = uri.Replace("https://", "");
            uri = uri.Replace("aliquoserver", "");
            uri = uri.Replace("/", "");

            return uri;
        }

        /// <summary>
        /// Complete uri with prefix (http or https) and ending colon (/)
        /// </summary>
        /// <param name="uri">The uri of proposal</param>
        /// <param name="secured">Indicates whether or not computer security. True for https, False for http</param>
        /// <returns></returns>
        public static string FormatURI(string uri, bool secured)
        {
            uri = CleanURI(uri);
            if (!uri.EndsWith("/")) uri += "/";

            if (secured)
                uri = "https://" + uri;
            else
                uri = "http://" + uri;

            return uri;
        }
        /// <summary>
        /// Complete uri webServer with prefix (http or https), ending WelvitiaServer (if it is not given) and ending colon (/)
        /// </summary>
        /// <param name="uri">The uri of proposal</param>
        /// <param name="secured">True if the prefix must be https</param>
        /// <param name="port">If it is filled complete the value of uri with the port</param>
        /// <returns></returns>
        public static string FormatURIWS(string uri, string port = null, bool secured = false)
        {
            // After cleaning, the port is appended with ':' only when one is given. An empty
            // string still adds a bare ':'.
            uri = CleanURI(uri);

            if (port != null)
                uri = uri + ":" + port;

            // The lookup ignores case while CleanURI removes only lowercase "aliquoserver", so a
            // differently cased segment survives. For "host" and port "8080" nothing is found, and
            // the result becomes "host:8080/aliquoserver/".
            var indexOfWelvitiaServer = uri.IndexOf("aliquoserver", System.StringComparison.OrdinalIgnoreCase);
            if (indexOfWelvitiaServer.Equals(-1)) 
                uri = uri + "/aliquoserver/";

            if (!uri.EndsWith("/")) uri += "/";

            if (secured)
            {
                if (!uri.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
                    uri = "https://" + uri;
            }
            else
            {
                if (!uri.StartsWith("http://", StringComparison.OrdinalIgnoreCase))
                    uri = "http://" + uri;
            }

            return uri;
        }

        #endregion

        #region Lock Features

        /// <summary>
        /// Indicates if the table allows import data
        /// </summary>
        /// <param name="table">Name of table</param>
        /// <param name="permissions">Permissions of the table. Use the method ClassManager.DesignTable.Permissions.GetAuthorization()</param>
        public static bool AllowImportDataInTable(string table, string permissions)
        {
            // Import needs both Read and Modify permission, and the table must not be on the
            // locked list. Any single failure returns false.
            if (!Security.TableSecurity.HasPermission(permissions, TablePermissions.Read)) return false;
            if (!Security.TableSecurity.HasPermission(permissions, TablePermissions.Modify)) return false;
            if (LockSpecialModificationsInTable(table)) return false;

            return true;
        }

        /// <summary>
        /// Indicates if the table allows automatic modifications from interactive forms.
        /// This type of modifications is essential for internal functionalities.
        /// </summary>
        /// <param name="table">Name of table</param>
        /// <param name="permissions">Permissions of the table. Use the method ClassManager.DesignTable.Permissions.GetAuthorization()</param>
        public static bool AllowAutoModificationsInTable(string table, string permissions)
        {
            // Unlike import, only Modify permission is checked here. The same lock list still
            // applies.
            if (!Security.TableSecurity.HasPermission(permissions, TablePermissions.Modify)) return false;
            if (LockSpecialModificationsInTable(table)) return false;

            return true;
        }
        
        /// <summary>
        /// Every table whose name starts with "CFG_" (any case) is locked, together with the fixed
        /// names below. The switch lowercases the name, so the cases must stay lowercase. A null
        /// table throws.
        /// </summary>
        private static bool LockSpecialModificationsInTable(string table)
        {
            if (table.StartsWith("CFG_", StringComparison.OrdinalIgnoreCase))
                return true;

            switch (table.ToLower())
            {
                case "contadores":
                case "contadores_series":
                    return true;
                case "contadores_tipos":
                case "contadores_valores":
                    return true;
                case "fabricacion_ordenes":
                case "facturas_clientes":
                    return true;
                case "facturas_proveedores":
                case "lineas":
                    return true;
                case "notas":
                case "notificaciones_tareas":
                case "parametrosvalores":
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Indicates if the table allows modifications detail history.
        /// </summary>
        /// <param name="table">Name of table</param>
        public static bool AllowViewLogHistoryInTable(string table)
        {
            // Works as a deny list: the named line and detail tables return false and every other
            // table, including unknown ones, returns true. A null table throws.
            switch (table.ToLower())
            {
                case "fabricacion_ordenes_componentes":
                case "fabricacion_ordenes_fases":
                case "historico":
                case "lineas":
                case "lineas_analitica":
                case "lineas_logistica":
                case "notas_analitica":
                case "notas_formaspago":
                case "partestrabajo_acciones":
                case "partestrabajo_activos":
                case "partestrabajo_articulos":
                case "partestrabajo_equipos":
                case "partestrabajo_evaluaciones_acciones":
                case "partestrabajo_personal":
                case "partestrabajo_servicios":
                    return false;
                default:
                    return true;
            }
        }

        #endregion

        #region Predefined names

        /// <summary>
        /// Indicates if the table has predefined fields.
        /// </summary>
        /// <param name="table">Name of table</param>
        public static bool HasPredefinedField(string table)
        {
            // The ?. operator makes a null table fall through to false instead of throwing. Names
            // are matched lowercase.
            switch (table?.ToLower())
            {
                case "cfg_categorias":
                case "cfg_formularios":
                case "cfg_idiomas_recursos":
                case "cfg_indicadores":
                case "cfg_informes":
                case "cfg_menus":
                case "cfg_parametros":
                case "cfg_procesos":
                case "cfg_tablas":
                case "cfg_tablas_campos":
                case "cfg_tablas_consultas":
                case "cfg_tablas_controles":
                case "cfg_tablas_enlaces":
                case "cfg_tablas_filtros":
                case "cfg_tablas_listas":
                case "contadores":
                case "notas_asistentes":
                case "tipos_motivosnotas":
                case "tpv_tipos_movimientos":
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Indica si el registro predefinido es modificable
        /// </summary>
        /// <param name="table">Nombre de la tabla</param>
        public static bool AllowModifyPredefined(string table)
        {
            // Every table accepted here is also in HasPredefinedField's list, so tables with
            // predefined rows that are not listed here keep those rows read-only. Null returns
            // false.
            switch (table?.ToLower())
            {
                case "cfg_categorias":
                case "cfg_formularios":
                case "cfg_indicadores":
                case "cfg_informes":
                case "cfg_tablas_consultas":
                case "cfg_tablas_filtros":
                case "notas_asistentes":
                    return true;
                default:
                    return false;
            }
        }

        #endregion Predefined names

        /// <summary>
        /// Obtiene la lista de campos editables aunque la tabla este bloqueada.
        /// Ejemplo de campos editables en una tabla normalmente bloqueada Fabricación_Ordenes: 
        /// FechaPrevistaInicio,FechaPrevistaCierre 
        /// </summary>
        /// <param name="table">Nombre de la tabla</param>
        public static List<string> GetOnlyEditableFields(string table, object specialType = null)
        {
            // Stays null for any table without a case below, so callers get null and not an empty
            // list. Each call builds a new list, so callers may add to it without affecting later
            // calls.
            List<string> unbloquedFields = null;

            switch (table.ToLower())
            {
                case "almacenes_articulo":
                    unbloquedFields = new List<string> { "BloqueoVentas", "BloqueoCompras", "BloqueoProduccion", "StockSeguridad", "StockMaximo", "UdVentaMinima", "DiasPlazoEntrega", "DiasDisposicion", "DiasStockMaximo", "DiasPickingMax", "DiasPickingMin", "PuntoPedido", "PedidoEstandar", "FechaCalculoAprovisionamiento", "ArticuloBajoPedido", "ABCVentas", "ABCCantidad", "ABCMargen", "ABCFecha", "CodUbicacionBase", "CodUbicacionPicking", "PickingMin", "PickingMax", "CodUdFisicaLogistica", "CodUdFisicaVentaDef", "CodUdFisicaCompraDef", "Precio", "PVP", "CosteManoObra", "CosteTeorico", "CosteTasaGeneral", "PorcCosteIndirecto", "PorcMargenMinimo", "PorcComisionMaxima" };
                    break;
                case "almacenes_logistica":
                    unbloquedFields = new List<string> { "Bloqueado" };
                    break;
                case "articulos_clientes":
                    unbloquedFields = new List<string> { "CodigoParticular", "NombreParticular", "DescripcionParticular" };
                    break;
                case "articulos_proveedores":
                    unbloquedFields = new List<string> { "CodigoParticular", "NombreParticular", "DescripcionParticular", "UdCompraMinima", "DiasPlazoEntrega", "DiasRetrasoEntrega" };
                    break;
                case "cfg_empresa_periodos":
                    unbloquedFields = new List<string> { "Nombre", "Observaciones" };
                    break;
                case "cfg_listados":
                    unbloquedFields = new List<string> { "FechaImpresion", "IdUsuarioImpresion" };
                    break;
                case "cfg_informes":
                    unbloquedFields = new List<string> { "Bloqueado", "VerFiltros", "FechaImpresion", "IdUsuarioImpresion" };
                    break;
                case "contabilidad_apuntes":
                    unbloquedFields = new List<string> { "Punteado" };
                    break;
                case "contabilidad_asientos":
                    unbloquedFields = new List<string> { "FechaExportacion", "IdUsuarioExportacion" };
                    break;
                case "facturas_clientes":
                case "facturas_proveedores":
                    unbloquedFields = new List<string> { "Impreso", "NumControl", "CodTipoClasificacion", "CodTipoFactura", "CodProyecto", "CodParteTrabajo", "Referencia", "ReferenciaCertificacion", "DireccionFiscal", "CodigoPostalFiscal", "PoblacionFiscal", "ProvinciaFiscal", "TelefonoFiscal", "EmailFiscal", "Descripcion", "CodDireccion", "FechaExportacion", "IdUsuarioExportacion", "DocumentoInicial", "DocumentoFinal" };
                    break;
                case "fabricacion_ordenes":
                    unbloquedFields = new List<string> { "FechaPrevistaInicio", "FechaPrevistaCierre", "Referencia", "Observaciones" };
                    break;
                case "lineas":
                    unbloquedFields = new List<string> { "Nombre", "Descripcion", "DetalleImpresion", "Imprimir", "CodRefPromocional", "Referencia", "CodAgente1", "PorcAgente1", "CodAgente2", "PorcAgente2", "CodAgente3", "PorcAgente3" };

                    // With no specialType only the base list is returned. A note type adds fields:
                    // quotations gain the two date fields, and reserve or on-way changes gain the
                    // preparation quantities as well as those dates.
                    if (specialType != null) // by default don't lock fields
                    {
                        NoteType noteType = Notes.Type(specialType);

                        if (noteType.IsQuotation())
                        {
                            unbloquedFields.Add("FechaEntregaPrevista");
                            unbloquedFields.Add("FechaComprometida");
                        }
                        else if (noteType.IsReservesChange() || noteType.IsOnWayChange())
                        {
                            unbloquedFields.Add("CantidadAPreparar");
                            unbloquedFields.Add("CantidadPreparada");
                            unbloquedFields.Add("FechaEntregaPrevista");
                            unbloquedFields.Add("FechaComprometida");
                        }
                    }

                    break;
                case "lineas_logistica":
                    unbloquedFields = new List<string> { "NumBulto", "NumPale", "PackingList" };

                    if (specialType != null) // by default don't lock fields
                    {
                        // Only reserve or on-way changes add CantidadPreparada here. Quotations
                        // leave the logistics list at its base fields.
                        NoteType noteType = Notes.Type(specialType);

                        if (noteType.IsReservesChange() || noteType.IsOnWayChange())
                        {
                            unbloquedFields.Add("CantidadPreparada");
                        }
                    }

                    break;
                case "notas":
                    unbloquedFields = new List<string> { "Referencia", "Descripcion", "Observaciones", "Impreso", "CodSituacion", "CodResponsable", "CodAgencia", "CodTipoTransporte", "Conductor", "NIFConductor", "Matricula", "MatriculaRemolque", "CodPuerto", "CodIncoterms", "CodRuta", "FechaEntregaAgencia", "HoraEntregaAgencia", "FormaEnvio", "ObservacionesEntrega", "ContactoEntrega", "NombreEntrega", "SobreNombreEntrega", "DireccionEntrega", "CodigoPostalEntrega", "PoblacionEntrega", "ProvinciaEntrega", "CodPaisEntrega", "NIFEntrega", "TelefonoEntrega", "FaxEntrega", "EmailEntrega", "CodZonaEntrega", "CodContacto", "CodTipoClasificacion", "CodProyecto", "CodParteTrabajo", "CodOrigenComercial", "CodOportunidadComercial", "CodAgente1","PorcAgente1", "CodAgente2","PorcAgente2", "CodAgente3","PorcAgente3"};

                    if (specialType != null) // by default don't lock fields
                    {
                        // For the note header, quotations and reserve or on-way changes all add
                        // the same two date fields.
                        NoteType noteType = Notes.Type(specialType);

                        if (noteType.IsQuotation() ||
                            noteType.IsReservesChange() ||
                            noteType.IsOnWayChange())
                        {
                            unbloquedFields.Add("FechaEntregaPrevista");
                            unbloquedFields.Add("FechaComprometida");
                        }
                    }

                    break;
                case "proyectos_contratos_mtos_acciones":
                    unbloquedFields = new List<string> { "FechaPrevista", "TiempoPrevistoNormal", "TiempoPrevistoSinActividad", "Bloqueado", "Observaciones" };
                    break;
            }

            return unbloquedFields;
        }

        #region Sentence SQL

        public static string ReplaceTable(string expression, string tableOld, string tableNew)
        {
            try
            {
                // Replaces "old." and "[old]." with "[new].", ignoring case. The \b anchors keep
                // "OtrasNotas." from matching old "Notas". "Notas.Fecha > [notas].Id" with new
                // "N2" becomes "[N2].Fecha > [N2].Id". The table name is inserted into the pattern
                // unescaped.
                return Regex.Replace(expression, string.Format(@"(\b{0}\b\.)|(\[\b{0}\b\]\.)", tableOld), string.Format("[{0}].", tableNew), RegexOptions.IgnoreCase);
            }
            catch
            {
                // Any failure, such as a table name that forms an invalid pattern, returns the
                // expression unchanged instead of throwing.
                return expression;
            }
        }

        #endregion Sentence SQL

        #region Alias

        /// <summary>
        /// Elimina todos los corchetes "[" y "]" de la cadena
        /// </summary>
        public static string BracketsRemove(string text)
        {
            // Removes every bracket, not just the outer pair: "[Notas].[Fecha]" becomes
            // "Notas.Fecha". Null and empty strings are returned as given.
            if (!string.IsNullOrEmpty(text) && text.IndexOfAny(@"[]".ToCharArray()) != -1)
            {
                text = text.Replace("[", "");
                text = text.Replace("]", "");
            }

            return text;
        }

        /// <summary>
        /// Añade los corchetes "[" y "]" externos solo si la cadena no contiene ningún corchete
        /// </summary>
        public static string BracketsAdd(string text)
        {
            // Wraps only text that has no bracket at all, after trimming it: " Fecha " becomes
            // "[Fecha]". "[Fecha]" and "a]b" come back unchanged, and null or empty stays as is.
            if (!string.IsNullOrEmpty(text) && text.IndexOfAny(@"[]".ToCharArray()) == -1)
                text = "[" + text.Trim() + "]";

            return text;
        }

        /// <summary>
        /// Joins qualifier, name and alias as "qualifier.name AS alias", leaving out empty parts.
        /// GetAlias("Notas", "Fecha", "F", true) gives "[Notas].[Fecha] AS [F]".
        /// </summary>
        private static string GetAlias(string qualifier, string name, string alias = "", bool includeBrackets = false)
        {
            string result = null;

            if (includeBrackets)
                name = BracketsAdd(name);

            result = name;

            // An already bracketed qualifier such as "[Emp0001].[Notas]" contains brackets, so
            // BracketsAdd leaves it alone. Nested qualifiers therefore keep their per-part
            // brackets.
            if (!string.IsNullOrEmpty(qualifier))
            {
                if (includeBrackets)
                    qualifier = BracketsAdd(qualifier);

                result = qualifier + "." + result;
            }

            if (!string.IsNullOrEmpty(alias))
            {
                if (includeBrackets)
                    alias = BracketsAdd(alias);

                result = result + " AS " + alias;
            }

            return result;
        }

        /// <summary>
        /// Parses the text with GetDataFieldAlias and rebuilds it. The database and table are
        /// joined first and then used as the qualifier of the field, so "Emp0001.Notas.Fecha AS F"
        /// with brackets gives "[Emp0001].[Notas].[Fecha] AS [F]".
        /// </summary>
        public static string GetFieldAlias(string field, bool includeBrackets = false)
        {
            string result = null;

            DataFieldAlias data = GetDataFieldAlias(field);

            // For an expression with an alias only the alias survives: "SUM(Peso) AS Total"
            // returns "Total", or "[Total]" with brackets. Without an alias the expression text is
            // returned as parsed.
            if (IsExpression(data.Field))
            {
                if (string.IsNullOrEmpty(data.Alias))
                    result = data.Field;
                else
                    result = GetFieldAlias(data.Alias, includeBrackets);
            }
            else
            {
                result = GetAlias(data.Database, data.Table, string.Empty, includeBrackets);
                result = GetAlias(result, data.Field, data.Alias, includeBrackets);
            }
            
            return result;
        }

        public static string GetTableAlias(string database, string table, string alias = "", bool includeBrackets = false)
        {
            return GetAlias(database, table, alias, includeBrackets);
        }

        public static string GetFieldAlias(string table, string field, string alias = "", bool includeBrackets = false)
        {
            return GetAlias(table, field, alias, includeBrackets);
        }

        /// <summary>
        /// Wraps the expression in parentheses unless it already starts with "(" and ends with ")".
        /// "A+B" gives "(A+B) AS [Total]", while "(A)+(B)" is kept as written, giving "(A)+(B) AS
        /// [Total]".
        /// </summary>
        public static string GetExpressionAlias(string expression, string alias)
        {
            if (!expression.StartsWith("(") || !expression.EndsWith(")"))
                expression = "(" + expression + ")";

            expression = expression + " AS " + BracketsAdd(alias);

            return expression;
        }

        /// <summary>
        /// Escapes the LIKE wildcards so the text matches literally. "50%_a[" becomes
        /// "50[%][_]a[[]". A null expression throws.
        /// </summary>
        public static string GetLikeWithoutPattern(string expression)
        {
            // "[" must be escaped first. If it came later, the brackets added for "%" and "_"
            // would be escaped again, turning "[%]" into "[[]%]".
            expression = expression.Replace("[", "[[]");
            expression = expression.Replace("%", "[%]");
            expression = expression.Replace("_", "[_]");

            return expression;
        }

        /// <summary>
        /// Prefixes the table name with "_LINK_", so "Clientes" gives "_LINK_Clientes".
        /// </summary>
        public static string GetLinkAlias(string table)
        {
            return "_LINK_" + table;
        }

        /// <summary>
        /// Splits at the last " as ", ignoring case, then at the last '.'. "[Emp0001].[Notas] AS N"
        /// gives table "Notas" and alias "N". The database part keeps its text as written,
        /// including brackets, while table and alias lose theirs.
        /// </summary>
        public static DataTableAlias GetDataTableAlias(string tableAlias)
        {
            var data = new DataTableAlias();

            tableAlias = tableAlias.Trim();

            int index = tableAlias.LastIndexOf(" as ", StringComparison.OrdinalIgnoreCase);
            if (index > -1)
            {
                data.Alias = BracketsRemove(tableAlias.Substring(index + 4)).Trim();
                tableAlias = tableAlias.Substring(0, index);
            }

            index = tableAlias.LastIndexOf(".");

            if (index == -1)
                data.Table = BracketsRemove(tableAlias); // database = Emp0000 is implicit
            else
            {
                data.Database = tableAlias.Substring(0, index);
                data.Table = BracketsRemove(tableAlias.Substring(index + 1));
            }

            return data;
        }

        /// <summary>
        /// The alias is split off first at the last " as ". Text containing '(' or ')' is then kept
        /// whole as the field. Otherwise parts are peeled from the right: field, then table, then
        /// database, each without brackets.
        /// </summary>
        public static DataFieldAlias GetDataFieldAlias(string fieldAlias)
        {
            var data = new DataFieldAlias();

            fieldAlias = fieldAlias.Trim();

            int index = fieldAlias.LastIndexOf(" as ", StringComparison.OrdinalIgnoreCase);
            if (index > -1)
            {
                data.Alias = BracketsRemove(fieldAlias.Substring(index + 4)).Trim();
                fieldAlias = fieldAlias.Substring(0, index);
            }

            if (IsExpression(fieldAlias))
            {
                data.Field = fieldAlias;
            }
            else
            {
                index = fieldAlias.LastIndexOf(".");

                if (index == -1)
                    data.Field = BracketsRemove(fieldAlias); // table = Empresas is implicit
                else
                {
                    data.Field = BracketsRemove(fieldAlias.Substring(index + 1));
                    fieldAlias = fieldAlias.Substring(0, index);
                    index = fieldAlias.LastIndexOf(".");

                    if (index == -1)
                        data.Table = BracketsRemove(fieldAlias); // database = Emp0000 is implicit
                    else
                    {
                        data.Table = BracketsRemove(fieldAlias.Substring(index + 1));
                        fieldAlias = fieldAlias.Substring(0, index);
                        // Only the text before the first remaining dot becomes the database.
                        // "Emp0001.dbo.Notas.Fecha" yields database "Emp0001", table "Notas" and
                        // field "Fecha", and the "dbo" part is not stored.
                        index = fieldAlias.IndexOf(".");

                        if (index == -1)
                            data.Database = BracketsRemove(fieldAlias);
                        else
                            data.Database = BracketsRemove(fieldAlias.Substring(0, index));
                    }
                }
            }

            return data;
        }

        #endregion Alias

        #region Style & Format & Type

        /// <summary>
        /// Uses the current thread culture. The culture only affects the date-based patterns.
        /// </summary>
        public static string GetStyleFormat(TableFieldStyle style, byte? decimals = null)
        {
            return Utils.GetStyleFormat(style, CultureInfo.CurrentCulture, decimals);
        }

        public static string GetStyleFormat(TableFieldStyle style, CultureInfo culture, byte? decimals = null)
        {
            switch (style)
            {
                case TableFieldStyle.Byte:
                case TableFieldStyle.Short:
                case TableFieldStyle.Integer:
                case TableFieldStyle.Long:
                    // All integer styles return the zero-decimal integer pattern, whatever
                    // decimals value is passed.
                    if (decimals == null)
                        decimals = 0;
                    return Formats.NumberIntegerStandardPattern(0);
                case TableFieldStyle.Decimal:
                    // Decimal style defaults to 2 decimals when none is given, so
                    // GetStyleFormat(Decimal) and GetStyleFormat(Decimal, culture, 2) give the
                    // same pattern.
                    if (decimals == null)
                        decimals = 2;
                    return Formats.NumberDecimalStandardPattern(decimals.Value);
                case TableFieldStyle.Date:
                    return Formats.DatePattern(culture);
                case TableFieldStyle.TimeShort:
                    return Formats.TimeShortPattern();
                case TableFieldStyle.Time:
                    return Formats.TimePattern();
                case TableFieldStyle.DateTime:
                    return Formats.DateTimePattern(culture);
                case TableFieldStyle.DateTimeOffset:
                    return Formats.DateTimeOffsetPattern(culture);
                // Text, boolean and any other style have no pattern and return null, so callers
                // must handle a null format.
                default:
                    return null;
            }
        }

        /// <summary>
        /// An explicit field format always wins. Only an empty one is derived from the style.
        /// Integer fields pass their decimals or 0, and decimal fields pass their decimals or 2.
        /// </summary>
        public static string GetFieldFormat(TableField field, CultureInfo culture)
        {
            var format = field.Format;

            if (string.IsNullOrEmpty(format))
            {
                switch (Convert.ToCategoryData(field.DataType))
                {
                    case CategoryData.Integer:
                        format = GetStyleFormat(field.StyleType, culture, (byte)field.Decimals.GetValueOrDefault());
                        break;
                    case CategoryData.Decimal:
                        format = GetStyleFormat(field.StyleType, culture, (byte)field.Decimals.GetValueOrDefault(2));
                        break;
                    default:
                        format = GetStyleFormat(field.StyleType, culture);
                        break;
                }
            }

            return format;
        }

        /// <summary>
        /// Returns false when the expression already contains a subquery or aggregate keyword as a
        /// whole word. "SUM(Peso)" gives false and "Peso*2" gives true. "VARCHAR" does not count as
        /// "VAR" because of the \b anchors.
        /// </summary>
        public static bool SupportExpressionSummary(string expression)
        {
            return !Regex.IsMatch(expression, @"(\bSELECT\b)|(\bSUM\b)|(\bCOUNT\b)|(\bMAX\b)|(\bMIN\b)|(\bAVG\b)|(\bVAR\b)", RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Any '(' or ')' marks the text as an expression. The alias parsers use this to stop
        /// splitting on dots. A null value throws.
        /// </summary>
        public static bool IsExpression(string value)
        {
            return value.Contains("(") || value.Contains(")");
        }

        /// <summary>
        /// The same stored number means different things by data type. Boolean fields read it as a
        /// System.Drawing ContentAlignment, where 1 is TopLeft and gives Left. Other fields treat 1
        /// as Right and 2 as Center.
        /// </summary>
        public static ReportAlignmentType GetTypeReportAlignmentField(string type, object alignmentProperty)
        {
            int alignment = Convert.ValueToInt32(alignmentProperty);

            switch (Welvitia.Core.Convert.ToCategoryData(type))
            {
                case CategoryData.Boolean:
                    // Only the horizontal part of ContentAlignment matters. Top, middle and bottom
                    // variants of center and right collapse to Center and Right, and every other
                    // value falls back to Left.
                    switch ((ContentAlignment)alignment)
                    {
                        case ContentAlignment.TopCenter:
                        case ContentAlignment.MiddleCenter:
                        case ContentAlignment.BottomCenter:
                            return ReportAlignmentType.Center;
                        case ContentAlignment.TopRight:
                        case ContentAlignment.MiddleRight:
                        case ContentAlignment.BottomRight:
                            return ReportAlignmentType.Right;
                        default:
                            return ReportAlignmentType.Left;
                    }
                default:
                    switch (alignment)
                    {
                        case 1:
                            return ReportAlignmentType.Right;
                        case 2:
                            return ReportAlignmentType.Center;
                        default:
                            return ReportAlignmentType.Left;
                    }
            }
        }

        #endregion Style & Format & Type

        #region Modifiable

        #region Predefined Field

        /// <summary>
        /// Indica si la propiedad de campo predefinido se ha modificado
        /// </summary>
        /// <param name="editableProperty">Tipo de propiedad</param>
        /// <param name="rowConfig">Registro de la tabla: CFG_Tablas_campos</param>
        public static bool IsModifiedPropertyField(PredefinedFieldEditableProperties editableProperty, DataRow rowConfig)
        {
            // The enum value is the 1-based flag position in PropiedadesModificadas. A short or
            // empty flag string reports false and never throws for positive values.
            string modified = Welvitia.Core.Convert.ValueToString(rowConfig["PropiedadesModificadas"]);

            return IsModifiedPropertyIndex((int)editableProperty, modified);
        }

        /// <summary>
        /// Establece si la propiedad de campo predefinido se ha modificado
        /// </summary>
        /// <param name="editableProperty">Tipo de propiedad</param>
        /// <param name="isModified">True si se ha modificado</param>
        /// <param name="rowConfig">Registro de la tabla: CFG_Tablas_campos</param>
        public static void SetModifiedPropertyField(PredefinedFieldEditableProperties editableProperty, bool isModified, DataRow rowConfig)
        {
            // Reads the current flags, changes one position and writes the whole string back to
            // the row. Positions past the end are padded before the write.
            string modified = Welvitia.Core.Convert.ValueToString(rowConfig["PropiedadesModificadas"]);

            rowConfig["PropiedadesModificadas"] = SetModifiedPropertyIndex((int)editableProperty, isModified, modified);
        }

        #endregion Predefined Field

        #region Predefined Control

        /// <summary>
        /// Indica si la propiedad del control se ha modificado
        /// </summary>
        /// <param name="editableProperty">Tipo de propiedad</param>
        /// <param name="rowConfig">Registro de la tabla: CFG_Tablas_controles</param>
        public static bool IsModifiedPropertyControl(PredefinedControlEditableProperties editableProperty, DataRow rowConfig)
        {
            string modified = Welvitia.Core.Convert.ValueToString(rowConfig["PropiedadesModificadas"]);

            // Controls share the same "PropiedadesModificadas" format as fields, but index it with
            // PredefinedControlEditableProperties values.
            return IsModifiedPropertyIndex((int)editableProperty, modified);
        }

        /// <summary>
        /// Establece si la propiedad del control se ha modificado
        /// </summary>
        /// <param name="editableProperty">Tipo de propiedad</param>
        /// <param name="isModified">True si se ha modificado</param>
        /// <param name="rowConfig">Registro de la tabla: CFG_Tablas_controles</param>
        public static void SetModifiedPropertyControl(PredefinedControlEditableProperties editableProperty, bool isModified, DataRow rowConfig)
        {
            string modified = Welvitia.Core.Convert.ValueToString(rowConfig["PropiedadesModificadas"]);

            rowConfig["PropiedadesModificadas"] = SetModifiedPropertyIndex((int)editableProperty, isModified, modified);
        }

        #endregion Predefined Control

        #endregion Modifiable

        #region Links

        /// <summary>
        /// Keeps every column whose name Formats.IsPredefinedFieldName rejects, as a DataField with
        /// a null value. A table with only predefined columns gives an empty list, not null.
        /// </summary>
        public static List<DataField> GetExtendedFields(DataTable table)
        {
            List<DataField> customFields = new List<DataField>();

            foreach (DataColumn column in table.Columns)
            {
                if (!Formats.IsPredefinedFieldName(column.ColumnName))
                {
                    customFields.Add(new DataField(column.ColumnName, null, false));
                }
            }

            return customFields;
        }

        /// <summary>
        /// Finds comparisons of the form "alias.field = value" or "value = alias.field" and turns
        /// them into DataFields with typed values. A null condition, or one with no usable
        /// comparison, returns null rather than an empty list.
        /// </summary>
        public static List<DataField> GetLinkFieldsFromCondition(string tableAlias, string condition)
        {
            if (condition == null)
                return null;

            List<DataField> linkFields = new List<DataField>();
            string matchFields = "((" + tableAlias + @"\.)|(\[" + tableAlias + @"\]\.))(\[(?<field>\w+)\]|(?<field>\w+))"; // [Alias].[Campo], Alias.Campo, [Alias].Campo, Alias.[Campo]
            string matchValues = @"(?<value>('.*?')|((?![\()])\S)+)"; // sADSD, 'sADSD' -> only symbol (, ), 
            string matchSpaces = @"(()|(\s+))=(()|(\s+))"; // {value}={field}, {field}={value}, {value} = {field}
            // Either the field comes before the '=' and the value after it, or the other way
            // round. Both branches use the named groups "field" and "value". The table alias is
            // placed into the pattern unescaped.
            string map = "(" + matchFields + matchSpaces + matchValues + ")|(" + matchValues + matchSpaces + matchFields + ")";

            // Steps through every match in turn. For the condition "Notas.CodTipoNota='C' AND
            // [Notas].[Id] = 5" with alias "Notas", the fields CodTipoNota and Id are found.
            for (Match matchResult = Regex.Match(condition, map, RegexOptions.IgnoreCase | RegexOptions.Multiline); matchResult.Success; matchResult = matchResult.NextMatch())
            {
                string field = matchResult.Groups["field"].Value.Trim();
                string value = matchResult.Groups["value"].Value.Trim();

                // Quoted values keep the text between the quotes, so 'C' becomes "C". Values
                // wrapped in '#' are converted to a nullable DateTime.
                if (value.StartsWith("'") && value.EndsWith("'"))
                {
                    value = Strings.SubstringBetween(value, "'", "'");

                    linkFields.Add(new DataField(field, value, false));
                }
                else if (value.StartsWith("#") && value.EndsWith("#"))
                {
                    value = Strings.SubstringBetween(value, "#", "#");
                    linkFields.Add(new DataField(field, Convert.ValueToDateTimeNullable(value), false));
                }
                else if (Convert.ValueIsNumeric(value))
                {
                    value = value.Replace(".", ",");
                    linkFields.Add(new DataField(field, Convert.ValueToDecimalNullable(value), false));
                }
            }

            if (linkFields.Count == 0)
            {
                linkFields = null;
            }

            return linkFields;
        }

        #endregion Links

        #region Data

        public static TableFieldAlignment GetFieldAligmentByType(Type type)
        {
            // Integer and decimal categories are right-aligned. Every other category, including
            // dates and text, is left-aligned.
            switch (Convert.ToCategoryData(type))
            {
                case CategoryData.Integer:
                case CategoryData.Decimal:
                    return TableFieldAlignment.Right;
                default:
                    return TableFieldAlignment.Left;
            }
        }

        public static TableFieldAlignment GetFieldAligmentByType(string type)
        {
            return Utils.GetFieldAligmentByType(Convert.ToType(type));
        }

        /// <summary>
        /// Valida el número de registros de una consulta, si es superior al MAX_RECORDS_QUERY 
        /// establecido, indica que su procesamiento es posible que se demore mucho tiempo.
        /// </summary>
        /// <param name="data">Datos de la consulta</param>
        /// <returns>Descripcion del error</returns>
        public static string ValidateMaxRecordsOfQuery(DataTable data)
        {
            // Warns only when there are rows and the count reaches MAX_RECORDS_QUERY: 1000 rows
            // returns the resource message and 999 returns null.
            if (Data.ExistRows(data) == true && data.Rows.Count >= MAX_RECORDS_QUERY)
            {
                return Properties.Resources.ValidateMaxRecordsOfQuery;
            }

            return null;
        }

        #endregion Data

        #region Fechas

        /// <summary>
        /// Valida el rango de fechas.
        /// Devuelve null si todo es correcto.
        /// </summary>
        /// <param name="intervalDateStart">Primer dato de fecha de rango (fecha de inicio).</param>           
        /// <param name="intervalDateEnd">Segundo dato de fecha de rango (fecha de fin).
        /// Si el segundo dato es vacio se asigna el primer dato y continua la evaluación de fechas.</param>           
        /// <param name="dateStart">Dato a validar con fecha de inicio.</param>
        /// <param name="dateEnd">Dato a validar con fecha de fin.
        /// Si el segundo dato es vacio se asigna el primer dato y continua la evaluación de fechas.</param>
        /// <param name="textDatesOfContent">Texto asociado a las fechas primera y segunda de contenido.</param>           
        /// <param name="textDatesOfInterval">Texto asociado a las fechas primera y segunda de intervalo.</param>          
        /// <returns></returns>
        public static string ValidateIntervalDates(DateTime dateStart, DateTime dateEnd,
                                                   DateTime intervalDateStart, DateTime intervalDateEnd,
                                                   string textDatesOfContent = null, string textDatesOfInterval = null)
        {
            // Passes null times and turns off validateTimeWithInterval, so only the two date
            // comparisons can fail.
            return ValidateIntervalDates(dateStart, dateEnd, null, null,
                                         intervalDateStart, intervalDateEnd, null, null,
                                         textDatesOfContent, textDatesOfInterval, false, false);
        }

        /// <summary>
        /// Valida el rango de fechas con el rango de horas.
        /// Devuelve null si todo es correcto.
        /// </summary>
        /// <param name="intervalDateStart">Primer dato de fecha de rango (fecha de inicio).</param>           
        /// <param name="intervalDateEnd">Segundo dato de fecha de rango (fecha de fin).
        /// Si el segundo dato es vacio se asigna el primer dato y continua la evaluación de fechas.</param>
        /// <param name="intervalTimeStart">Primer dato de hora de rango (hora de inicio).</param>           
        /// <param name="intervalTimeEnd">Segundo dato de hora de rango (hora de fin).
        /// Si el segundo dato es vacio se asigna el primer dato y continua la evaluación de fechas.
        /// Si el segundo dato es anterior a el primer dato se convierte la fecha de fin en el dia siguiente a la fecha de inicio</param>           
        /// <param name="dateStart">Dato a validar con fecha de inicio.</param>
        /// <param name="dateEnd">Dato a validar con fecha de fin.
        /// Si el segundo dato es vacio se asigna el primer dato y continua la evaluación de fechas.</param>
        /// <param name="timeStart">Dato a validar hora de inicio.</param>
        /// <param name="timeEnd">Dato a validar hora de fin.
        /// Si los datos de horas son null <paramref name="validateTimeWithInterval"/> debería ser false, el control debe ser de tipo texto o no validado.</param>
        /// <param name="textDatesOfContent">Texto asociado a las fechas primera y segunda de contenido.</param>           
        /// <param name="textDatesOfInterval">Texto asociado a las fechas primera y segunda de intervalo.</param>
        /// <param name="validateTimeWithInterval">Validar sino se han metido datos de la hora siempre sean correctos para el intervalo.</param>
        /// <param name="validateTimeBetweenInterval">Validar los datos de contenido de hora están entre el intervalo.</param>
        /// <returns></returns>
        public static string ValidateIntervalDates(DateTime dateStart, DateTime dateEnd,
                                                   DateTime? timeStart, DateTime? timeEnd,
                                                   DateTime intervalDateStart, DateTime intervalDateEnd,
                                                   DateTime? intervalTimeStart, DateTime? intervalTimeEnd,
                                                   string textDatesOfContent = null, string textDatesOfInterval = null,
                                                   bool validateTimeWithInterval = true, bool validateTimeBetweenInterval = false)
        {
            bool validateOk = true;
            // Blank labels are replaced by the default resource texts before any check, so the
            // error message always has both labels filled in.
            if (string.IsNullOrWhiteSpace(textDatesOfContent)) textDatesOfContent = Core.Properties.Resources.ValidateDates_DatesOfContent;
            if (string.IsNullOrWhiteSpace(textDatesOfInterval)) textDatesOfInterval = Core.Properties.Resources.ValidateDates_DatesOfInterval;

            // The checks run in order and the first failure decides the result. Start before the
            // interval start, or end after the interval end, fails, comparing the values that
            // Convert.ValueToDate returns.
            if (Convert.ValueToDate(dateStart) < Convert.ValueToDate(intervalDateStart))
            {
                validateOk = false;
            }
            else if (Convert.ValueToDate(dateEnd) > Convert.ValueToDate(intervalDateEnd))
            {
                validateOk = false;
            }
            else if (intervalTimeStart != null && intervalTimeEnd != null && (timeStart == null || timeEnd == null))
            {
                // When the interval has both times but the content lacks one, the result depends
                // on the flag. With validateTimeWithInterval true the content fails; with false it
                // passes.
                validateOk = !validateTimeWithInterval;
            }
            else if (timeStart != null && timeEnd != null && intervalTimeStart != null && intervalTimeEnd != null)
            {
                // Start and end times are checked against the interval only when the content start
                // or end equals the interval's start or end exactly, using full DateTime equality.
                if (dateStart == intervalDateStart && Convert.ValueToDateTime(timeStart).TimeOfDay < Convert.ValueToDateTime(intervalTimeStart).TimeOfDay)
                {
                    validateOk = false;
                }
                else if (dateEnd == intervalDateEnd && Convert.ValueToDateTime(timeEnd).TimeOfDay > Convert.ValueToDateTime(intervalTimeEnd).TimeOfDay)
                {
                    validateOk = false;
                }
                else if (!validateTimeBetweenInterval)
                {
                    // This window check runs only when validateTimeBetweenInterval is false. An
                    // interval start later than its end means a window across midnight, such as
                    // 22:00 to 06:00.
                    if (Convert.ValueToDateTime(intervalTimeStart).TimeOfDay > Convert.ValueToDateTime(intervalTimeEnd).TimeOfDay)
                    {
                        // For a window across midnight only the gap between end and start is
                        // rejected. With 22:00 to 06:00, a start of 10:00 fails and a start of
                        // 23:00 passes.
                        if (Convert.ValueToDateTime(timeStart).TimeOfDay > Convert.ValueToDateTime(intervalTimeEnd).TimeOfDay && Convert.ValueToDateTime(timeStart).TimeOfDay < Convert.ValueToDateTime(intervalTimeStart).TimeOfDay)
                        {
                            validateOk = false;
                        }
                        else if (Convert.ValueToDateTime(timeEnd).TimeOfDay > Convert.ValueToDateTime(intervalTimeEnd).TimeOfDay && Convert.ValueToDateTime(timeEnd).TimeOfDay < Convert.ValueToDateTime(intervalTimeStart).TimeOfDay)
                        {
                            validateOk = false;
                        }
                    }
                    else
                    {
                        // For a normal window each content time must lie within it, bounds
                        // included. With 08:00 to 18:00, a start of 07:00 or an end of 18:30
                        // fails.
                        if (Convert.ValueToDateTime(timeStart).TimeOfDay < Convert.ValueToDateTime(intervalTimeStart).TimeOfDay || Convert.ValueToDateTime(timeStart).TimeOfDay > Convert.ValueToDateTime(intervalTimeEnd).TimeOfDay)
                        {
                            validateOk = false;
                        }
                        else if (Convert.ValueToDateTime(timeEnd).TimeOfDay < Convert.ValueToDateTime(intervalTimeStart).TimeOfDay || Convert.ValueToDateTime(timeEnd).TimeOfDay > Convert.ValueToDateTime(intervalTimeEnd).TimeOfDay)
                        {
                            validateOk = false;
                        }
                    }
                }
            }

            if (!validateOk)
            {
                // The content label comes first and the interval label second in the format
                // arguments.
                return string.Format(Core.Properties.Resources.ValidateDates_DatesMustBeInInterval, textDatesOfContent, textDatesOfInterval);
            }

            return null;
        }

        /// <summary>
        /// Valida el rango de fechas.
        /// Devuelve null si todo es correcto.
        /// </summary>
        /// <param name="dateStart">Primer dato de fecha de rango (fecha de inicio).</param>    
        /// <param name="textDateStart">Texto asociado a la fecha de inicio.</param>           
        /// <param name="dateEnd">Segundo dato de fecha de rango (fecha de fin).
        /// Si el segundo dato es vacio se asigna el primer dato y continua la evaluación de fechas.</param>
        /// <param name="textDateEnd">Texto asociado a la fecha de fin.</param>      
        /// <param name="timeStart">Dato a validar hora de inicio.</param>
        /// <param name="textTimeStart">Texto asociado a la hora de inicio.</param>       
        /// <param name="timeEnd">Dato a validar hora de fin.</param>
        /// <param name="textTimeEnd">Texto asociado a la hora de fin.</param>           
        /// <returns></returns>
        public static string ValidateRangeDates(DateTime dateStart, DateTime dateEnd,
                                                DateTime? timeStart = null, DateTime? timeEnd = null,
                                                string textDateStart = null, string textDateEnd = null, string textTimeStart = null, string textTimeEnd = null)
        {
            if (string.IsNullOrWhiteSpace(textDateStart)) textDateStart = Core.Properties.Resources.ValidateDates_DateStart;
            if (string.IsNullOrWhiteSpace(textDateEnd)) textDateEnd = Core.Properties.Resources.ValidateDates_DateEnd;
            if (string.IsNullOrWhiteSpace(textTimeStart)) textTimeStart = Core.Properties.Resources.ValidateDates_TimeStart;
            if (string.IsNullOrWhiteSpace(textTimeEnd)) textTimeEnd = Core.Properties.Resources.ValidateDates_TimeEnd;

            // Compares the full DateTime values, time of day included. An end before the start is
            // reported first, naming the end label before the start label.
            if (dateStart > dateEnd)
            {
                return string.Format(Core.Properties.Resources.ValidateDates_EndEqualOrLaterThanStart, textDateEnd, textDateStart);
            }
            else if (timeStart != null && timeEnd == null)
            {
                // Exactly one time set is an error that names the missing one as required. Both
                // null passes, and so does both set.
                return string.Format(Core.Properties.Resources.ValidateDates_Date2RequiredWithDate1, textTimeStart, textTimeEnd);
            }
            else if (timeStart == null && timeEnd != null)
            {
                return string.Format(Core.Properties.Resources.ValidateDates_Date2RequiredWithDate1, textTimeEnd, textTimeStart);
            }
            else if (timeEnd != null && dateStart.Date == dateEnd.Date && Convert.ValueToDateTime(timeStart).TimeOfDay >= Convert.ValueToDateTime(timeEnd).TimeOfDay)
            {
                // Reached only with both times set. On the same day the end must be strictly
                // later: 10:00 to 10:00, or 10:00 to 09:00, fails. On different days the times are
                // not compared.
                return string.Format(Core.Properties.Resources.ValidateDates_EndLaterThanStartOfDay, textTimeEnd, textTimeStart);
            }

            return null;
        }

        /// <summary>
        /// Validates if two dates are the same
        /// </summary>
        /// <param name="date1">Date 1</param>
        /// <param name="date2">Date 2</param>
        public static bool ValidateEqualDates(object date1, object date2)
        {
            // Both values go through Convert.ValueToDateTime, so objects such as DBNull or strings
            // are compared by their converted result.
            return ValidateEqualDates(Welvitia.Core.Convert.ValueToDateTime(date1), Welvitia.Core.Convert.ValueToDateTime(date2));
        }

        /// <summary>
        /// Validates if two dates are the same
        /// </summary>
        /// <param name="date1">Date 1</param>
        /// <param name="date2">Date 2</param>
        public static bool ValidateEqualDates(DateTime? date1, DateTime? date2)
        {
            // Two nulls count as equal and one null as different. Otherwise the converted values
            // must match exactly, time included.
            if (date1 == null && date2 == null)
            {
                return true;
            }
            else if (date1 == null || date2 == null)
            {
                return false;
            }
            else if (Welvitia.Core.Convert.ValueToDateTime(date1) == Convert.ValueToDateTime(date2))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Validates if two times are the same
        /// </summary>
        /// <param name="time1">Time 1</param>
        /// <param name="time2">Time 2</param>
        public static bool ValidateEqualTimes(object time1, object time2)
        {
            // Both values are turned into time values with the same flags as the DateTime?
            // overload, so either overload compares alike.
            return ValidateEqualTimes(Welvitia.Core.Convert.ValueToTime(time1, true, true), Welvitia.Core.Convert.ValueToTime(time2, true, true));
        }

        /// <summary>
        /// Validates if two times are the same
        /// </summary>
        /// <param name="time1">Time 1</param>
        /// <param name="time2">Time 2</param>
        public static bool ValidateEqualTimes(DateTime? time1, DateTime? time2)
        {
            if (time1 == null && time2 == null)
            {
                return true;
            }
            else if (time1 == null || time2 == null)
            {
                return false;
            }
            else
            {
                // Converts again after the null checks, because the conversion itself may yield
                // null. Two null results count as equal and one as different.
                DateTime? time1Date = Welvitia.Core.Convert.ValueToTime(time1, true, true);
                DateTime? time2Date = Welvitia.Core.Convert.ValueToTime(time2, true, true);

                if (time1Date == null && time2Date == null)
                {
                    return true;
                }
                else if (time1Date == null || time2Date == null)
                {
                    return false;
                }
                else if (time1Date == time2Date)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Validates overlap date 1 with data 2
        /// </summary>
        /// <param name="dateStart1">Start date 1</param>
        /// <param name="dateEnd1">End date 1</param>
        /// <param name="dateStart2">Start date 2</param>
        /// <param name="dateEnd2">End date 2</param>
        public static bool ValidateOverlapDates(DateTime dateStart1, DateTime dateEnd1,
                                                DateTime dateStart2, DateTime dateEnd2)
        {
            // With no times, each range covers whole days from 00:00:00 to 23:59:59.
            return ValidateOverlapDates(dateStart1, dateEnd1, null, null, dateStart2, dateEnd2, null, null);
        }

        /// <summary>
        /// Validates overlap date 1 with data 2
        /// </summary>
        /// <param name="dateStart1">Start date 1</param>
        /// <param name="dateEnd1">End date 1</param>
        /// <param name="timeStart1">Start time 1</param>
        /// <param name="timeEnd1">End time 1</param>
        /// <param name="dateStart2">Start date 2</param>
        /// <param name="dateEnd2">End date 2</param>
        /// <param name="timeStart2">Start time 2</param>
        /// <param name="timeEnd2">End time 2</param>
        public static bool ValidateOverlapDates(DateTime dateStart1, DateTime dateEnd1,
                                                DateTime? timeStart1, DateTime? timeEnd1,
                                                DateTime dateStart2, DateTime dateEnd2,
                                                DateTime? timeStart2, DateTime? timeEnd2)
        {
            bool overlap = false;

            // Missing times default to the full day, so an open start or end never narrows the
            // range.
            if (timeStart1 == null) timeStart1 = Welvitia.Core.Convert.ValueToTime("00:00:00", false, false);
            if (timeStart2 == null) timeStart2 = Welvitia.Core.Convert.ValueToTime("00:00:00", false, false);
            if (timeEnd1 == null) timeEnd1 = Welvitia.Core.Convert.ValueToTime("23:59:59", false, false);
            if (timeEnd2 == null) timeEnd2 = Welvitia.Core.Convert.ValueToTime("23:59:59", false, false);

            // Combines each date with its time to the second; milliseconds are dropped.
            dateStart1 = new DateTime(dateStart1.Year, dateStart1.Month, dateStart1.Day, Welvitia.Core.Convert.ValueToDateTime(timeStart1).Hour, Welvitia.Core.Convert.ValueToDateTime(timeStart1).Minute, Welvitia.Core.Convert.ValueToDateTime(timeStart1).Second);
            dateEnd1 = new DateTime(dateEnd1.Year, dateEnd1.Month, dateEnd1.Day, Welvitia.Core.Convert.ValueToDateTime(timeEnd1).Hour, Welvitia.Core.Convert.ValueToDateTime(timeEnd1).Minute, Welvitia.Core.Convert.ValueToDateTime(timeEnd1).Second);
            dateStart2 = new DateTime(dateStart2.Year, dateStart2.Month, dateStart2.Day, Welvitia.Core.Convert.ValueToDateTime(timeStart2).Hour, Welvitia.Core.Convert.ValueToDateTime(timeStart2).Minute, Welvitia.Core.Convert.ValueToDateTime(timeStart2).Second);
            dateEnd2 = new DateTime(dateEnd2.Year, dateEnd2.Month, dateEnd2.Day, Welvitia.Core.Convert.ValueToDateTime(timeEnd2).Hour, Welvitia.Core.Convert.ValueToDateTime(timeEnd2).Minute, Welvitia.Core.Convert.ValueToDateTime(timeEnd2).Second);

            // First gate: the combined ranges must touch, ends included. If they don't, the result
            // is false without looking at the time windows.
            if (dateStart1 <= dateEnd2 && dateEnd1 >= dateStart2)
            {
                // Each time window is built from the time values alone. A start not earlier than
                // its end is read as crossing midnight, so its end moves one day later.
                if (Welvitia.Core.Convert.ValueToDateTime(timeStart1).TimeOfDay < Welvitia.Core.Convert.ValueToDateTime(timeEnd1).TimeOfDay)
                {
                    dateStart1 = Welvitia.Core.Convert.ValueToDateTime(timeStart1);
                    dateEnd1 = Welvitia.Core.Convert.ValueToDateTime(timeEnd1);
                }
                else
                {
                    dateStart1 = Welvitia.Core.Convert.ValueToDateTime(timeStart1);
                    dateEnd1 = Welvitia.Core.Convert.ValueToDateTime(timeEnd1).AddDays(1);
                }

                if (Welvitia.Core.Convert.ValueToDateTime(timeStart2).TimeOfDay < Welvitia.Core.Convert.ValueToDateTime(timeEnd2).TimeOfDay)
                {
                    dateStart2 = Welvitia.Core.Convert.ValueToDateTime(timeStart2);
                    dateEnd2 = Welvitia.Core.Convert.ValueToDateTime(timeEnd2);
                }
                else
                {
                    dateStart2 = Welvitia.Core.Convert.ValueToDateTime(timeStart2);
                    dateEnd2 = Welvitia.Core.Convert.ValueToDateTime(timeEnd2).AddDays(1);
                }

                // Windows must overlap strictly. Days 1–5 at 08:00–12:00 against days 3–4 at
                // 12:00–14:00 pass the date gate, but 12:00 > 12:00 is false, so there is no
                // overlap. This holds when both time values carry the same date part.
                if (dateStart1 < dateEnd2 && dateEnd1 > dateStart2)
                {
                    overlap = true;
                }
            }

            return overlap;
        }

        #endregion Fechas

        #region Validaciones

        public static bool InvalidEmailChars(string emails)
        {
            // Returns true when any character falls outside the allowed set, and also for an empty
            // string. Space, '.', '@' and ';' are allowed, so several addresses can be given
            // together.
            return !Regex.IsMatch(emails, @"^[ .@;a-zA-Z0-9áéíóúÁÉÍÓÍñÑçÇ!#$%&'*+/=?^_`{|}~-]+$");
        }

        public static bool ValidateEmail(string emails)
        {
            // Blank input, or any disallowed character, fails before the per-address pattern is
            // tried.
            if (string.IsNullOrWhiteSpace(emails))
                return false;

            if (InvalidEmailChars(emails)) // Check invalid chars
                return false;

            // IN REGEX: (?:[a-zA-C0-9-]*[a-zA-Z0-9])? todo entre corchetes es como un OR (realmente son 5 rangos de caracteres aceptados a-z A-Z 0-9 - y espacio este último es bueno quitarlo para evitar errores)

            foreach (string email in emails.Split(';'))
            {
                if (!Regex.IsMatch(email, REGULAR_EXPRESSION_EMAIL))
                    return false; // email fail
            }

            return true;
        }

        #endregion Validaciones

        #region Predefined Menu

        public static bool IsModifiedPropertyMenu(PredefinedMenuEditableProperties editableProperty, DataRow rowConfig)
        {
            // Menus use the same 1-based flag string, indexed by PredefinedMenuEditableProperties
            // values.
            string modified = Welvitia.Core.Convert.ValueToString(rowConfig["PropiedadesModificadas"]);

            return IsModifiedPropertyIndex((int)editableProperty, modified);
        }

        public static void SetModifiedPropertyMenu(PredefinedMenuEditableProperties editableProperty, bool isModified, DataRow rowConfig)
        {
            string modified = Welvitia.Core.Convert.ValueToString(rowConfig["PropiedadesModificadas"]);

            rowConfig["PropiedadesModificadas"] = SetModifiedPropertyIndex((int)editableProperty, isModified, modified);
        }

        #endregion Predefined Menu

        #region Report & Forms

        #region Systems properties button

        public static PropertyDocumentType PropertyDocumentType(string codePropertyDocument)
        {
            // Accepts "C" or "P" in either case. Any other code throws NotImplementedException,
            // and a null code throws before the switch.
            switch (codePropertyDocument.ToUpper())
            {
                case "C":
                    return Welvitia.Core.PropertyDocumentType.Customer;
                case "P":
                    return Welvitia.Core.PropertyDocumentType.Supplier;
                default:
                    throw new NotImplementedException();
            }
        }

        public static string PropertyDocumentCode(PropertyDocumentType propertyType)
        {
            // Inverse of PropertyDocumentType: Customer maps to "C" and Supplier to "P". Any other
            // enum value throws.
            switch (propertyType)
            {
                case Welvitia.Core.PropertyDocumentType.Customer:
                    return "C";
                case Welvitia.Core.PropertyDocumentType.Supplier:
                    return "P";
                default:
                    throw new NotImplementedException();
            }
        }

        public static string PropertyDocumentSingularName(PropertyDocumentType propertyType)
        {
            // Localized singular names come from the resources. The plural method below follows
            // the same mapping and throws the same way.
            switch (propertyType)
            {
                case Welvitia.Core.PropertyDocumentType.Customer:
                    return Core.Properties.Resources.Customer;
                case Welvitia.Core.PropertyDocumentType.Supplier:
                    return Core.Properties.Resources.Supplier;
                default:
                    throw new NotImplementedException();
            }
        }

        public static string PropertyDocumentPluralName(PropertyDocumentType propertyType)
        {
            switch (propertyType)
            {
                case Welvitia.Core.PropertyDocumentType.Customer:
                    return Core.Properties.Resources.Customers;
                case Welvitia.Core.PropertyDocumentType.Supplier:
                    return Core.Properties.Resources.Suppliers;
                default:
                    throw new NotImplementedException();
            }
        }

        #endregion

        #region Reports

        /// <summary>
        /// Obtiene los nombres de archivo (sin ruta y sin extension) de los archivos .rpt de un directorio
        /// </summary>
        /// <param name="path">Ruta del fichero a leer</param>
        /// <param name="excludeFiles">Nombres de fichero a excluir</param>
        public static List<string> GetRptFiles(string path, List<string> excludeFiles = null)
        {
            List<string> fileNames = new List<string>();

            // A missing directory gives an empty list, not an exception.
            if (Directory.Exists(path))
            {
                var files = Directory.GetFiles(path, "*.rpt");
                for (int i = 0; i <= files.Length - 1; i++)
                {
                    string fileName = Path.GetFileNameWithoutExtension(files[i]);

                    // Names are compared without extension and ignoring case, so excluding
                    // "Factura" also drops "FACTURA.rpt". A null exclusion list keeps every file.
                    if (excludeFiles == null || !excludeFiles.Any(f => string.Equals(f, fileName, StringComparison.OrdinalIgnoreCase)))
                    {
                        fileNames.Add(fileName);
                    }
                }
            }

            return fileNames;
        }

        #endregion Reports

        #region Reports Form

        #region Fixed Report Form

        #region Fixed Report Form of Table

        public static bool ExistReportFormOfTable(string table)
        {
            // True only for the six tables that TypeReportFormOfTable maps; any other table gives
            // null, which counts as none.
            return !string.IsNullOrWhiteSpace(Utils.TypeReportFormOfTable(table));
        }

        /// <summary>
        /// Obtiene el tipo de formulario de informes asociado a una tabla (si es que existe)
        /// </summary>
        /// <param name="table">Tabla base de datos</param>
        public static string TypeReportFormOfTable(string table)
        {
            // Table names are matched lowercase. The result feeds TypeReportFormToTable, so
            // "facturas_clientes" goes to "facturas_cte" and comes back as "Facturas_Clientes".
            switch (Welvitia.Core.Convert.ValueToString(table).ToLower())
            {
                case "facturas_clientes":
                    return "facturas_cte";
                case "facturas_proveedores":
                    return "facturas_prv";
                case "vencimientos_cobros":
                    return "vtos_cte_doc";
                case "vencimientos_pagos":
                    return "vtos_prv_doc";
                case "fabricacion_ordenes":
                    return "fab_ordenes";
                case "partestrabajo":
                    return "partestrabajo";
            }

            return null;
        }

        #endregion Fixed Report Form of Table

        #region Fixed Report Form of Note Type

        public static string TypeReportFormToTable(string typeReport)
        {
            // Maps report form codes back to table names. Every note form, including the label
            // codes, maps to "Notas", and both the document and "rem" variants of due dates share
            // a table. Unknown or null codes give null.
            switch (typeReport?.ToLower())
            {
                case "notas_cte_pto":
                case "notas_cte_ped":
                case "notas_cte_alb":
                case "notas_cer":
                case "notas_prv_pto":
                case "notas_prv_ped":
                case "notas_prv_alb":
                case "notas_sal":
                case "notas_ent":
                case "notas_alm_exp":
                case "notas_alm_ped":
                case "notas_alm_alb":
                case "notas_inv":
                case "notas_eti_ent":
                case "notas_eti_sal":
                    return "Notas";
                case "facturas_cte":
                    return "Facturas_Clientes";
                case "facturas_prv":
                    return "Facturas_Proveedores";
                case "vtos_cte_doc":
                case "vtos_cte_rem":
                    return "Vencimientos_Cobros";
                case "vtos_prv_doc":
                case "vtos_prv_rem":
                    return "Vencimientos_Pagos";
                case "fab_ordenes":
                    return "Fabricacion_Ordenes";
                case "partestrabajo":
                    return "PartesTrabajo";
            }

            return null;
        }

        public static NoteType NoteSubprocessFormToNoteType(string subprocess)
        {
            // A valid note type code is converted directly. Any other text is treated as a process
            // name and resolved through NotesTools.ProcessToType.
            if (Notes.TypeIsValid(subprocess))
            {
                return Notes.Type(subprocess);
            }
            else
            {
                return NotesTools.ProcessToType(subprocess);
            }
        }

        public static NoteType? TypeReportFormToNoteType(string typeReport)
        {
            // Nullable result: unknown or null codes give null. "notas_eti_sal" shares the sales
            // order type, while "notas_eti_ent" has no case and gives null.
            switch (typeReport?.ToLower())
            {
                case "notas_cte_pto":
                    return NoteType.CustomerPreliminaryQuotationNote;
                case "notas_cte_ped":
                case "notas_eti_sal":
                    return NoteType.CustomerPreliminarySalesOrderNote;
                case "notas_cte_alb":
                    return NoteType.CustomerDeliveryNote;
                case "notas_cer":
                    return NoteType.CustomerCertification;
                case "notas_prv_pto":
                    return NoteType.SupplierPreliminaryPurchaseOrderNote;
                case "notas_prv_ped":
                    return NoteType.SupplierPreliminaryInvoiceNote;
                case "notas_prv_alb":
                    return NoteType.SupplierReceptionNote;
                case "notas_sal":
                    return NoteType.OutputNote;
                case "notas_ent":
                    return NoteType.InputNote;
                case "notas_inv":
                    return NoteType.InventoryNote;
                case "notas_alm_ped":
                    return NoteType.ForwardingSalesOrderNote;
                case "notas_alm_alb":
                    return NoteType.ForwardingDeliveryNote;
                case "notas_alm_exp":
                    return NoteType.CustomerExportNote;
            }

            return null;
        }

        #endregion Fixed Report Form of Note Type

        /// <summary>
        /// The Obsolete attribute has its error flag set, so any new call site outside obsolete
        /// code fails to compile.
        /// </summary>
        [Obsolete("It is recommended to use the ReportAndForm tool or use directly " +
            "Tools.GeneratorReport.GetFixedReportFormOfNoteType(noteType))", true)]
        public static bool ExistReportFormOfNoteType(NoteType noteType)
        {
            return !string.IsNullOrWhiteSpace(Utils.TypeReportFormOfNoteType(noteType));
        }

        [Obsolete("It is recommended to use the ReportAndForm tool or use directly " +
            "Tools.GeneratorReport.GetFixedReportFormOfNoteType(noteType))", true)]
        public static string TypeReportFormOfNoteType(NoteType noteType)
        {
            // Two pairs of note types share a form: both inventory types use "notas_inv" and both
            // export types use "notas_alm_exp". Unlisted types give an empty string, which the
            // Exist check treats like null.
            switch (noteType)
            {
                case NoteType.CustomerPreliminaryQuotationNote:
                    return "notas_cte_pto";
                case NoteType.CustomerPreliminarySalesOrderNote:
                    return "notas_cte_ped";
                case NoteType.CustomerDeliveryNote:
                    return "notas_cte_alb";
                case NoteType.CustomerCertification:
                    return "notas_cer";
                case NoteType.SupplierPreliminaryPurchaseOrderNote:
                    return "notas_prv_pto";
                case NoteType.SupplierPreliminaryInvoiceNote:
                    return "notas_prv_ped";
                case NoteType.SupplierReceptionNote:
                    return "notas_prv_alb";
                case NoteType.InputNote:
                    return "notas_ent";
                case NoteType.OutputNote:
                    return "notas_sal";
                case NoteType.ForwardingSalesOrderNote:
                    return "notas_alm_ped";
                case NoteType.ForwardingDeliveryNote:
                    return "notas_alm_alb";
                case NoteType.InventoryNote:
                case NoteType.InventoryRegularizationNote:
                    return "notas_inv";
                case NoteType.CustomerExportNote:
                case NoteType.SupplierExportNote:
                    return "notas_alm_exp";
                default:
                    return string.Empty;
            }
        }

        [Obsolete("It is recommended to use the ReportAndForm tool or use directly " +
           "Tools.GeneratorReport.GetFixedReportFormOfNoteType(noteType))", true)]
        public static string TypeReportLabelOfNoteType(NoteType noteType)
        {
            // Maps to label forms: customer order, delivery and output notes use "notas_eti_sal",
            // and the matching supplier and input notes use "notas_eti_ent".
            switch (noteType)
            {
                case NoteType.CustomerPreliminarySalesOrderNote:
                case NoteType.CustomerDeliveryNote:
                case NoteType.OutputNote:
                    return "notas_eti_sal";
                case NoteType.SupplierPreliminaryInvoiceNote:
                case NoteType.SupplierReceptionNote:
                case NoteType.InputNote:
                    return "notas_eti_ent";
                default:
                    return string.Empty;
            }
        }

        #endregion Fixed Report Form

        #endregion Reports Form

        #region Fixed Email Form

        #region Fixed Email Form of Table

        public static bool ExistEmailFormOfTable(string table)
        {
            return !string.IsNullOrWhiteSpace(Utils.TypeEmailFormOfTable(table));
        }

        /// <summary>
        /// Obtiene el tipo de formulario de informes asociado a una tabla (si es que existe)
        /// </summary>
        /// <param name="table">Tabla base de datos</param>
        public static string TypeEmailFormOfTable(string table)
        {
            // Only customer invoices have an email form. Null or any other table gives null, so
            // ExistEmailFormOfTable returns false for them.
            switch (table?.ToLower())
            {
                case "facturas_clientes":
                    return "facturas_cte";
            }

            return null;
        }

        #endregion Fixed Email Form of Table

        #region Fixed Email Form of Note Type

        public static bool ExistEmailFormOfNoteType(NoteType noteType)
        {
            return !string.IsNullOrWhiteSpace(Utils.TypeEmailFormOfNoteType(noteType));
        }

        public static string TypeEmailFormOfNoteType(NoteType noteType)
        {
            return null;
        }

        #endregion Fixed Email Form of Note Type

        #endregion Fixed Email Form
        #endregion Report & Forms

        #region Trazability

        public static DataSet CreateSchemaTraceability()
        {
            // Builds an empty two-table schema with no rows, which callers fill in. "PRM_Informe"
            // holds the article, warehouse, serial number and lot columns for the report, and
            // "Trazabilidad" holds one row per movement with in and out quantities and a running
            // total.
            DataSet trazability = new DataSet();

            DataTable tablePRM = trazability.Tables.Add("PRM_Informe");
            tablePRM.Columns.Add("CodArticulo", typeof(string));
            tablePRM.Columns.Add("Articulo", typeof(string));
            tablePRM.Columns.Add("CodAlmacen", typeof(string));
            tablePRM.Columns.Add("CodUdFisica", typeof(string));
            tablePRM.Columns.Add("NumSerie", typeof(string));
            tablePRM.Columns.Add("Lote", typeof(string));
            tablePRM.Columns.Add("Referencia", typeof(string));
            tablePRM.Columns.Add("Trazabilidad", typeof(string));
            tablePRM.Columns.Add("NumDecimales", typeof(int));

            DataTable table = trazability.Tables.Add("Trazabilidad");
            table.Columns.Add("NumOrden", typeof(int));
            table.Columns.Add("Nivel", typeof(int));
            table.Columns.Add("Descripcion", typeof(string));
            table.Columns.Add("Documento", typeof(string));
            table.Columns.Add("Fecha", typeof(DateTime));
            table.Columns.Add("EntradaAlmacen", typeof(string));
            table.Columns.Add("EntradaCantidad", typeof(decimal));
            table.Columns.Add("SalidaAlmacen", typeof(string));
            table.Columns.Add("SalidaCantidad", typeof(decimal));
            table.Columns.Add("Acumulado", typeof(decimal));
            table.Columns.Add("PesoUdBasica", typeof(decimal));
            table.Columns.Add("VolumenUdBasica", typeof(decimal));
            return trazability;
        }

        #endregion

        #region Labels / Etiquetas

        /// <summary>
        /// Returns a name and four SQL fragments without their keywords (no SELECT, FROM, WHERE or
        /// GROUP BY), so the caller must assemble them in the right clauses.
        /// </summary>
        public static (string nameProccess, string tableSentence, string selectSentence, string predicateSentence, string groupedSentence) GetSentenceShippingToAgencies()
        {
            StringBuilder tableSentence = new StringBuilder();
            StringBuilder selectSentence = new StringBuilder();
            StringBuilder predicateSentence = new StringBuilder();
            StringBuilder groupedSentence = new StringBuilder();

            // Columns outside the grouping are wrapped in MIN so each group yields one row, and
            // Bultos, Peso and Volumen are summed. Bracketed aliases such as [Rutas.Nombre] keep
            // dotted names in the result columns.
            selectSentence.Append("MIN(Notas.FechaEntrega) AS Fecha, Notas.CodAgencia, Notas.CodRuta, MIN(Rutas.Nombre) AS [Rutas.Nombre]");
            selectSentence.Append(", Notas.NombreEntrega AS Nombre, Notas.SobreNombreEntrega AS Sobrenombre, Notas.DireccionEntrega AS Direccion, MIN(Notas.CodigoPostalEntrega) AS CodigoPostal");
            selectSentence.Append(", Notas.PoblacionEntrega AS Poblacion, Notas.ProvinciaEntrega AS Provincia, Notas.CodPaisEntrega AS CodPais");
            selectSentence.Append(", MIN(Notas.NIFEntrega) AS NIF, MIN(Notas.TelefonoEntrega) AS Telefono, MIN(Paises.Nombre) AS [Paises.Nombre]");
            selectSentence.Append(", SUM(Notas.Bultos) AS Bultos, SUM(Notas.Peso) AS Peso, SUM(Notas.Volumen) AS Volumen");
            selectSentence.Append(", MIN(AgenciasTransporte.Nombre) AS [AgenciasTransporte.Nombre], MIN(AgenciasTransporte.Contacto) AS [AgenciasTransporte.Contacto]");
            selectSentence.Append(", MIN(AgenciasTransporte.Direccion) AS [AgenciasTransporte.Direccion], MIN(AgenciasTransporte.CodigoPostal) AS [AgenciasTransporte.CodigoPostal]");
            selectSentence.Append(", MIN(AgenciasTransporte.Poblacion) AS [AgenciasTransporte.Poblacion], MIN(AgenciasTransporte.Provincia) AS [AgenciasTransporte.Provincia]");
            selectSentence.Append(", MIN(AgenciasTransporte.CodPais) AS [AgenciasTransporte.CodPais],MIN(AgenciasTransporte_Paises.Nombre) AS [AgenciasTransporte.Paises.Nombre]");
            selectSentence.Append(", MIN(AgenciasTransporte.Telefono) AS [AgenciasTransporte.Telefono], MIN(AgenciasTransporte.Fax) AS [AgenciasTransporte.Fax]");
            selectSentence.Append(", MIN(AgenciasTransporte.CodFormulario) AS [AgenciasTransporte.CodFormulario]");
            selectSentence.Append(", MIN(Clientes.Nombre) AS [Clientes.Nombre], MIN(Clientes.ObservacionesEntrega) AS [Clientes.ObservacionesEntrega]");
            
            // Paises is joined twice: once for the delivery country and once, under the alias
            // AgenciasTransporte_Paises, for the agency's country. The INNER JOIN drops notes
            // whose customer has no match.
            tableSentence.Append("Notas LEFT JOIN Paises ON Notas.CodPaisEntrega = Paises.Codigo");
            tableSentence.Append(" INNER JOIN Clientes ON Notas.CodCliente = Clientes.Codigo");
            tableSentence.Append(" LEFT JOIN AgenciasTransporte ON Notas.CodAgencia = AgenciasTransporte.Codigo");
            tableSentence.Append(" LEFT JOIN Paises As AgenciasTransporte_Paises ON AgenciasTransporte_Paises.Codigo = AgenciasTransporte.CodPais");
            tableSentence.Append(" LEFT JOIN Rutas ON Notas.CodRuta = Rutas.Id");

            // Takes notes whose CodTipoNota is 'C' and that have either an agency or a route id
            // greater than zero.
            predicateSentence.Append("Notas.CodTipoNota='C' AND (Notas.CodAgencia IS NOT NULL OR Notas.CodRuta>0)");
            // Groups by agency, route, customer and the delivery address fields, so each distinct
            // destination per agency or route gives one row.
            groupedSentence.Append("Notas.CodAgencia, Notas.CodRuta, Notas.CodCliente, Notas.CodPaisEntrega, Notas.ProvinciaEntrega, Notas.PoblacionEntrega");
            groupedSentence.Append(", Notas.DireccionEntrega, Notas.SobreNombreEntrega, Notas.NombreEntrega");
            
            return ("Envios", tableSentence.ToString(), selectSentence.ToString(), predicateSentence.ToString(), groupedSentence.ToString());
        }

        #endregion Labels/Etiquetas

        #region Vectors

        private static string EvaluateMarkerDotNet(string content)
        {
            // Uses .NET balancing groups so nested braces stay inside one marker: in
            // "{C!if(a){b}}" the tag captures "if(a){b}". Unbalanced braces fail the
            // (?(Depth)(?!)) test and don't match.
            string markerPattern = @"({%MARKER%(?<%TAG%>(?>[^{}]+|{(?<Depth>)|}(?<-Depth>))*(?(Depth)(?!)))})";
            string matchVB = markerPattern.Replace("%MARKER%", "VB!").Replace("%TAG%", "netVB");
            string matchC = markerPattern.Replace("%MARKER%", "C!").Replace("%TAG%", "netC");

            // One pattern matches both "{VB!...}" and "{C!...}", ignoring case. Which named group
            // succeeded tells EvaluateCodeNet the language.
            Regex regex = new Regex(matchVB + "|" + matchC, RegexOptions.IgnoreCase | RegexOptions.Multiline);

            // Each marker is replaced by the text its code returns, and text outside markers stays
            // unchanged. Any exception from evaluation stops the whole replacement.
            return regex.Replace(content, new MatchEvaluator(EvaluateCodeNet));
        }

        private static string EvaluateCodeNet(System.Text.RegularExpressions.Match match)
        {
            // Code that contains "System.IO." in any case throws NotSupportedException before it
            // is compiled.
            if (match.Groups["netVB"].Success)
            {
                string code = match.Groups["netVB"].Value;

                if (code.IndexOf("System.IO.", StringComparison.OrdinalIgnoreCase) != -1){
                    throw new NotSupportedException("System.IO not supported");
                }

                var compiler = new Compiler();
                // Compiles the code as a VB function and, if there are no compiler errors, invokes
                // it and returns the result as a string through Convert.ValueToString.
                var result = compiler.PrecompileFunctionVB(code);
                if (result.Errors.Count == 0)
                {
                    return Convert.ValueToString(compiler.InvokeFunction());
                }
                else
                {
                    // Compiler errors are raised as one Exception whose message is the text
                    // Compiler.CompilerResultsToString returns.
                    throw new Exception(Compiler.CompilerResultsToString(result));
                }
            }
            else if (match.Groups["netC"].Success)
            {
                string code = match.Groups["netC"].Value;

                if (code.IndexOf("System.IO.", StringComparison.OrdinalIgnoreCase) != -1)
                {
                    throw new NotSupportedException("System.IO not supported");
                }

                var compiler = new Compiler();
                // The C# branch repeats the VB steps: the same "System.IO." rejection, then
                // compile, invoke and convert the result.
                var result = compiler.PrecompileFunctionCSharp(code);
                if (result.Errors.Count == 0)
                {
                    return Convert.ValueToString(compiler.InvokeFunction());
                }
                else
                {
                    throw new Exception(Compiler.CompilerResultsToString(result));
                }
            }
            else
            {
                // A match where neither group succeeded is returned unchanged, so the surrounding
                // content is kept as it was.
                return match.Value;
            }
        }

        #endregion Vectors
    }
}
