/*
 * Tests the conversion of work orders between the entity tree and DataSet rows, and the row
 * validators. ToWorkOrder fills the tables built by Schema from a WorkOrder, linking children to
 * parents by ids, and reads a WorkOrder back from them. The validators check a header's dates and
 * times, then each team, asset, service, product and evaluation row against the header. They
 * normalise values in place and throw HandledException with a resource message when a rule is
 * broken.
 */
using System;
using System.Data;
using System.Linq;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Models;
using Welvitia.Core.Properties;
using Xunit;
using static Welvitia.Core.ServicesInternal;

namespace Welvitia.Core.Documents.Tests
{
	public class WorkOrderTests
	{
		/// <summary>
		/// Fixed midnight date from which every date and time in these tests is built.
		/// </summary>
		static readonly DateTime Day = new DateTime(2026, 5, 4);

		/// <summary>
		/// Every column is object, so cells keep whatever type the code under test stores.
		/// </summary>
		static DataTable Table(DataSet data, string name, string columns)
		{
			DataTable table = data.Tables.Add(name);
			foreach (string column in columns.Split(' ')) table.Columns.Add(column, typeof(object));
			return table;
		}

		/// <summary>
		/// Empty tables with the columns that ToWorkOrder and the validators read. Child rows refer
		/// to their parent through CodParteTrabajo, CodEquipoParte, CodEmpleadoParte or
		/// CodAccionParte.
		/// </summary>
		static DataSet Schema()
		{
			var data = new DataSet();
			Table(data, "PartesTrabajo", "Id CodCliente CodProyecto CodResponsable CodProveedor CodTipoParte CodTipoDiaTrabajo CodGrado CodEstado FechaEstado HoraEstado Documento Referencia Descripcion EsPreventivo EsGarantia EsFacturable Contacto NIF Direccion Poblacion Provincia CodigoPostal CodPais CodZona Telefono1 Telefono2 Telefono3 Email FechaAviso HoraAviso DetalleAviso FechaAsistenciaPrevista HoraAsistenciaPrevista CitaPrevistaConCliente FechaInicioAsistencia HoraInicioAsistencia FechaFinAsistencia HoraFinAsistencia TiempoAsistencia DetalleTrabajo Observaciones ObservacionTecnico");
			Table(data, "PartesTrabajo_Equipos", "Id CodParteTrabajo CodEquipo Descripcion FechaInicio HoraInicio FechaFin HoraFin Tiempo");
			Table(data, "PartesTrabajo_Personal", "Id CodParteTrabajo CodEquipoParte CodEmpleado Descripcion FechaInicio HoraInicio FechaFin HoraFin Tiempo");
			Table(data, "PartesTrabajo_Servicios", "Id CodParteTrabajo CodEmpleadoParte CodTipoServicio Cantidad CodTipoNota");
			Table(data, "PartesTrabajo_Activos", "Id CodParteTrabajo CodEquipoParte CodEmpleadoParte Matricula NumTelefono CodArticulo Cantidad Referencia NumSerie");
			Table(data, "PartesTrabajo_Acciones", "Id CodParteTrabajo CodEmpleadoParte CodContratoMtoAccion CodAccion CodMaquina NombreMaquina ReferenciaMaquina Descripcion Observaciones Tiempo Completada");
			Table(data, "PartesTrabajo_Evaluaciones_Acciones", "Id CodAccionParte CodEvaluacion Descripcion Valor ValorMin ValorMax Observaciones Estado");
			Table(data, "PartesTrabajo_Articulos", "Id CodParteTrabajo CodEmpleado Fecha CodArticulo Nombre Cantidad Precio PorcDescuento CodAlmacen NumSerie CodTipoNota");
			return data;
		}

		[Fact]
		public void WorkOrder_ToRowsAndBack()
		{
			// One entity at each level: a team, an employee with a service, an asset and an
			// action, the action with one evaluation, plus a product.
			var evaluation = new WorkOrderEvaluation { Code = "PRES", Value = 2.5m, Status = WorkOrderEvaluationStatus.Yes };
			var action = new WorkOrderAction { Code = "REVISAR", MachineCode = 7, TimeInHours = 1.5m, Completed = true, Evaluations = new[] { evaluation }.ToList() };
			var employee = new WorkOrderEmployee
			{
				Code = "E1",
				Services = new[] { new WorkOrderService { Code = "HORA", Quantity = 2m, DocumentTypeToGenerate = NoteType.TimeRegistration } }.ToList(),
				Assets = new[] { new WorkOrderAsset { Type = WorkOrderAssetType.Vehicle, Code = "1234ABC", Quantity = 1 } }.ToList(),
				Actions = new[] { action }.ToList(),
			};
			var order = new WorkOrder
			{
				CustomerCode = "C1", IsBillable = true, StatusDate = Day.AddHours(10.5), StatusTime = Day.AddHours(10.5),
				Teams = new[] { new WorkOrderTeam { Code = "EQ1", Employees = new[] { employee }.ToList() } }.ToList(),
				Products = new[] { new WorkOrderProduct { Code = "ART", Name = "Filtro", Quantity = 3m, Price = 10m, Date = Day } }.ToList(),
			};

			// Status date and time are both 10:30 on Day; the header is expected to store the date
			// part in FechaEstado and the time in HoraEstado.
			DataSet rows = ToWorkOrder(order, Schema());
			DataRow header = rows.Tables["PartesTrabajo"].Rows[0];
			Assert.Equal(-1L, header["Id"]);
			Assert.Equal(Day, header["FechaEstado"]);
			Assert.Equal(new TimeSpan(10, 30, 0), ((DateTime)header["HoraEstado"]).TimeOfDay);
			// New items get temporary ids, written back to the entities and used by their children.
			Assert.Equal(-1L, employee.Id);
			// The first new row of each table gets -1, so the staff row's CodEquipoParte of -1 is
			// the team's temporary id.
			Assert.Equal(-1L, rows.Tables["PartesTrabajo_Personal"].Rows[0]["CodEquipoParte"]);
			// TimeRegistration is expected to be written as note type X, the vehicle asset's code
			// to go into Matricula, and evaluation status Yes to be written as C.
			Assert.Equal("X", rows.Tables["PartesTrabajo_Servicios"].Rows[0]["CodTipoNota"]);
			Assert.Equal("1234ABC", rows.Tables["PartesTrabajo_Activos"].Rows[0]["Matricula"]);
			Assert.Equal("C", rows.Tables["PartesTrabajo_Evaluaciones_Acciones"].Rows[0]["Estado"]);

			WorkOrder back = ToWorkOrder(rows);
			// A negative temporary id is read back as null.
			Assert.Null(back.Id);
			Assert.True(back.IsBillable);
			WorkOrderEmployee staff = Assert.Single(Assert.Single(back.Teams).Employees);
			Assert.Equal("E1", staff.Code);
			Assert.Equal(NoteType.TimeRegistration, Assert.Single(staff.Services).DocumentTypeToGenerate);
			Assert.Equal(WorkOrderAssetType.Vehicle, Assert.Single(staff.Assets).Type);
			WorkOrderAction actionBack = Assert.Single(staff.Actions);
			Assert.Equal(new object[] { "REVISAR", 7, 1.5m, true }, new object[] { actionBack.Code, actionBack.MachineCode, actionBack.TimeInHours, actionBack.Completed });
			Assert.Equal(WorkOrderEvaluationStatus.Yes, Assert.Single(actionBack.Evaluations).Status);
			Assert.Equal(10m, Assert.Single(back.Products).Price);

			// A DataSet without the work order tables is rejected.
			Assert.Throws<HandledException>(() => ToWorkOrder(new DataSet()));
			// Pointing the evaluation at an action id that does not exist must fail with its own
			// message.
			rows.Tables["PartesTrabajo_Evaluaciones_Acciones"].Rows[0]["CodAccionParte"] = 99L;
			Assert.Equal(Resources.WorkOrder_InvalidActionInEvaluationEmpty, Assert.Throws<HandledException>(() => ToWorkOrder(rows)).Message);
		}

		[Fact]
		public void ValidateWorkOrder_DatesAndTimes()
		{
			DataSet data = Schema();
			DataRow header = data.Tables["PartesTrabajo"].Rows.Add();
			header["Id"] = 5L;
			// The start date carries 9:15, which is cut back to the day. The time from 8:00 to
			// 10:30 on the same day gives the 2.5 hours expected in TiempoAsistencia.
			header["FechaInicioAsistencia"] = Day.AddHours(9.25);
			header["FechaFinAsistencia"] = Day;
			header["HoraInicioAsistencia"] = Day.AddHours(8);
			header["HoraFinAsistencia"] = Day.AddHours(10.5);
			ValidateWorkOrder(header);
			Assert.Equal(Day, header["FechaInicioAsistencia"]);
			Assert.Equal(2.5m, header["TiempoAsistencia"]);

			// A team without dates takes the work order's and its time.
			DataRow team = data.Tables["PartesTrabajo_Equipos"].Rows.Add();
			team["CodEquipo"] = "EQ1";
			// The team takes the header's Id 5 as CodParteTrabajo and the header's 2.5 hours as
			// its Tiempo.
			ValidateTeamOfWorkOrder(header, team);
			Assert.Equal(5L, team["CodParteTrabajo"]);
			Assert.Equal(2.5m, team["Tiempo"]);
			// Team dates on the following day fall outside the work order's single day and must be
			// rejected.
			team["FechaInicio"] = team["FechaFin"] = Day.AddDays(1);
			Assert.Throws<HandledException>(() => ValidateTeamOfWorkOrder(header, team));

			// A notice dated after the assistance start is rejected.
			header["FechaAviso"] = Day.AddDays(1);
			Assert.Equal(Resources.WorkOrder_InvalidStartDate, Assert.Throws<HandledException>(() => ValidateWorkOrder(header)).Message);
			header["FechaAviso"] = DBNull.Value;
			// With the notice cleared, a status time of 7:00 alone, with FechaEstado still empty,
			// is enough for the status-date message.
			header["HoraEstado"] = Day.AddHours(7);
			Assert.Equal(Resources.WorkOrder_InvalidStatusDate, Assert.Throws<HandledException>(() => ValidateWorkOrder(header)).Message);
		}

		[Fact]
		public void ValidateItems_Rules()
		{
			DataSet data = Schema();
			DataRow header = data.Tables["PartesTrabajo"].Rows.Add();
			header["Id"] = 5L;
			// Asserts that the action throws HandledException with exactly the given message.
			void Fails(string message, Action action) => Assert.Equal(message, Assert.Throws<HandledException>(action).Message);

			// Rows from NewRow stay detached from their tables; the validators work on them
			// directly.
			DataRow asset = data.Tables["PartesTrabajo_Activos"].NewRow();
			asset["NumTelefono"] = "600000000"; asset["Cantidad"] = 2m; asset["CodArticulo"] = "ART";
			// A phone number with quantity 2 is rejected as more than one asset. Without the
			// phone, the same quantity of article ART passes and the row gets the header's Id.
			Fails(Resources.WorkOrder_InvalidMoreThanOneAsset, () => ValidateAssetOfWorkOrder(header, asset));
			asset["NumTelefono"] = DBNull.Value;
			ValidateAssetOfWorkOrder(header, asset);
			Assert.Equal(5L, asset["CodParteTrabajo"]);

			DataRow service = data.Tables["PartesTrabajo_Servicios"].NewRow();
			service["CodTipoServicio"] = "HORA"; service["Cantidad"] = 1m; service["CodTipoNota"] = "x";
			// A note type to generate needs a staff link; once CodEmpleadoParte is set, the
			// lowercase x is stored as X.
			Fails(Resources.WorkOrder_InvalidNoteTypeWithoutStaff, () => ValidateServiceOfWorkOrder(header, service));
			service["CodEmpleadoParte"] = 1L;
			ValidateServiceOfWorkOrder(header, service);
			Assert.Equal("X", service["CodTipoNota"]);

			DataRow product = data.Tables["PartesTrabajo_Articulos"].NewRow();
			product["CodArticulo"] = "ART"; product["Nombre"] = "Filtro"; product["Fecha"] = Day.AddHours(12); product["Cantidad"] = 1m;
			product["Precio"] = 10m; product["PorcDescuento"] = 5m; product["CodTipoNota"] = "AS";
			// With note type AS, the date loses its time and both price and discount are cleared
			// to DBNull.
			ValidateProductOfWorkOrder(header, product);
			Assert.Equal(new object[] { Day, DBNull.Value, DBNull.Value }, new[] { product["Fecha"], product["Precio"], product["PorcDescuento"] });

			DataRow evaluation = data.Tables["PartesTrabajo_Evaluaciones_Acciones"].NewRow();
			evaluation["CodAccionParte"] = 1L; evaluation["CodEvaluacion"] = "PRES"; evaluation["Estado"] = "i";
			// The status is uppercased, and Z is not among the accepted codes.
			ValidateEvaluationOfWorkOrder(evaluation);
			Assert.Equal("I", evaluation["Estado"]);
			evaluation["Estado"] = "Z";
			Fails(Resources.WorkOrder_InvalidStatusOfEvaluation, () => ValidateEvaluationOfWorkOrder(evaluation));
		}
	}
}
