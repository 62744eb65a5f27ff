/*
 * Tests for static helpers of DocumentsInternal, imported with using static. The helpers cover
 * tax-retention bases read from an invoice DataRow, conversion by a currency parameter string,
 * discounts spread over six tax-group amounts passed by ref, cascade discount expressions,
 * analytical dimension rows, and logistic matching. Invoice() builds one row holding local and
 * "Divisa" columns for six tax groups and three extra concepts, with rates kept only in local
 * form.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Models;
using Welvitia.Core.Properties;
using Xunit;
using static Welvitia.Core.DocumentsInternal;

namespace Welvitia.Core.Documents.Tests
{
	public class DocumentsTests
	{
		static DataRow Invoice()
		{
			var table = new DataTable();
			foreach (string suffix in new[] { "", "Divisa" })
			{
				// Base and VAT columns for each of the six tax groups.
				for (int i = 1; i <= 6; i++) { table.Columns.Add("BaseImponible" + i + suffix, typeof(decimal)); table.Columns.Add("ImporteIVA" + i + suffix, typeof(decimal)); }
				// Transport and two other concepts, each with an amount and its VAT.
				foreach (string concept in new[] { "Portes", "OtrosImp1", "OtrosImp2" }) { table.Columns.Add("Importe" + concept + suffix, typeof(decimal)); table.Columns.Add("ImporteIVA" + concept + suffix, typeof(decimal)); }
			}
			for (int i = 1; i <= 6; i++) table.Columns.Add("PorcIVA" + i, typeof(decimal));
			foreach (string concept in new[] { "Portes", "OtrosImp1", "OtrosImp2" }) table.Columns.Add("PorcIVA" + concept, typeof(decimal));
			DataRow row = table.NewRow();
			// 100 at 21% (VAT 21), 50 exempt, transport 10 at 21% (VAT 2.10); the currency columns are 1.2 times that.
			row["BaseImponible1"] = 100m; row["PorcIVA1"] = 21m; row["ImporteIVA1"] = 21m;
			row["BaseImponible2"] = 50m; row["PorcIVA2"] = 0m; row["ImporteIVA2"] = 0m;
			row["ImportePortes"] = 10m; row["PorcIVAPortes"] = 21m; row["ImporteIVAPortes"] = 2.10m;
			row["BaseImponible1Divisa"] = 120m; row["ImporteIVA1Divisa"] = 25.20m; row["BaseImponible2Divisa"] = 60m;
			row["ImportePortesDivisa"] = 12m; row["ImporteIVAPortesDivisa"] = 2.52m;
			table.Rows.Add(row);
			return row;
		}

		[Fact]
		public void TaxRetentionBase_ByCalculationType()
		{
			DataRow invoice = Invoice();
			// Traced: null gives every base plus transport, 100 + 50 + 10 = 160, and "1" adds the
			// VAT, 160 + 21 + 2.10 = 183.10.
			Assert.Equal(160m, GetAmountBaseTaxRetentionFromDataRow(invoice, ToTaxRetentionCalculationType(null)));
			Assert.Equal(183.10m, GetAmountBaseTaxRetentionFromDataRow(invoice, ToTaxRetentionCalculationType("1")));
			// The 0% group 2 is left out: 100 + 10 = 110; code 3 adds its VAT, 110 + 21 + 2.10 =
			// 133.10.
			Assert.Equal(110m, GetAmountBaseTaxRetentionFromDataRow(invoice, TaxRetentionCalculationType.AllBasesOnly));
			Assert.Equal(133.10m, GetAmountBaseTaxRetentionFromDataRow(invoice, ToTaxRetentionCalculationType(3)));
			// With true the Divisa columns are read: 120 + 12 + 25.20 + 2.52 = 159.72.
			Assert.Equal(159.72m, GetAmountBaseTaxRetentionFromDataRow(invoice, TaxRetentionCalculationType.AllBasesAndTaxes, true));
			// An unknown code 9 falls back to StandardBasesOnly.
			Assert.Equal(TaxRetentionCalculationType.StandardBasesOnly, ToTaxRetentionCalculationType(9));
			// Half away from zero: 0.625 * 20% = 0.125 -> 0.13.
			Assert.Equal(0.13m, CalculeAmountTax(0.625m, 20m, 2));
		}

		[Fact]
		public void Currency_DirectionFromParameter()
		{
			// "E": the rate multiplies the foreign amount; otherwise it divides it.
			Assert.Equal(110m, CalculateAmount(100m, 1.1m, 2, "USD;E"));
			// The letter is matched in any case, and CalculateAmountCurrency converts the opposite
			// way: 110 / 1.1 = 100.
			Assert.Equal(100m, CalculateAmountCurrency(110m, 1.1m, 2, "USD;e"));
			// With no suffix the rate divides, as with "D": 110 / 1.1 = 100.
			Assert.Equal(100m, CalculateAmount(110m, 1.1m, 2, "USD"));
			Assert.Equal(110m, CalculateAmountCurrency(100m, 1.1m, 2, "USD;D"));
			// A rate of 0 and a null parameter only round the amount: 12.345 becomes 12.35.
			Assert.Equal(12.35m, CalculateAmount(12.345m, 0m, 2, null));
			// The rate is derived back from both amounts: with "E", 110 / 100 = 1.1.
			Assert.Equal(1.1m, CalculateExchangeCurrency(110m, 100m, "USD;E"));
			// Without "E" it is the second amount over the first: -100 / -50 = 2.
			Assert.Equal(2m, CalculateExchangeCurrency(-50m, -100m, "USD"));
			// A zero first amount returns 0 instead of dividing by it.
			Assert.Equal(0m, CalculateExchangeCurrency(0m, 100m, "USD"));
		}

		[Fact]
		public void Discounts_SpreadOverTaxGroups()
		{
			// The six group amounts are passed by ref and reduced in place by the discount.
			decimal g1 = 100m, g2 = 33.35m, g3 = 0, g4 = 0, g5 = 0, g6 = 0;
			// Each share is rounded on its own: 10.00 + 3.335 -> 3.34.
			Assert.Equal(13.34m, CalculateDiscountAmountFromGrossAmounts(10m, ref g1, ref g2, ref g3, ref g4, ref g5, ref g6));
			// Each group loses its own rounded share: 100 - 10 = 90 and 33.35 - 3.34 = 30.01.
			Assert.Equal(new[] { 90m, 30.01m }, new[] { g1, g2 });

			decimal b1 = 80m, b2 = 40m, b3 = 0, b4 = 0, b5 = 0, b6 = 0;
			// The amounts are bases after a 20% discount, grossed back up: 80 / 0.8 = 100 and 40 /
			// 0.8 = 50, so the discount is 20 + 10 = 30.
			Assert.Equal(30m, CalculateDiscountAmountFromBaseAmounts(20m, ref b1, ref b2, ref b3, ref b4, ref b5, ref b6));
			Assert.Equal(new[] { 100m, 50m }, new[] { b1, b2 });

			// A fixed 10 over 33.33 + 33.33 + 33.34 is 10%; the last amount takes the remainder.
			g1 = 33.33m; g2 = 33.33m; g3 = 33.34m;
			Assert.Equal(10m, CalculateDiscountPercentFromGrossAmounts(10m, ref g1, ref g2, ref g3, ref g4, ref g5, ref g6));
			Assert.Equal(new[] { 30m, 30m, 30m }, new[] { g1, g2, g3 });

			b1 = 45m; b2 = 45m; b3 = 0;
			// A fixed 10 off bases of 45 + 45 means gross amounts of 100, so the result is 10% and
			// each base goes back to 50.
			Assert.Equal(10m, CalculateDiscountPercentFromBaseAmounts(10m, ref b1, ref b2, ref b3, ref b4, ref b5, ref b6));
			Assert.Equal(new[] { 50m, 50m }, new[] { b1, b2 });

			b1 = 0; b2 = 0;
			// Zero bases return 0% rather than dividing by zero.
			Assert.Equal(0m, CalculateDiscountPercentFromBaseAmounts(10m, ref b1, ref b2, ref b3, ref b4, ref b5, ref b6));
		}

		[Fact]
		public void CascadeExpressions()
		{
			// Discounts compound: 100 less 10% is 90, less 5% is 85.5, so 14.5 in total.
			Assert.Equal(14.5m, CalculateCascadeDiscount("10+5", 100m));
			Assert.Equal(5.5m, CalculateCascadeDiscount("10-5", 100m));
			// Increments compound the same way: 100, then 110, then 115.5.
			Assert.Equal(15.5m, CalculateCascadeIncrement("10+5", 100m));
			// Accumulate only adds the percentages: 10 + 5 = 15.
			Assert.Equal(15m, CalculateCascadeAccumulate("10+5", 100m));
			// A currency symbol makes a fixed amount: 5 of 50 is 10%.
			Assert.Equal(10m, CalculateCascadeDiscount("5€", 50m));
		}

		[Fact]
		public void Analytical_RowsAndValidation()
		{
			var table = new DataTable();
			foreach (string column in new[] { "Id", "IdLinea", "Dimension1Code", "Dimension3Code" }) table.Columns.Add(column, typeof(object));
			// Rows.Add returns the new row; Id and the link column hold longs.
			DataRow row = table.Rows.Add(4L, 1L, "OBRA", "ZONA");
			// The table has only two dimension columns, and reading does not require the rest.
			Analytical analytical = AnalyticalFromDataRow(row);
			Assert.Equal(4L, analytical.Id);
			Assert.Equal("OBRA", analytical.Dimension1Code);
			Assert.Equal("ZONA", analytical.Dimension3Code);

			AnalyticalToDataRow(new Analytical { Dimension1Code = "TALLER" }, row, "IdLinea", 9);
			// The link column takes 9 as a long, Id stays 4, and the unset Dimension3Code
			// overwrites the old value with DBNull.
			Assert.Equal(new object[] { 4L, 9L, "TALLER", DBNull.Value }, row.ItemArray);

			// A list passes when each entry has at least one dimension, whichever it is.
			ValidateAnalytical(new List<Analytical> { analytical, new Analytical { Dimension8Code = "X" } });
			// A dimension of only whitespace counts as empty and raises HandledException.
			var ex = Assert.Throws<HandledException>(() => ValidateAnalytical(new Analytical { Dimension2Code = " " }));
			Assert.Equal(Resources.Analytical_MessageAllLinesRequiredDimensions, ex.Message);
		}

		[Fact]
		public void FindLogistic_MatchesEveryAttribute()
		{
			// The batch and unit code differ from `same` only in letter case, so they are compared
			// ignoring case; `other` differs only in ratio, so the ratio must match exactly.
			var wanted = new LineLogistic { Batch = "l1", PhysicalUnitCode = "CAJA", PhysicalUnitRatio = 12m, DateExpiration = new DateTime(2027, 1, 1) };
			var other = new LineLogistic { Batch = "L1", PhysicalUnitCode = "CAJA", PhysicalUnitRatio = 6m, DateExpiration = new DateTime(2027, 1, 1) };
			var same = new LineLogistic { Batch = "L1", PhysicalUnitCode = "caja", PhysicalUnitRatio = 12m, DateExpiration = new DateTime(2027, 1, 1) };
			Assert.Same(same, FindLogistic(wanted, new List<LineLogistic> { other, same }));
			Assert.Null(FindLogistic(wanted, new List<LineLogistic> { other }));
			// "EXPM" maps to "EXP", and an unknown code gives null.
			Assert.Equal("EXP", CheckWarningsDocuments("EXPM"));
			Assert.Null(CheckWarningsDocuments("Z"));
		}
	}
}
