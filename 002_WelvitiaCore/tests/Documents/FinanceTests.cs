/*
 * Tests for FinanceInternal validation: whole accounting entries, drafts grouped by entry number,
 * account schema lines and columns with formulas, and conversion of internal models to public
 * ones. Most failures go through Fails, which checks the start of a HandledException message.
 * Entry builds a draft-sourced entry in journal GEN from the given lines, and the tests then
 * change one field at a time to hit each rule.
 */
using System;
using System.Collections.Generic;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Models;
using Welvitia.Core.Properties;
using Xunit;
using static Welvitia.Core.FinanceInternal;

namespace Welvitia.Core.Documents.Tests
{
	public class FinanceTests
	{
		/// <summary>
		/// StartsWith lets a message carry extra detail after the resource text.
		/// </summary>
		static void Fails(string message, Action action) => Assert.StartsWith(message, Assert.Throws<HandledException>(action).Message);

		/// <summary>
		/// The source type is a draft and a journal is set, so the invoice-id rule does not apply
		/// to these entries.
		/// </summary>
		static AccountingEntry Entry(params AccountingEntryLine[] lines) =>
			new AccountingEntry { EntryDate = new DateTime(2026, 3, 31), SourceType = AccountingEntrySourceType.FromAccountingDraft, JournalCode = "GEN", Lines = new List<AccountingEntryLine>(lines) };

		[Fact]
		public void ValidateAccountingEntry_Rules()
		{
			// Debit 121 balances credit 100 + VAT 21, and every account code has nine characters.
			var debit = new AccountingEntryLine { OriginCode = "430000001", Debit = 121m };
			var credit = new AccountingEntryLine { OriginCode = "700000000", Credit = 100m };
			var vat = new AccountingEntryLine { OriginCode = "477000021", Credit = 21m, TaxType = TaxType.VAT, TaxCode = "G21" };
			// The second argument is the account code length that every code must have.
			ValidateAccountingEntries(new List<AccountingEntry> { Entry(debit, credit, vat) }, 9);

			// Without the VAT line, 121 against 100 does not balance.
			Fails(Resources.Finance_AllAccountingEntriesMustBeBalanced, () => ValidateAccountingEntry(Entry(debit, credit)));
			// At length 8, the nine-character codes are rejected.
			Fails(Resources.Finance_InvalidAccountingAccountFormat, () => ValidateAccountingEntry(Entry(debit, credit, vat), 8));
			var noDate = Entry(debit, credit, vat); noDate.EntryDate = DateTime.MinValue;
			// DateTime.MinValue counts as a missing date.
			Fails(string.Format(Resources.Data_Required, Formats.NameInMessage(Resources.Finance_AccountingEntry_Date)), () => ValidateAccountingEntry(noDate));
			var invoice = Entry(debit, credit, vat); invoice.SourceType = AccountingEntrySourceType.FromSalesInvoice; invoice.JournalCode = null;
			// An entry from a sales invoice needs invoice ids; once id 7 is added, the entry
			// passes even though its journal code is null.
			Fails(Resources.Finance_AccountingEntry_InvalidInvoiceId, () => ValidateAccountingEntry(invoice));
			invoice.InvoiceIds = new List<long> { 7 };
			ValidateAccountingEntry(invoice);
			// vat is shared with the earlier entries, and from here on it carries an Unknown tax
			// type next to a tax code.
			vat.TaxType = TaxType.Unknown;
			Fails(Resources.Finance_AccountingEntry_InvalidTaxCode, () => ValidateAccountingEntry(Entry(debit, credit, vat)));
			// Currency lines need both amounts: zero counts as missing.
			var currency = new AccountingEntryLine { OriginCode = "572000000", Debit = 100m, CurrencyCode = "USD" };
			// Debit 100 balances credit 100, so the failure comes from the USD line having no
			// currency amount.
			Fails(Resources.Finance_AmountAndCurrencyAmountNotProperlySetUp, () => ValidateAccountingEntry(Entry(currency, credit)));
			var bank = new AccountingEntryLine { OriginType = AccountingOriginType.Bank, OriginCode = "B1", Debit = 100m };
			// A Bank origin with code B1 is rejected as a bank code.
			Fails(Resources.Finance_InvalidBankCode, () => ValidateAccountingEntry(Entry(bank, credit)));
		}

		[Fact]
		public void ValidateDraft_GroupsByEntryNumber()
		{
			var day = new DateTime(2026, 1, 15);
			var drafts = new List<AccountingEntryDraft>
			{
				new AccountingEntryDraft { EntryNumber = 5, EntryDate = day, OriginCode = "572000", Debit = 100m },
				new AccountingEntryDraft { EntryNumber = 5, EntryDate = day, OriginCode = "700000", Credit = 60m },
				new AccountingEntryDraft { EntryNumber = 5, EntryDate = day, OriginCode = "700001", Credit = 40m },
			};
			// The three lines of entry 5 balance, 100 = 60 + 40, and every code has six
			// characters.
			ValidateDraft(drafts, 6);
			Fails(Resources.Finance_InvalidAccountingAccountFormat, () => ValidateDraft(drafts, 9));

			drafts.Add(new AccountingEntryDraft { EntryNumber = 6, EntryDate = day, OriginCode = "572000", Debit = 1m });
			// Entry 6 alone holds a debit of 1 with nothing against it.
			Fails(Resources.Finance_AllAccountingEntriesMustBeBalanced, () => ValidateDraft(drafts, 6));
			drafts[3].EntryNumber = 5; drafts[3].EntryDate = day.AddDays(1);
			// Entry 5 now has two dates and is also out of balance (101 against 100); the date
			// error is the one reported.
			Fails(Resources.Finance_InvalidDatesInAccountingEntriesWithSameNumber, () => ValidateDraft(drafts, 6));

			var usd = new AccountingEntryDraft { CurrencyCode = "USD", Debit = 10m };
			// A currency code with no currency amount is not currency mode.
			Assert.False(CheckCurrencyMode(usd));
			usd.CurrencyDebit = 11m;
			Assert.True(CheckCurrencyMode(usd));
			// A currency amount with no currency code is not currency mode either.
			Assert.False(CheckCurrencyMode(new AccountingEntryDraft { CurrencyCredit = 5m, Credit = 5m }));
		}

		[Fact]
		public void ValidateSchemaLinesAndColumns_Formulas()
		{
			var lines = new List<AccountSchemaLine>
			{
				new AccountSchemaLine { Row = "A", Name = "Ventas", FormulaType = AccountSchemaLineFormulaType.AccountsSummary, Formula = "70+A" },
				new AccountSchemaLine { Row = "B", Name = "Compras", FormulaType = AccountSchemaLineFormulaType.AccountsSummary, Formula = "60" },
				new AccountSchemaLine { Row = "C", Name = "Margen", FormulaType = AccountSchemaLineFormulaType.RowFormula, Formula = "a-B" },
			};
			// Row references match in any case, since "a-B" passes, and an accounts-summary
			// formula may also name a row, as "70+A" does.
			ValidateSchemaLines(lines);
			lines[2].Formula = "A-D";
			// The message is exact: the resource text, then the row and its code in parentheses.
			Assert.Equal(Resources.Finance_AccountingSchema_NotAllRowsInFormulaExist + " (" + Resources.Row + " " + Formats.CodeInMessage("C") + ")", Assert.Throws<HandledException>(() => ValidateSchemaLines(lines)).Message);
			lines[2].Formula = "A-c";
			// "c" refers to row C itself, which is rejected regardless of case.
			Fails(Resources.Finance_AccountingSchema_FormulaReferencingToItSelf, () => ValidateSchemaLines(lines));
			lines[2].Row = "B";
			// Renaming C to B clashes with the existing row B.
			Fails(Resources.Finance_AccountingSchema_DuplicatedKey, () => ValidateSchemaLines(lines));

			var columns = new List<SchemaTemplateColumn>
			{
				new SchemaTemplateColumn { Column = "P1", Name = "Actual", FormulaType = SchemaTemplateFormulaType.PeriodEntries, Formula = "-12m" },
				new SchemaTemplateColumn { Column = "P2", Name = "Anterior", FormulaType = SchemaTemplateFormulaType.PeriodEntries },
				new SchemaTemplateColumn { Column = "D", Name = "Diferencia", FormulaType = SchemaTemplateFormulaType.ColumnFormula, Formula = "P1-P2" },
			};
			// A PeriodEntries column may have no formula, as P2 shows, or a signed offset such as
			// "-12m".
			ValidateSchemaColumns(columns);
			columns[0].Formula = "12M";
			// "12M" has no sign and does not match the pattern.
			Fails(Resources.Finance_SchemaColumn_FormulaPeriodEntriesNotFollowPattern, () => ValidateSchemaColumns(columns));
			columns[0].Formula = "+1Y"; columns[2].Formula = null;
			// With P1 fixed, the failure is now column D's empty formula.
			Fails(Resources.Finance_SchemaColumn_FormulaCannotBeEmpty, () => ValidateSchemaColumns(columns));
			columns[2].Name = "actual";
			// "actual" repeats "Actual" in a different case, and this error is reported before D's
			// empty formula.
			Fails(Resources.Finance_AccountingSchema_ColumnNameAlreadyExist, () => ValidateSchemaColumns(columns));
		}

		[Fact]
		public void InternalModels_ConvertToPublicModels()
		{
			var analytic = new Analytical { Dimension1Code = "OBRA1" };
			var draft = new AccountingEntryDraftInternal { EntryNumber = 3, OriginCode = "572000", Debit = 9.5m, Analytical = new List<Analytical> { analytic } };
			AccountingEntryDraft result = draft.ToAccountingEntry();
			// The result is a new object of the public type, with the scalar fields copied over.
			Assert.IsNotType<AccountingEntryDraftInternal>(result);
			Assert.Equal(3, result.EntryNumber);
			Assert.Equal("572000", result.OriginCode);
			Assert.Equal(9.5m, result.Debit);
			// The list is new but holds the same Analytical instances; a null list stays null.
			Assert.NotSame(draft.Analytical, result.Analytical);
			Assert.Same(analytic, Assert.Single(result.Analytical));
			Assert.Null(new AccountingEntryDraftInternal().ToAccountingEntry().Analytical);

			var line = new AccountSchemaLineInternal { Row = "C", Name = "Margen", FormulaType = AccountSchemaLineFormulaType.RowFormula, Formula = "A-B" }.ToAccountSchemaLine();
			Assert.IsNotType<AccountSchemaLineInternal>(line);
			Assert.Equal(new[] { "C", "Margen", "A-B" }, new[] { line.Row, line.Name, line.Formula });
		}
	}
}
