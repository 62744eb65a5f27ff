/*
 * Tests the mapping between stored document rows and note models. An in-memory DataSet shaped like
 * a delivery note is converted with ConvertToNoteInternal, and the resulting header, lines,
 * logistics, analytical entries and quotation ids are checked. Further tests round-trip the
 * internal models through their shared counterparts and import lines from a flat, string-typed
 * table with DataSetToLines. They also exercise the line helpers AddLines, GroupLines, AddNewLine,
 * CheckPasteLines and LineValuesByDefault. Each test builds its own data, so the tests share no
 * state.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Welvitia.Core.Models;
using Xunit;
using static Welvitia.Core.NotesIOInternal;
using static Welvitia.Core.NotesToolsInternal;

namespace Welvitia.Core.Documents.Tests
{
	public class NoteRowMappingTests
	{
		/// <summary>
		/// Adds a named table whose columns come from a space-separated list. Only IdLinea gets a
		/// concrete type, long. Every other column is object, so each cell keeps the boxed type the
		/// test stores, such as 15 as int or 100m as decimal.
		/// </summary>
		static DataTable Table(DataSet data, string name, string columns)
		{
			DataTable table = data.Tables.Add(name);
			foreach (string column in columns.Split(' ')) table.Columns.Add(column, column == "IdLinea" ? typeof(long) : typeof(object));
			return table;
		}

		/// <summary>
		/// Creates, fills and appends one row. Columns not named in the tuples stay DBNull, which
		/// is how the fixture leaves most of the wide line schema empty.
		/// </summary>
		static DataRow Add(DataTable table, params (string Column, object Value)[] values)
		{
			DataRow row = table.NewRow();
			foreach (var value in values) row[value.Column] = value.Value;
			table.Rows.Add(row);
			return row;
		}

		/// <summary>
		/// Column names for the Lineas table, which Table splits on single spaces. Each
		/// continuation string opens with one space, so the joins never produce an empty or merged
		/// name.
		/// </summary>
		const string LineColumns = "Id NumInterno NumInternoRelacionado NumOrden Nivel Imprimir DetalleImpresion Nombre Descripcion Referencia TipoLinea CodArticulo CodCapitulo CodPartida"
			+ " CodUdFisica RelacionUdBasica ControlLogisticoArt ControlUbicacion ControlUbicacionDestino RequiereNumSerie RequiereLote RequiereFechaProduccion RequiereFechaCaducidad RequiereReferencia"
			+ " Cantidad CodAlmacen CodAlmacenDestino FechaEntregaPrevista FechaEntrega PrecioMaterial PrecioManoObra PrecioAccesorios PorcAccesorios PrecioAdministracion PorcAdministracion"
			+ " ImporteLinea ImporteLineaDivisa CantidadPreparada CantidadServida PorcCertificado ImporteCertificacionAnt CamposModificados FactorCalculo CantidadAPreparar PorcMargenBeneficio"
			+ " Precio PrecioDivisa PorcDescuento DescuentoCascada CodTipoImpuesto PorcIVA ImporteIVA PorcRE ImporteRE PVP CodTipoTasa PorcTasa PrecioTasa PrecioTasaDivisa CosteUltimo CosteMedio"
			+ " CosteMedioOtros CosteManoObra CosteTeorico CosteTasaGeneral PorcCosteIndirecto PorcCosteEmpresa CosteParametrizado CosteEspecialLinea CosteProduccion FechaComprometida PesoBruto"
			+ " Peso Volumen Bultos CodAgente1 PorcAgente1 CodAgente2 PorcAgente2 CodAgente3 PorcAgente3 PorcComisionMaxima CodRefPromocional CodMaquinaProyecto CodAccionProyecto"
			+ " IdOrdenFabricacion IdComponenteFabricacion";

		/// <summary>
		/// Builds a one-note fixture: a header row, an empty Notas_FormasPago table, one header
		/// analytical row, a product line (Id 10) and a comment line (Id 11). It also adds two
		/// logistics rows, one line analytical row and two quotation rows.
		/// </summary>
		static DataSet DeliveryNote()
		{
			var data = new DataSet();
			Add(Table(data, "Notas", "Id CodTipoNota Estado FechaEntrega CodSerieAlbaran NumAlbaran NumEntrega CodCliente CodProveedor CodTipoTratamientoImpuesto BaseImponible1 U_Color"),
				("Id", 3L), ("CodTipoNota", "C"), ("Estado", "A"), ("FechaEntrega", new DateTime(2026, 2, 3, 9, 30, 0)), ("CodSerieAlbaran", "A"), ("NumAlbaran", 15),
				("NumEntrega", 2), ("CodCliente", "C001"), ("CodProveedor", "P9"), ("CodTipoTratamientoImpuesto", 2), ("BaseImponible1", 100m), ("U_Color", "rojo"));
			Table(data, "Notas_FormasPago", "Id");
			Add(Table(data, "Notas_Analitica", "Id Dimension2Code"), ("Id", 1L), ("Dimension2Code", "ZONA"));
			DataTable lines = Table(data, "Lineas", LineColumns);
			Add(lines, ("Id", 10L), ("NumOrden", 1), ("Imprimir", true), ("DetalleImpresion", 1), ("TipoLinea", "A"), ("CodArticulo", "ART1"), ("Nombre", "Tornillo"),
				("Cantidad", 4m), ("CantidadServida", 3m), ("FechaEntrega", new DateTime(2026, 2, 3)), ("Precio", 2.5m), ("CodTipoImpuesto", "G21"), ("PorcIVA", 21m), ("FactorCalculo", 1m), ("CamposModificados", "1"));
			// Comment line with Cantidad 9 and Imprimir false; the test expects its quantity to
			// read as 0 and Printable to be false.
			Add(lines, ("Id", 11L), ("NumOrden", 2), ("Imprimir", false), ("DetalleImpresion", 0), ("TipoLinea", "T"), ("Nombre", "Nota"), ("Cantidad", 9m));
			DataTable logistics = Table(data, "Lineas_Logistica", "Id IdLinea Cantidad CantidadPreparada CantidadServida CodUdFisica RelacionUdBasica NumSerie Lote FechaProduccion FechaCaducidad"
				+ " FechaEntrada Referencia CodUbicacion CodUbicacionDestino PackingList NumPale NumBulto Automatico IdOrdenFabricacion IdComponenteFabricacion IdUsuarioModificacion FechaModificacion");
			Add(logistics, ("Id", 1L), ("IdLinea", 10L), ("Cantidad", 4m), ("Lote", "L1"), ("FechaCaducidad", new DateTime(2027, 1, 1)), ("Automatico", false));
			Add(logistics, ("Id", 2L), ("IdLinea", 99L), ("Cantidad", 1m), ("Lote", "OTRA"), ("Automatico", false));
			Add(Table(data, "Lineas_Analitica", "Id IdLinea Dimension1Code"), ("Id", 5L), ("IdLinea", 10L), ("Dimension1Code", "OBRA"));
			DataTable quotations = Table(data, "Presupuestos", "Id");
			Add(quotations, ("Id", 7L)); Add(quotations, ("Id", 8L));
			return data;
		}

		[Fact]
		public void ConvertToNoteInternal_FromRows()
		{
			// The header's CodTipoNota C with Estado A is expected to map to a sales delivery note
			// in the accepted state.
			NoteInternal note = ConvertToNoteInternal(DeliveryNote());
			Assert.Equal(NoteType.SalesDeliveryNote, note.Type);
			Assert.Equal(NoteStatus.Accepted, note.Status);
			// A delivery note has no version; its NumEntrega stays in its own column.
			Assert.Equal(new object[] { 3L, "A", 15, null, 2, "C001" }, new object[] { note.Id, note.SerialCode, note.Number, note.Version, note.NumEntrega, note.PropertyCode });
			// CodTipoTratamientoImpuesto 2 is expected to read as Export.
			Assert.Equal(TaxTreatmentType.Export, note.TaxTreatmentType);
			Assert.Equal(100m, note.AmountBaseVAT1);
			// U_Color is the only header column expected among the custom fields.
			Assert.Equal("U_Color", Assert.Single(note.Fields).Field);
			Assert.Equal("ZONA", Assert.Single(note.Analytical).Dimension2Code);
			Assert.Equal(new long[] { 7, 8 }, note.Quotations);

			LineInternal product = note.Lines[0];
			// Rows loaded from a stored note are expected to come back with Nueva false.
			Assert.Equal(new object[] { LineType.Product, "ART1", 4m, 3m, 2.5m, "G21", 21m, false }, new object[] { product.Type, product.Code, product.Quantity, product.QuantityDelivered, product.Price, product.CodeVAT, product.PercentVAT, product.Nueva });
			// DetalleImpresion 1 reads as Partial.
			Assert.Equal(LinePrintingDetail.Partial, product.PrintingDetail);
			Assert.Equal(new DateTime(2026, 2, 3), product.DeliveryDate);
			// CamposModificados "1" is expected to mark the price as changed.
			Assert.True(IsChangedField(product, ChangeFieldLine.Precio));
			LineLogisticInternal logistic = Assert.Single(product.Logistics);
			Assert.Equal(new object[] { "L1", 4m, new DateTime(2027, 1, 1) }, new object[] { logistic.Batch, logistic.Quantity, logistic.DateExpiration });
			Assert.Equal("OBRA", Assert.Single(product.Analytical).Dimension1Code);

			LineInternal comment = note.Lines[1];
			Assert.Equal(new object[] { LineType.Comment, 0m, false }, new object[] { comment.Type, comment.Quantity, comment.Printable });
			// A comment line gets no logistics list at all, null rather than empty, even though
			// Lineas_Logistica exists.
			Assert.Null(comment.Logistics);
		}

		[Fact]
		public void NoteInternal_ToNoteAndBack()
		{
			NoteInternal source = ConvertToNoteInternal(DeliveryNote());
			Note note = source.ToNote();
			// ToNote must produce the shared base types, not the internal subclasses, at header,
			// line and logistics level.
			Assert.IsNotType<NoteInternal>(note);
			Assert.Equal(new object[] { NoteType.SalesDeliveryNote, 15, "C001" }, new object[] { note.Type, note.Number, note.PropertyCode });
			Line line = note.Lines[0];
			Assert.IsNotType<LineInternal>(line);
			Assert.Equal(new object[] { "ART1", 2.5m }, new object[] { line.Code, line.Price });
			Assert.IsNotType<LineLogisticInternal>(Assert.Single(line.Logistics));
			Assert.Equal("L1", line.Logistics[0].Batch);

			// Constructing NoteInternal from a Note rebuilds the internal tree, including the
			// line's logistics.
			var back = new NoteInternal(note);
			Assert.Equal(15, back.Number);
			Assert.Equal("L1", Assert.Single(back.Lines[0].Logistics).Batch);

			// ResetModelNote works in place and returns the same instance; it clears Id but keeps
			// Number.
			Assert.Same(back, back.ResetModelNote());
			Assert.Null(back.Id);
			Assert.Equal(15, back.Number);
		}

		[Fact]
		public void HeaderColumnsAndBatchQuantitiesCarryOver()
		{
			DataSet data = DeliveryNote();
			DataTable notes = data.Tables["Notas"];
			// Extra header columns are added after the fixture is built. Columns.Add returns the
			// column, and its Table leads back to Notas, so each value lands in the table's only
			// row.
			foreach (var (column, value) in new (string, object)[] { ("ImportePortes", 12m), ("PorcIVAPortes", 21m), ("CodAgente1", "AG1"), ("CodProyecto", "OBRA7"), ("CodRuta", "R2") })
				notes.Columns.Add(column, typeof(object)).Table.Rows[0][column] = value;
			NoteInternal note = ConvertToNoteInternal(data);
			Assert.Equal(new object[] { 12m, 21m, "AG1", "OBRA7", "R2" }, new object[] { note.TransportAmount, note.TransportPercentVAT, note.Agent1Code, note.ProjectCode, note.RouteCode });

			// The lines are replaced by one product split over two batches. Per-batch quantities
			// must survive ToNote and the LineInternal constructor in order, rather than being
			// replaced by the line's 5.
			note.Lines = new List<LineInternal> { new LineInternal { Type = LineType.Product, Code = "ART1", Quantity = 5m, Logistics = new List<LineLogisticInternal> {
				new LineLogisticInternal { Batch = "L-A", Quantity = 3m }, new LineLogisticInternal { Batch = "L-B", Quantity = 2m } } } };
			var back = new LineInternal(note.ToNote().Lines[0]);
			Assert.Equal(new[] { 3m, 2m }, back.Logistics.Select(l => l.Quantity));
		}

		[Fact]
		public void DataSetToLines_ImportedValuesCountAsTyped()
		{
			// Columns added without a type are strings, so every value arrives as text and must be
			// parsed.
			var table = new DataTable();
			foreach (string column in new[] { "TipoLinea", "Codigo", "Nombre", "Cantidad", "CodTipoImpuesto", "Precio", "DescuentoCascada", "PVP", "Logistica_Lote" }) table.Columns.Add(column);
			// A 70-character name is expected to be cut to 60. The cascade discount 10+5 gives 1 −
			// 0.90 × 0.95 = 0.145, the 14.5 asserted below. Logistica_Lote creates one logistics
			// entry that carries the line's quantity of 5.
			table.Rows.Add("A", "ART1", new string('x', 70), "5", "G21", "2", "10+5", null, "L7");
			table.Rows.Add("C", "CAP", "Capítulo", "1", null, null, null, null, null);

			List<LineInternal> lines = DataSetToLines(table, NoteType.SalesOrder);
			LineInternal product = lines[0];
			Assert.Equal(60, product.Name.Length);
			// A tax code on its own leaves PercentVAT null.
			Assert.Equal(new object[] { 5m, 2m, 14.5m, "G21", null }, new object[] { product.Quantity, product.Price, product.PercentDiscount, product.CodeVAT, product.PercentVAT });
			Assert.True(IsChangedField(product, ChangeFieldLine.Precio));
			Assert.True(IsChangedField(product, ChangeFieldLine.PorcentajeDescuento));
			// An empty PVP cell is not flagged as changed, while the imported price and discount
			// are.
			Assert.False(IsChangedField(product, ChangeFieldLine.PVP));
			Assert.Equal(new object[] { "L7", 5m }, new object[] { product.Logistics.Single().Batch, product.Logistics.Single().Quantity });
			Assert.Equal(new object[] { LineType.Chapter, "CAP" }, new object[] { lines[1].Type, lines[1].Code });

			// Without a Cantidad column, the quantity is expected to default to 0.
			var noQuantity = new DataTable();
			noQuantity.Columns.Add("Codigo");
			noQuantity.Rows.Add("ART1");
			Assert.Equal(0m, DataSetToLines(noQuantity, NoteType.Inventory).Single().Quantity);
		}

		[Fact]
		public void Lines_AddPasteAndGroup()
		{
			// Builds identical product lines that differ only in quantity and price, so grouping
			// is decided by price alone.
			LineInternal P(decimal quantity, decimal price) => new LineInternal { Type = LineType.Product, Code = "ART1", Name = "Tornillo", StoreCode = "ALM1", Quantity = quantity, Price = price };
			var comment = new LineInternal { Type = LineType.Comment };
			var note = new NoteInternal { Type = NoteType.SalesOrder, StoreCode = "ALM1", Agent1Code = "AG", PorcAgente1 = 3m, Lines = new List<LineInternal> { P(2m, 1m), comment } };

			// The two existing lines leave orders 3 and 4 for the appended ones. These also take
			// the note's store and first agent with its percentage.
			AddLines(note, new List<LineInternal> { P(3m, 1m), P(1m, 2m) });
			Assert.Equal(new[] { 3, 4 }, note.Lines.Skip(2).Select(l => l.Order));
			Assert.All(note.Lines.Skip(2), l => Assert.Equal(new object[] { "ALM1", "AG", 3m }, new object[] { l.StoreCode, l.CodAgente1, l.PorcAgente1 }));

			GroupLines(note);
			// Same code, name and price merge into the first line; a different price stays apart.
			Assert.Equal(3, note.Lines.Count);
			// 2 + 3 = 5 on the first line, then the comment's default 0, then the separate price-2
			// line with 1.
			Assert.Equal(new[] { 5m, 0m, 1m }, note.Lines.Select(l => l.Quantity));
			Assert.Same(comment, note.Lines[1]);

			// With three lines left after grouping, the new line gets order 4, quantity 1 and the
			// header's store and agent.
			LineInternal added = AddNewLine(note);
			Assert.Equal(new object[] { 4, 1m, "ALM1", "AG" }, new object[] { added.Order, added.Quantity, added.StoreCode, added.CodAgente1 });

			// Pasting into a storage transfer is expected to zero the price, clear the retail
			// price and discount, and keep the destination store.
			LineInternal pasted = CheckPasteLines(new LineInternal { Price = 5m, RetailPrice = 6m, PercentDiscount = 10m, StoreDestinationCode = "ALM2" }, NoteType.TransferStorage);
			Assert.Equal(new object[] { 0m, null, null, "ALM2" }, new object[] { pasted.Price, pasted.RetailPrice, pasted.PercentDiscount, pasted.StoreDestinationCode });

			// A single short column holding DBNull; Rows.Add returns the row, and
			// LineValuesByDefault must fill it with Partial stored as short.
			var row = new DataTable().Columns.Add("DetalleImpresion", typeof(short)).Table.Rows.Add(DBNull.Value);
			LineValuesByDefault(row);
			Assert.Equal((short)LinePrintingDetail.Partial, row["DetalleImpresion"]);
		}
	}
}
