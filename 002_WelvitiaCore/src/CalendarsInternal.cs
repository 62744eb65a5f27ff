/*
 * Builds the SQL pieces (joins, columns, overlap condition) for reading calendar entries through a
 * caller-supplied query delegate, then expands the entries into one detail row per covered day.
 * GetTableCalendar joins the three builders into one query; GenerateTableDetails narrows the
 * result to one target (generic, calendar type, employee or machine) with a DataView filter. For
 * each day, the highest-ranked entry decides which entries produce rows. It can optionally mark
 * overlapping time slots on the same day in the Avisos column.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;

namespace Welvitia.Core
{
    /// <summary>
    /// Class with methods for making queries and generating the workday calendars of machines and personnel.
    /// </summary>
    public class CalendarsInternal
    {
        /// <summary>
        /// Builds the tables involved when querying the calendar tables.
        /// </summary>
        /// <returns>Tables involved when querying the calendar tables.</returns>
        public string GetCalendarTables()
        {
            StringBuilder str = new StringBuilder();

            // LEFT JOINs keep calendar entries that have no day type, employee or machine, which
            // is how generic entries are stored.
            str.Append("Calendarios LEFT JOIN Calendarios_Tipos_Dia ON Calendarios_Tipos_Dia.Codigo = Calendarios.CodTipoDia");
            str.Append(" LEFT JOIN Calendarios_Tipos ON Calendarios_Tipos.Codigo = Calendarios.CodTipoCalendario");
            str.Append(" LEFT JOIN Personal ON Personal.Codigo = Calendarios.CodEmpleado");
            str.Append(" LEFT JOIN Maquinas ON Maquinas.Codigo = Calendarios.CodMaquina");

            return str.ToString();
        }

        /// <summary>
        /// Constructs the fields to be obtained in a query at the mask of calendar tables.
        /// </summary>
        /// <param name="fieldsExtended">Extended fields that are also wanted to obtain.</param>
        /// <returns>Fields to be obtained in a query at the mask of calendar tables.</returns>
        public string GetCalendarFields(string fieldsExtended = null)
        {
            StringBuilder str = new StringBuilder();

            str.Append("Calendarios.Id, Calendarios.FechaInicio, Calendarios.FechaFin, Calendarios.Tiempo");
            str.Append(", Calendarios.HoraInicio1, Calendarios.HoraFin1, Calendarios.HoraInicio2, Calendarios.HoraFin2");
            str.Append(", Calendarios.CodTipoDia, Calendarios.Prioridad, Calendarios.Descripcion");
            str.Append(", Calendarios.CodTipoCalendario, Calendarios.CodEmpleado, Calendarios.CodMaquina");

            // The day-type columns get bracketed dotted aliases so they stay distinct from the
            // Calendarios columns, which come back under their bare names.
            str.Append(", Calendarios_Tipos_Dia.Nombre AS [Calendarios_Tipos_Dia.Nombre]");
            str.Append(", Calendarios_Tipos_Dia.TipoTratamiento AS [Calendarios_Tipos_Dia.TipoTratamiento]");
            str.Append(", Calendarios_Tipos_Dia.Color AS [Calendarios_Tipos_Dia.Color]");
            if (!string.IsNullOrWhiteSpace(fieldsExtended))
            {
                // A caller may pass extra fields with or without a leading comma; for example
                // "Personal.Nombre" becomes ", Personal.Nombre", while ", Personal.Nombre" is
                // appended unchanged.
                if (!fieldsExtended.TrimStart().StartsWith(","))
                {
                    str.Append(", ");
                }                
                str.Append(fieldsExtended);
            }

            return str.ToString();
        }

        /// <summary>
        /// Composes the condition for querying the calendar table on a certain date.
        /// </summary>
        /// <param name="calendarKind">Calendar kind.</param>
        /// <param name="dateStart">Date from.</param>
        /// <param name="dateEnd">Date to.</param>
        /// <param name="codes">List of codes to consider when composing the condition of the query. Value NULL for all codes. 
        /// In case of calendarKind = 2, a list of employee codes. In case of calendarKind = 3, a list of machine codes.</param>
        /// <param name="entriesCancelled">Enable cancelled entries of calendar table. Default value is NOT enabled.</param>
        /// <returns>Condition for querying the calendar table on a certain date.</returns>
        public string GetCalendarCondition(CalendarKind calendarKind, DateTime dateStart, DateTime dateEnd, List<string> codes = null, bool entriesCancelled = false)
        {
            StringBuilder str = new StringBuilder();

            // Standard interval-overlap test: an entry matches if it ends on or after the range
            // start and begins on or before the range end, so entries only partly inside the range
            // are still fetched.
            str.AppendFormat("{0} <= Calendarios.FechaFin AND {1} >= Calendarios.Fechainicio"
                , Data.ToSQLDate(dateStart, "yyyy-MM-dd", "#", true)
                , Data.ToSQLDate(dateEnd, "yyyy-MM-dd", "#", true));

            if (!entriesCancelled)
            {
                str.Append(" AND Calendarios.Anulado = 0");
            }

            // Generic entries (no type, employee or machine) are always included; each kind below
            // only widens this with extra OR branches before the closing parenthesis.
            str.Append(" AND ((Calendarios.CodTipoCalendario IS NULL AND Calendarios.CodEmpleado IS NULL AND Calendarios.CodMaquina IS NULL)");

            switch (calendarKind)
            {
                case CalendarKind.Generic:
                    break;
                case CalendarKind.TypeGeneric:
                    if (codes == null)
                    {
                        str.Append(" OR Calendarios.CodTipoCalendario IS NOT NULL");
                    }
                    else
                    {
                        str.AppendFormat(" OR Calendarios.CodTipoCalendario IN ({0})", Data.ToSQLValues(codes));
                    }
                    break;
                // Personnel and machine queries include every calendar-type entry regardless of
                // codes; only the employee or machine column is restricted by the list.
                case CalendarKind.Personnel:
                    str.Append(" OR Calendarios.CodTipoCalendario IS NOT NULL");
                    if (codes == null)
                    {
                        str.Append(" OR Calendarios.CodEmpleado IS NOT NULL");
                    }
                    else
                    {
                        str.AppendFormat(" OR Calendarios.CodEmpleado IN ({0})", Data.ToSQLValues(codes));
                    }
                    break;
                case CalendarKind.Machine:
                    str.Append(" OR Calendarios.CodTipoCalendario IS NOT NULL");
                    if (codes == null)
                    {
                        str.Append(" OR Calendarios.CodMaquina IS NOT NULL");
                    }
                    else
                    {
                        str.AppendFormat(" OR Calendarios.CodMaquina IN ({0})", Data.ToSQLValues(codes));
                    }
                    break;
                default:
                    // Any CalendarKind value not handled above aborts the build rather than
                    // returning an unrestricted condition.
                    throw new NotImplementedException(Properties.Resources.Calendar_InvalidKindCalendar);
            }

            str.Append(")");

            return str.ToString();
        }

        /// <summary>
        /// Queries the calendar table from the handled database.
        /// </summary>
        /// <param name="methodGetDataTable">Delegate for obtaining a data table from a SELECT command or table in a database.</param>
        /// <param name="calendarKind">Calendar kind.</param>
        /// <param name="dateStart">Date from.</param>
        /// <param name="dateEnd">Date to.</param>
        /// <param name="codes">List of codes to consider when composing the condition of the query. Value NULL for all codes. 
        /// In case of calendarKind = 2, a list of employee codes. In case of calendarKind = 3, a list of machine codes.</param>
        /// <param name="entriesCancelled">Enable cancelled entries of calendar table. Default value is NOT enabled.</param>
        /// <param name="fieldsExtended">Extended fields that are also wanted to obtain.</param>
        /// <returns>Results of query from calendar table.</returns>
        public DataTable GetTableCalendar(Data.GetDataTableDelegate methodGetDataTable
            , CalendarKind calendarKind, DateTime dateStart, DateTime dateEnd, List<string> codes = null
            , bool entriesCancelled = false, string fieldsExtended = null)
        {
            // Rows are ordered by start then end date; the final null argument is passed through
            // to the delegate as-is.
            DataTable table = methodGetDataTable(GetCalendarTables(), GetCalendarFields(fieldsExtended), GetCalendarCondition(calendarKind, dateStart, dateEnd, codes, entriesCancelled), "Calendarios.FechaInicio, Calendarios.FechaFin", null);

            // A null table from the delegate is reported as an exception, so callers always get a
            // table back.
            if (table == null) throw new Exception(Properties.Resources.Calendar_ExceptionGetDataCalendar);

            return table;
        }

        /// <summary>
        /// Generates the table of workday calendars from the results of query from calendar table.
        /// </summary>
        /// <param name="calendarKind">Calendar kind.</param>
        /// <param name="dateStart">Date from of calendar table.</param>
        /// <param name="dateEnd">Date to of calendar table.</param>
        /// <param name="calendarCode">Code of calendar type: CodMaquina or CodEmpleado or CodTipoCalendario</param>
        /// <param name="dataCode">Code: Code of machine o Code of personnel o null</param>
        /// <param name="dataCalendar">Results of query from calendar table.</param>
        /// <param name="warningOfConflicts">Enable warning of conflicts verification.</param>
        public DataTable GenerateTableDetails(CalendarKind calendarKind, DateTime dateStart, DateTime dateEnd, string calendarCode, string dataCode
            , DataTable dataCalendar, bool warningOfConflicts = false, bool createAllData = false)
        {
            DataTable detail = null;
            // DataView filter (bare column names, no table prefix) that selects generic entries;
            // each kind ORs its own code onto it.
            string filter = "(CodTipoCalendario IS NULL AND CodEmpleado IS NULL AND CodMaquina IS NULL)";

            switch (calendarKind)
            {
                case CalendarKind.Generic:
                    detail = GenerateTableDetails(dateStart, dateEnd, dataCalendar, filter, warningOfConflicts, createAllData);
                    break;
                case CalendarKind.TypeGeneric:
                    // After expansion every row is stamped with the requested calendar code, so
                    // rows that came from generic entries also carry that code.
                    detail = GenerateTableDetails(dateStart, dateEnd, dataCalendar, string.Format("{0} OR (CodTipoCalendario={1})", filter, Data.ToSQLString(calendarCode, true)), warningOfConflicts, createAllData);
                    foreach (DataRow row in detail.Rows)
                    {
                        row["CodTipoCalendario"] = calendarCode;
                    }
                    break;
                case CalendarKind.Personnel:
                    // The employee code overwrites CodEmpleado on all generated rows, including
                    // those taken from generic and type entries.
                    detail = GenerateTableDetails(dateStart, dateEnd, dataCalendar, string.Format("{0} OR (CodTipoCalendario={1}) OR (CodEmpleado={2})", filter, Data.ToSQLString(calendarCode, true), Data.ToSQLString(dataCode, true)), warningOfConflicts, createAllData);
                    foreach (DataRow row in detail.Rows)
                    {
                        row["CodEmpleado"] = dataCode;
                    }
                    break;
                case CalendarKind.Machine:
                    detail = GenerateTableDetails(dateStart, dateEnd, dataCalendar, string.Format("{0} OR (CodTipoCalendario={1}) OR (CodMaquina={2})", filter, Data.ToSQLString(calendarCode, true), Data.ToSQLString(dataCode, true)), warningOfConflicts, createAllData);
                    foreach (DataRow row in detail.Rows)
                    {
                        row["CodMaquina"] = dataCode;
                    }
                    break;
            }

            // A CalendarKind outside the four cases leaves detail as null.
            return detail;
        }

        /// <summary>
        /// Applies the row filter as a DataView sorted by start and end date; a null source table
        /// yields null.
        /// </summary>
        private DataTable GenerateTableDetails(DateTime dateStart, DateTime dateEnd, DataTable dataCalendar, string condition, bool warningOfConflicts = false, bool createAllData = false)
        {
            if (dataCalendar != null)
                return GenerateTableDetails(dateStart, dateEnd, new DataView(dataCalendar, condition, "FechaInicio, FechaFin", DataViewRowState.CurrentRows), warningOfConflicts, createAllData);
            else
                return null;
        }

        /// <summary>
        /// Expands each entry in the view into one row per day inside the requested range, adding
        /// Tipo (calendar kind), Fecha (the day) and Avisos (conflict text) columns.
        /// </summary>
        private DataTable GenerateTableDetails(DateTime dateStart, DateTime dateEnd, DataView dataCalendar, bool warningOfConflicts = false, bool createAllData = false)
        {
            // Clone copies only the schema, so the result starts empty with the same columns as
            // the query result.
            DataTable datailDataTable = dataCalendar.Table.Clone();
            datailDataTable.TableName = "Calendarios";
            datailDataTable.Columns.Add("Tipo", typeof(int));
            datailDataTable.Columns.Add("Fecha", typeof(DateTime));
            datailDataTable.Columns.Add("Avisos", typeof(string));

            DateTime dateCalendarStart;
            DateTime dateCalendarEnd;
            DateTime dateDetail;
            foreach (DataRowView rowCalendar in dataCalendar)
            {
                dateCalendarStart = Convert.ValueToDate(rowCalendar["FechaInicio"]);
                dateCalendarEnd = Convert.ValueToDate(rowCalendar["FechaFin"]);

                // An entry whose first period ends at midnight does not occupy its final date, so
                // its end date is pulled back one day.
                if (!rowCalendar.Row.IsNull("HoraFin1") && Convert.ValueToTime(rowCalendar["HoraFin1"], false, false) == Convert.ValueToTime("12:00:00 AM", false, false))
                {
                    dateCalendarEnd = dateCalendarEnd.AddDays(-1);
                }

                // Clip the entry to the requested range; if clipping leaves the end before the
                // start, Days is negative and the loop below adds nothing.
                if (dateCalendarStart < dateStart) dateCalendarStart = dateStart;
                if (dateCalendarEnd > dateEnd) dateCalendarEnd = dateEnd;

                // Inclusive loop: an entry clipped to days 3..5 gives i = 0, 1, 2 and therefore
                // three rows.
                for (int i = 0; i <= dateCalendarEnd.Subtract(dateCalendarStart).Days; i++)
                {
                    dateDetail = dateCalendarStart.AddDays(i);
                    // createAllData skips the priority contest and emits a row for every covered
                    // day of every entry.
                    if (createAllData || AllowCreateDetail(dateDetail, rowCalendar.Row, dataCalendar))
                        CreateDetail(dateDetail, rowCalendar.Row, datailDataTable);
                }
            }

            // Conflict checking only runs when requested and at least one detail row was produced.
            if (warningOfConflicts && Data.ExistRows(datailDataTable))
                VerifyConflicts(dateStart, dateEnd, datailDataTable);

            return datailDataTable;
        }

        /// <summary>
        /// Decides whether rowCalendar may produce a row for dateDetail by finding the top-ranked
        /// entry that applies to the same day and the same filtered target.
        /// </summary>
        private bool AllowCreateDetail(DateTime dateDetail, DataRow rowCalendar, DataView dataCalendar)
        {
            StringBuilder condition = new StringBuilder();
            // Entries with no start date always apply; otherwise the day must fall inside the
            // entry, but not on its last day when HoraFin1 equals the DateTime.MinValue time.
            condition.Append(string.Format("((FechaInicio IS NULL) OR (FechaInicio <= {0} AND FechaFin >= {0} AND NOT (FechaFin = {0} AND HoraFin1 is not null AND HoraFin1 = {1})))", Data.ToDataViewDate(dateDetail), Data.ToDataViewDateTime(DateTime.MinValue)));
            if (dataCalendar.Table.Columns.Contains("Anulado")) condition.Append(" AND Anulado=0");
            // Reusing the view's own filter restricts the contest to the entries of the current
            // target, such as generic plus one machine.
            if (!string.IsNullOrEmpty(dataCalendar.RowFilter))
                condition.Append(string.Format(" AND ({0})", dataCalendar.RowFilter));

            // Ranking puts higher Prioridad first; within equal priority, DataView sorts nulls
            // lowest, so with DESC a machine-specific entry outranks an employee entry, which
            // outranks a type entry, which outranks a generic one.
            DataView details = new DataView(dataCalendar.Table, condition.ToString(), "Prioridad DESC, CodMaquina DESC, CodEmpleado DESC, CodTipoCalendario DESC", DataViewRowState.CurrentRows);

            // With no competing entry the row is allowed. Otherwise it is allowed only if it
            // matches the winner's priority flag and calendar kind, so several entries of the
            // winning kind and priority can all emit rows for the same day.
            if (details.Count == 0) return true;
            else return
                    Convert.ValueToBoolean(details[0]["Prioridad"]) == Convert.ValueToBoolean(rowCalendar["Prioridad"])
                    &&
                    Calendars.ToCalendarKind(details[0].Row) == Calendars.ToCalendarKind(rowCalendar);
        }

        /// <summary>
        /// Copies the entry's values into a new detail row and records the calendar kind as an
        /// integer plus the day it covers.
        /// </summary>
        private void CreateDetail(DateTime dateDetail, DataRow rowCalendar, DataTable dataDetails)
        {
            DataRow row = dataDetails.NewRow();
            Data.CopyRow(rowCalendar, row);
            row["Tipo"] = System.Convert.ToInt32(Calendars.ToCalendarKind(rowCalendar));
            row["Fecha"] = dateDetail;
            dataDetails.Rows.Add(row);
        }

        /// <summary>
        /// Walks every day from dateStart to dateEnd and, for each non-cancelled detail row on that
        /// day, compares its one or two time periods with those of every other row.
        /// </summary>
        private void VerifyConflicts(DateTime dateStart, DateTime dateEnd, DataTable dataDetails)
        {
            // do/while runs the first day even if dateStart is already past dateEnd.
            do
            {
                DataView details = new DataView(dataDetails, (dataDetails.Columns.Contains("Anulado") ? string.Format("Anulado = {0} AND ", Data.ToDataViewBoolean(false)) : "") + string.Format("Fecha={0}", Data.ToDataViewDate(dateStart)), null, DataViewRowState.CurrentRows);
                bool hasConflict1 = false;
                bool hasConflict2 = false;

                foreach (DataRowView rowOut in details)
                {
                    // Flags reset per outer row only, so they accumulate across all other rows:
                    // flag 1 means the first period clashes with something, flag 2 means the
                    // second period does.
                    hasConflict1 = false;
                    hasConflict2 = false;

                    foreach (DataRowView rowIn in details)
                    {
                        // A row is never compared with itself; rows are told apart by their Id
                        // value.
                        if (Convert.ValueToInt32(rowOut["Id"]) != Convert.ValueToInt32(rowIn["Id"]))
                        {
                            if (!hasConflict1)
                                hasConflict1 = ExistConflict(Convert.ValueToDateTime(rowOut["HoraInicio1"]), Convert.ValueToDateTime(rowOut["HoraFin1"]),
                                                             Convert.ValueToDateTime(rowIn["HoraInicio1"]), Convert.ValueToDateTime(rowIn["HoraFin1"]));

                            if (!hasConflict1 && !rowIn.Row.IsNull("HoraInicio2"))
                                hasConflict1 = ExistConflict(Convert.ValueToDateTime(rowOut["HoraInicio1"]), Convert.ValueToDateTime(rowOut["HoraFin1"]),
                                                             Convert.ValueToDateTime(rowIn["HoraInicio2"]), Convert.ValueToDateTime(rowIn["HoraFin2"]));

                            if (!hasConflict2 && !rowOut.Row.IsNull("HoraInicio2"))
                                hasConflict2 = ExistConflict(Convert.ValueToDateTime(rowOut["HoraInicio2"]), Convert.ValueToDateTime(rowOut["HoraFin2"]),
                                                             Convert.ValueToDateTime(rowIn["HoraInicio1"]), Convert.ValueToDateTime(rowIn["HoraFin1"]));

                            if (!hasConflict2 && !rowOut.Row.IsNull("HoraInicio2") && !rowIn.Row.IsNull("HoraInicio2"))
                                hasConflict2 = ExistConflict(Convert.ValueToDateTime(rowOut["HoraInicio2"]), Convert.ValueToDateTime(rowOut["HoraFin2"]),
                                                             Convert.ValueToDateTime(rowIn["HoraInicio2"]), Convert.ValueToDateTime(rowIn["HoraFin2"]));

                            // Stop scanning once nothing more can be learned: both periods already
                            // clash, or the only period clashes.
                            if (hasConflict1 && hasConflict2)
                            {
                                break;
                            }

                            if (hasConflict1 && rowOut.Row.IsNull("HoraInicio2"))
                            {
                                break;
                            }
                        }
                    }

                    // The warning lists both periods when both clash, otherwise just the clashing
                    // one.
                    if (hasConflict1 && hasConflict2)
                        rowOut["Avisos"] = string.Format(Welvitia.Core.Properties.Resources.Calendar_ScheduleConflict
                                                , Calendars.ToString(Convert.ValueToDateTime(rowOut["HoraInicio1"]), Convert.ValueToDateTime(rowOut["HoraFin1"]), Convert.ValueToDateTime(rowOut["HoraInicio2"]), Convert.ValueToDateTime(rowOut["HoraFin2"])));
                    else if (hasConflict1)
                        rowOut["Avisos"] = string.Format(Welvitia.Core.Properties.Resources.Calendar_ScheduleConflict
                                                , Calendars.ToString(Convert.ValueToDateTime(rowOut["HoraInicio1"]), Convert.ValueToDateTime(rowOut["HoraFin1"])));
                    else if (hasConflict2)
                        rowOut["Avisos"] = string.Format(Welvitia.Core.Properties.Resources.Calendar_ScheduleConflict
                                                , Calendars.ToString(Convert.ValueToDateTime(rowOut["HoraInicio2"]), Convert.ValueToDateTime(rowOut["HoraFin2"])));
                }

                // Dates advance by whole days, so dateStart should carry no time part for the
                // Fecha filter to match.
                dateStart = dateStart.AddDays(1);
            }
            while (dateStart <= dateEnd);
        }

        /// <summary>
        /// Converts the nullable times with Convert.ValueToDateTime and defers to the DateTime
        /// overload.
        /// </summary>
        private bool ExistConflict(DateTime? timeStart1, DateTime? timeEnd1, DateTime? timeStart2, DateTime? timeEnd2)
        {
            return ExistConflict(Convert.ValueToDateTime(timeStart1), Convert.ValueToDateTime(timeEnd1), Convert.ValueToDateTime(timeStart2), Convert.ValueToDateTime(timeEnd2));
        }

        private bool ExistConflict(DateTime timeStart1, DateTime timeEnd1, DateTime timeStart2, DateTime timeEnd2)
        {
            // A period whose start and end are both DateTime.MinValue is treated as overlapping
            // anything.
            if (timeStart1 == DateTime.MinValue && timeEnd1 == DateTime.MinValue) return true;
            if (timeStart2 == DateTime.MinValue && timeEnd2 == DateTime.MinValue) return true;

            // An end at MinValue, or an end not after the start, is read as running past midnight,
            // so the end moves to the next day; for example 22:00–06:00 becomes 22:00 to 06:00
            // next day and clashes with 23:00–23:30.
            if (timeEnd1 == DateTime.MinValue || timeStart1 >= timeEnd1) timeEnd1 = Convert.ValueToDateTime(timeEnd1).AddDays(1);
            if (timeEnd2 == DateTime.MinValue || timeStart2 >= timeEnd2) timeEnd2 = Convert.ValueToDateTime(timeEnd2).AddDays(1);

            // Half-open overlap test: 08:00–12:00 and 12:00–14:00 only touch (12:00 > 12:00 is
            // false), so they do not conflict.
            return timeStart1 < timeEnd2 && timeEnd1 > timeStart2;
        }
    }
}
