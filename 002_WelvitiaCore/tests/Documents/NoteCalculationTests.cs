/*
 * Tests for NotesToolsInternal.Calculate on sales-order notes. They cover line amounts, tax groups
 * ordered by rate (at most six), compound header discounts, transport, VAT-included prices,
 * foreign currency, quotations, certifications and chapter lines. The last test covers the
 * cascade-discount, net-amount and changed-field helpers. Calculate changes the note and its lines
 * in place, so calling it again after a change recomputes from the current values. Note() builds a
 * note with two decimals throughout, and Product() builds a product line.
 */
using System.Collections.Generic;
using System.Linq;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Models;
using Welvitia.Core.Properties;
using Xunit;
using static Welvitia.Core.NotesToolsInternal;

namespace Welvitia.Core.Documents.Tests
{
	public class NoteCalculationTests
	{
		static NoteInternal Note(params LineInternal[] lines) => new NoteInternal
		{
			Type = NoteType.SalesOrder, TaxTreatmentType = TaxTreatmentType.Normal,
			DecimalsPrice = 2, DecimalsAmount = 2, DecimalsQuantity = 2, DecimalsCurrencyForeign = 2,
			Lines = lines.ToList(),
		};

		static LineInternal Product(string code, decimal quantity, decimal price, string codeVAT, decimal percentVAT, decimal? discount = null) =>
			new LineInternal { Type = LineType.Product, Code = code, Quantity = quantity, Price = price, CodeVAT = codeVAT, PercentVAT = percentVAT, PercentDiscount = discount };

		[Fact]
		public void Calculate_LinesTaxGroupsDiscountsAndTotals()
		{
			LineInternal first = Product("A", 2m, 50m, "G21", 21m, 10m);
			// The code g21 joins A's G21 group, so C's 30 lands there: 90 + 30 = 120.
			NoteInternal note = Note(first, Product("B", 1m, 100m, "R10", 10m), Product("C", 3m, 10m, "g21", 21m));
			note.PercentNormalDiscount = 10m;
			note.PercentCashDiscount = 5m;
			note.TransportAmount = 10m;
			note.TransportPercentVAT = 21m;

			Calculate(note);

			// Line: 2 x 50 less 10% = 90, VAT 18.90; net unit price 45, discount 5 per unit, retail price 50 x 1.21.
			Assert.Equal(new[] { 90m, 18.90m, 45m, 5m, 60.50m }, new[] { first.AmountLine, first.AmountVAT, first.PrecioUnitario, first.AmountDiscount, first.RetailPrice.Value });
			// Tax groups ordered by rate: 10% holds B (100), 21% holds A + C (120).
			Assert.Equal(new[] { "R10", "G21" }, new[] { note.CodeVAT1, note.CodeVAT2 });
			// Discounts compound: 10% of 100/120 = 22, then 5% of 90/108 = 9.90.
			Assert.Equal(new[] { 22m, 9.90m }, new[] { note.AmountNormalDiscount, note.AmountCashDiscount });
			// Each base after both discounts: 100, 90, 85.50 and 120, 108, 102.60.
			Assert.Equal(new[] { 85.50m, 102.60m }, new[] { note.AmountBaseVAT1, note.AmountBaseVAT2 });
			// 21% of 102.60 is 21.546, which rounds to 21.55; the transport of 10 is not
			// discounted, so its VAT is 2.10.
			Assert.Equal(new[] { 8.55m, 21.55m, 2.10m }, new[] { note.AmountVAT1, note.AmountVAT2, note.TransportAmountVAT });
			// Bases 188.10 + transport 10; VAT 30.10 + 2.10.
			Assert.Equal(new[] { 198.10m, 32.20m, 230.30m }, new[] { note.TotalBasesVAT, note.TotalVAT, note.TotalAmount });

			// Transport marked as paid stays out of the totals; an export note carries no VAT.
			note.TransportPaid = true;
			note.TaxTreatmentType = TaxTreatmentType.Export;
			Calculate(note);
			// The bases no longer include the transport of 10.
			Assert.Equal(new[] { 188.10m, 0m, 188.10m }, new[] { note.TotalBasesVAT, note.TotalVAT, note.TotalAmount });
		}

		[Fact]
		public void Calculate_PricesIncludingVATKeepTheTotal()
		{
			// Retail price 10 with 21% VAT: net 8.264 per unit, 3 units = 24.79 and VAT 30 - 24.79.
			var line = new LineInternal { Type = LineType.Product, Code = "A", Quantity = 3m, RetailPrice = 10m, CodeVAT = "G21", PercentVAT = 21m };
			NoteInternal note = Note(line);
			note.PricesIncludedVAT = true;
			Calculate(note);
			// The net price is 10 / 1.21 = 8.2644, kept at three decimals, as
			// DecimalsIncludedVAT(2) gives.
			Assert.Equal(8.264m, line.Price);
			// VAT is taken as the remainder, 30 - 24.79, so the line total stays 30.
			Assert.Equal(new[] { 24.79m, 5.21m }, new[] { line.AmountLine, line.AmountVAT });
			Assert.Equal(new[] { 24.79m, 5.21m, 30m }, new[] { note.TotalBasesVAT, note.TotalVAT, note.TotalAmount });
		}

		[Fact]
		public void Calculate_ForeignCurrency()
		{
			var line = Product("A", 2m, 100m, "G21", 21m);
			NoteInternal note = Note(line);
			note.CurrencyCode = "USD";
			note.CurrencyExchange = 1.25m;
			note.ParameterCurrency = "USD;D";
			note.PercentNormalDiscount = 10m;
			Calculate(note);
			// 100 -> 125 per unit; 250 less 10% = 225, VAT 47.25.
			Assert.Equal(new[] { 125m, 250m }, new[] { line.PriceCurrency, line.AmountLineCurrency });
			Assert.Equal(new[] { 25m, 225m, 47.25m, 272.25m }, new[] { note.CurrencyAmountNormalDiscount, note.CurrencyTotalBasesVAT, note.CurrencyTotalVAT, note.CurrencyTotalAmount });
			// The local total is the currency total at the rate: 272.25 / 1.25 = 217.80.
			Assert.Equal(217.80m, note.TotalAmount);
		}

		[Fact]
		public void Calculate_QuotationTotalsItsLinesAndCertificationItsCertifiedShare()
		{
			LineInternal first = Product("A", 3m, 20m, "G21", 21m, 10m), second = Product("B", 2m, 15.50m, "R10", 10m);
			NoteInternal note = Note(first, second);
			note.Type = Notes.Type("T");
			Calculate(note);
			// 3 x 20 less 10% = 54, 2 x 15.50 = 31; VAT 11.34 + 3.10 = 14.44.
			Assert.Equal(new[] { 54m, 31m, 85m, 14.44m, 99.44m }, new[] { first.AmountLine, second.AmountLine, note.TotalBasesVAT, note.TotalVAT, note.TotalAmount });

			// The old names stand for the certification, which counts only the certified share: half of 54.
			Assert.Equal(new[] { "CTF", "CTF" }, new[] { NoteType.PresupuestoCliente.ToReference(), NoteType.Delivery.ToReference() });
			note.Type = NoteType.PresupuestoCliente;
			first.PercentCertified = 50m;
			second.PercentCertified = 100m;
			Calculate(note);
			// 50% of 54 = 27; VAT 27 x 21% = 5.67 plus 3.10 = 8.77.
			Assert.Equal(new[] { 27m, 31m, 58m, 8.77m }, new[] { first.AmountLine, second.AmountLine, note.TotalBasesVAT, note.TotalVAT });
		}

		[Fact]
		public void Calculate_ForeignCurrencyVATFollowsItsRate()
		{
			NoteInternal note = Note(Product("A", 1m, 200m, "G21", 21m), Product("B", 1m, 100m, "R10", 10m));
			note.PricesIncludedVAT = true;
			note.CurrencyCode = "USD";
			note.CurrencyExchange = 1m;
			note.ParameterCurrency = "USD;D";
			Calculate(note);
			// The 10% group comes first, and each group's currency VAT follows its own rate: 100 x
			// 10% and 200 x 21%.
			Assert.Equal(new[] { 10m, 100m, 10m, 21m, 200m, 42m }, new[] { note.PercentVAT1, note.AmountBaseVAT1, note.CurrencyAmountVAT1, note.PercentVAT2, note.AmountBaseVAT2, note.CurrencyAmountVAT2 });
		}

		[Fact]
		public void Calculate_ChaptersSumTheirLines()
		{
			var chapter = new LineInternal { Type = LineType.Chapter, Code = "CAP1", Quantity = 2m };
			var comment = new LineInternal { Type = LineType.Comment, Code = "X", Quantity = 5m };
			NoteInternal note = Note(chapter, Product("A", 2m, 50m, "G21", 21m), Product("B", 1m, 100m, "G21", 21m), comment,
				new LineInternal { Type = LineType.Chapter, Code = "CAP2", Quantity = 1m }, Product("C", 1m, 5m, "G21", 21m));
			Calculate(note);

			// Chapters sit at level 0, and every line up to the next chapter sits at level 1, the
			// comment line included.
			Assert.Equal(new int?[] { 0, 1, 1, 1, 0, 1 }, note.Lines.Select(l => l.Level));
			// The chapter holds 200 for its quantity of 2, so its unit price is 100.
			Assert.Equal(new[] { 200m, 100m, 100m, 42m }, new[] { chapter.AmountLine, chapter.Price.Value, chapter.PrecioUnitario, chapter.AmountVAT });
			// The comment line loses its code and quantity.
			Assert.Null(comment.Code);
			Assert.Equal(0m, comment.Quantity);
			// 200 + 5: the chapter amounts are not added again on top of their lines.
			Assert.Equal(205m, note.TotalBasesVAT);
			// The direct descendants of the chapter at index 0 are indices 1 to 3.
			Assert.Equal(new[] { 1, 2, 3 }, GetDirectDescendantsLine(note.Lines, 0).Select(l => note.Lines.IndexOf(l)));
			SetNumOrdenPadre(note.Lines);
			// Each child gets its chapter's one-based position: 1 for index 0 and 5 for index 4;
			// chapters get null.
			Assert.Equal(new int?[] { null, 1, 1, 1, null, 5 }, note.Lines.Select(l => l.NumOrdenPadre));

			// A chapter of quantity 0 still sums its lines.
			var empty = new LineInternal { Type = LineType.Chapter, Code = "CAP0", Quantity = 0m };
			Calculate(Note(empty, Product("A", 2m, 50m, "G21", 21m)));
			// 2 x 50 = 100 even at a quantity of 0.
			Assert.Equal(100m, empty.AmountLine);
		}

		[Fact]
		public void AccumulateTaxes_AtMostSixRates()
		{
			NoteInternal note = Note(Enumerable.Range(1, 7).Select(i => Product("A" + i, 1m, 10m, "V" + i, i)).ToArray());
			// Seven distinct rates cannot fit the six groups.
			Assert.Equal(Resources.Note_MoreVATAllowed, Assert.Throws<HandledException>(() => Calculate(note)).Message);
		}

		[Fact]
		public void CascadeDiscountAndChangedFields()
		{
			Assert.Equal(14.5m, CalculateCascadeDiscount("10+5", 100m));
			// "-" adds back a surcharge: 100 -> 90 -> 94.5.
			Assert.Equal(5.5m, CalculateCascadeDiscount("10-5", 100m));
			// A currency symbol is a fixed amount: 5 off 50 is 10%.
			Assert.Equal(10m, CalculateCascadeDiscount("5€", 50m));

			// Header discounts 10 and 5 compound over the line's net price 50 - 5: 45 less 14.5% = 38.475.
			var line = new LineInternal { Price = 50m, AmountDiscount = 5m };
			// 45 x 0.9 x 0.95 = 38.475, which rounds to 38.48.
			Assert.Equal(38.48m, CalculateNetAmountLine(new NoteInternal { PercentNormalDiscount = 10m, PercentCashDiscount = 5m, DecimalsAmount = 2 }, line));

			SetChangedField(line, ChangeFieldLine.PVP);
			Assert.True(IsChangedField(line, ChangeFieldLine.PVP));
			// Marking the price clears the retail price it conflicts with.
			SetChangedField(line, ChangeFieldLine.Precio);
			Assert.True(IsChangedField(line, ChangeFieldLine.Precio));
			Assert.False(IsChangedField(line, ChangeFieldLine.PVP));
			// ModifiedFields is a flag string, and after these calls its first character is 1.
			Assert.Equal("1", line.ModifiedFields.Substring(0, 1));
			// One decimal more than the amount decimals: 2 becomes 3.
			Assert.Equal(3, DecimalsIncludedVAT(2));
		}
	}
}
