/*
 * xUnit tests for CalendarsInternal, built on a small calendar DataTable with a company row, an
 * employee E1 row and a machine M1 row. They check three things: the SQL fragments handed to the
 * query delegate, the WHERE condition built for each calendar kind, and how date ranges expand
 * into one detail row per day, including overlap warnings. Calendar() builds a new table on every
 * call, so a test can add rows or remove columns without affecting the others.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Welvitia.Core.Properties;
using Xunit;

namespace Welvitia.Core.Documents.Tests
{
	public class CalendarTests
	{
		/// <summary>
		/// Hours are stored as DateTime values on this day, so only the time of day counts; Day0
		/// itself stands for 00:00.
		/// </summary>
		static readonly DateTime Day0 = DateTime.MinValue;

		static DataTable Calendar()
		{
			var table = new DataTable("Calendarios");
			table.Columns.Add("Id", typeof(int));
			table.Columns.Add("FechaInicio", typeof(DateTime));
			table.Columns.Add("FechaFin", typeof(DateTime));
			// Two shifts per day; every row here leaves the second shift null.
			foreach (string hour in new[] { "HoraInicio1", "HoraFin1", "HoraInicio2", "HoraFin2" }) table.Columns.Add(hour, typeof(DateTime));
			table.Columns.Add("Prioridad", typeof(bool));
			table.Columns.Add("CodTipoCalendario", typeof(string));
			table.Columns.Add("CodEmpleado", typeof(string));
			table.Columns.Add("CodMaquina", typeof(string));
			table.Columns.Add("Anulado", typeof(bool));
			// Company: 1-5 March, 08:00-16:00; employee E1: 3 March, 10:00-14:00; machine M1: 10-12 March, 22:00-00:00.
			table.Rows.Add(1, new DateTime(2026, 3, 1), new DateTime(2026, 3, 5), Day0.AddHours(8), Day0.AddHours(16), null, null, false, null, null, null, false);
			// Values follow the column order: Id, start and end date, four hours, Prioridad, type
			// code, employee code, machine code, Anulado.
			table.Rows.Add(2, new DateTime(2026, 3, 3), new DateTime(2026, 3, 3), Day0.AddHours(10), Day0.AddHours(14), null, null, false, null, "E1", null, false);
			// The end hour is Day0, that is midnight, which the detail test reads as closing the
			// previous day.
			table.Rows.Add(3, new DateTime(2026, 3, 10), new DateTime(2026, 3, 12), Day0.AddHours(22), Day0, null, null, false, null, null, "M1", false);
			return table;
		}

		[Fact]
		public void GetTableCalendar_QueriesThroughDelegate()
		{
			// Captured by the lambda so the test can inspect the fragments GetTableCalendar
			// builds; the fifth delegate argument is ignored.
			string tables = null, fields = null, condition = null, order = null;
			DataTable source = Calendar();
			Data.GetDataTableDelegate query = (t, f, c, o, g) => { tables = t; fields = f; condition = c; order = o; return source; };

			var calendars = new CalendarsInternal();
			// Assert.Same shows the delegate's table is returned as it is; the extra field name
			// "Personal.Nombre" goes at the end of the field list.
			Assert.Same(source, calendars.GetTableCalendar(query, CalendarKind.Personnel, new DateTime(2026, 3, 1), new DateTime(2026, 3, 4), new List<string> { "E1", "E'2" }, false, "Personal.Nombre"));
			Assert.EndsWith("LEFT JOIN Maquinas ON Maquinas.Codigo = Calendarios.CodMaquina", tables);
			Assert.EndsWith("Calendarios_Tipos_Dia.Color AS [Calendarios_Tipos_Dia.Color], Personal.Nombre", fields);
			// Dates are written as #yyyy-MM-dd# and quotes in codes are doubled, so E'2 becomes
			// 'E''2'; a Personnel query keeps general rows, any typed row and rows of the listed
			// employees.
			Assert.Equal("#2026-03-01# <= Calendarios.FechaFin AND #2026-03-04# >= Calendarios.Fechainicio AND Calendarios.Anulado = 0"
				+ " AND ((Calendarios.CodTipoCalendario IS NULL AND Calendarios.CodEmpleado IS NULL AND Calendarios.CodMaquina IS NULL)"
				+ " OR Calendarios.CodTipoCalendario IS NOT NULL OR Calendarios.CodEmpleado IN ('E1','E''2'))", condition);
			Assert.Equal("Calendarios.FechaInicio, Calendarios.FechaFin", order);

			// A delegate that returns null makes the call throw a plain Exception with the
			// resource message.
			var ex = Assert.Throws<Exception>(() => calendars.GetTableCalendar((t, f, c, o, g) => null, CalendarKind.Generic, DateTime.Today, DateTime.Today));
			Assert.Equal(Resources.Calendar_ExceptionGetDataCalendar, ex.Message);
		}

		[Fact]
		public void GetCalendarCondition_ByKind()
		{
			var calendars = new CalendarsInternal();
			DateTime day = DateTime.Today;
			// Generic keeps only rows with no type, employee or machine, so the condition ends on
			// that group.
			Assert.EndsWith("Calendarios.CodMaquina IS NULL))", calendars.GetCalendarCondition(CalendarKind.Generic, day, day));
			Assert.EndsWith(" OR Calendarios.CodTipoCalendario IN ('T1'))", calendars.GetCalendarCondition(CalendarKind.TypeGeneric, day, day, new List<string> { "T1" }));
			// The true fifth argument leaves out the Anulado filter; with no codes given, any
			// machine row matches.
			string machine = calendars.GetCalendarCondition(CalendarKind.Machine, day, day, null, true);
			Assert.DoesNotContain("Anulado", machine);
			Assert.EndsWith(" OR Calendarios.CodTipoCalendario IS NOT NULL OR Calendarios.CodMaquina IS NOT NULL)", machine);
			// 9 is no defined kind and gives NotImplementedException.
			Assert.Throws<NotImplementedException>(() => calendars.GetCalendarCondition((CalendarKind)9, day, day));
		}

		[Fact]
		public void GenerateTableDetails_OneRowPerDayMostSpecificWins()
		{
			var calendars = new CalendarsInternal();
			DataTable detail = calendars.GenerateTableDetails(CalendarKind.Personnel, new DateTime(2026, 3, 1), new DateTime(2026, 3, 4), "T1", "E1", Calendar());
			// The company days are clipped to 1-4 March and 3 March goes to the employee's own entry.
			Assert.Equal(new[] { 1, 2, 4, 3 }, detail.Rows.Cast<DataRow>().Select(r => ((DateTime)r["Fecha"]).Day).ToArray());
			// Ids show the source row: company row 1 for days 1, 2 and 4, employee row 2 for day
			// 3, which comes last in the detail.
			Assert.Equal(new[] { 1, 1, 1, 2 }, detail.Rows.Cast<DataRow>().Select(r => (int)r["Id"]).ToArray());
			// Tipo is 0 for the company rows and 2 for the employee's own row.
			Assert.Equal(new[] { 0, 0, 0, 2 }, detail.Rows.Cast<DataRow>().Select(r => (int)r["Tipo"]).ToArray());
			// Every detail row carries the requested employee code, including the rows taken from
			// the company calendar.
			Assert.All(detail.Rows.Cast<DataRow>(), r => Assert.Equal("E1", r["CodEmpleado"]));

			// A shift ending at midnight ends the day before: 10-12 March gives days 10 and 11 for machine M1.
			DataTable machine = calendars.GenerateTableDetails(CalendarKind.Machine, new DateTime(2026, 3, 8), new DateTime(2026, 3, 31), null, "M1", Calendar());
			// Only row 3 applies: row 1 ends on 5 March, before the range, and row 2 belongs to an
			// employee.
			Assert.Equal(new[] { 10, 11 }, machine.Rows.Cast<DataRow>().Select(r => ((DateTime)r["Fecha"]).Day).ToArray());
		}

		[Fact]
		public void GenerateTableDetails_WarnsOfOverlappingShifts()
		{
			DataTable source = Calendar();
			// Id 4 gives E1 a 16:00-20:00 shift on 2 March, which starts exactly when the company
			// shift ends.
			source.Rows.Add(4, new DateTime(2026, 3, 2), new DateTime(2026, 3, 2), Day0.AddHours(16), Day0.AddHours(20), null, null, false, null, "E1", null, false);
			DataTable detail = new CalendarsInternal().GenerateTableDetails(CalendarKind.Personnel, new DateTime(2026, 3, 2), new DateTime(2026, 3, 3), null, "E1", source, true, true);
			// With all data kept, 3 March has the company 08-16 and the employee 10-14 shifts, which overlap;
			// 2 March's 16-20 only touches 08-16 and is no conflict.
			var warnings = detail.Rows.Cast<DataRow>().Where(r => !r.IsNull("Avisos")).ToDictionary(r => (int)r["Id"], r => (string)r["Avisos"]);
			// The dictionary is keyed by Id, so each source row warns at most once; rows 1 and 2
			// warn, row 4 does not.
			Assert.Equal(2, warnings.Count);
			// The warning formats the row's own hours as HH:mm through Calendar_Between.
			Assert.Equal(string.Format(Resources.Calendar_ScheduleConflict, string.Format(Resources.Calendar_Between, "08:00", "16:00")), warnings[1]);
			Assert.Equal(string.Format(Resources.Calendar_ScheduleConflict, string.Format(Resources.Calendar_Between, "10:00", "14:00")), warnings[2]);

			// A calendar read without the Anulado column is checked the same way.
			source.Columns.Remove("Anulado");
			// The same two warnings come without Anulado, so that column is not needed for the
			// check.
			detail = new CalendarsInternal().GenerateTableDetails(CalendarKind.Personnel, new DateTime(2026, 3, 2), new DateTime(2026, 3, 3), null, "E1", source, true, true);
			Assert.Equal(2, detail.Rows.Cast<DataRow>().Count(r => !r.IsNull("Avisos")));
		}
	}
}
