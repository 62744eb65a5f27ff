/*
 * Validates accounting data and throws a HandledException with a localized resource message at the
 * first rule that fails. ValidateAccountingEntry, ValidateDraft, ValidateSchemaLines and
 * ValidateSchemaColumns each run a fixed sequence of public boolean predicates, with group-level
 * checks before per-item checks, so the order decides which message is reported. The predicates
 * hold no state and can also be called alone. Most return true when their rule holds, while the
 * Duplicated and AlreadyExists helpers return true when a clash is found. Row and column formulas
 * are split on the four arithmetic operators, and the pieces are matched against known codes
 * without regard to case.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Welvitia.Core.Models;
using Welvitia.Core.Properties;
using Welvitia.Core.Exceptions;

namespace Welvitia.Core
{
	public static class FinanceInternal
	{
		public const int ACCOUNT_MIN_DIGITS = 6;
		public const int ACCOUNT_MAX_DIGITS = 12;

		/// <summary>
		/// Delegates to Formats.AccountingAccount, passing the digit count and trailing-zero flag
		/// unchanged.
		/// </summary>
		public static string FormatAccountingAccount(string account, int digits, bool addTrailingZeros = false)
		{
			return Welvitia.Core.Formats.AccountingAccount(account, digits, addTrailingZeros);
		}

		/// <summary>
		/// Validates entries in list order and stops at the first one that throws, so later entries
		/// are not checked.
		/// </summary>
		public static void ValidateAccountingEntries(List<AccountingEntry> items, int? digitsForAccounts = null)
		{
			foreach (var item in items)
			{
				ValidateAccountingEntry(item, digitsForAccounts);
			}
		}

		/// <summary>
		/// Checks run in this order: date, journal code against source type, invoice ids against
		/// source type, summary documents, presence of lines, balance, then each line in turn.
		/// </summary>
		public static void ValidateAccountingEntry(AccountingEntry item, int? digitsForAccounts = null)
		{
			if (!AccountingEntryIsDateFilled(item))
				throw new HandledException(string.Format(Resources.Data_Required, Formats.NameInMessage(Resources.Finance_AccountingEntry_Date)));

			if (!AccountingEntrySourceDraftJournalCodeFilled(item))
				throw new HandledException(Resources.Finance_AccountingEntry_InvalidJournalCode);

			if (!AccountingEntrySourceWithInvoiceIdsValid(item))
				throw new HandledException(Resources.Finance_AccountingEntry_InvalidInvoiceId);

			// A summary entry must name a first and a last document, and the two must differ when
			// case is ignored, so "A1" to "a1" is rejected.
			if (item.SummaryEntry)
			{
				if (string.IsNullOrWhiteSpace(item.DocumentInitial) || string.IsNullOrWhiteSpace(item.DocumentFinal))
					throw new HandledException(Resources.Finance_AccountingEntry_InvalidSummaryEntry_EmptyDocuments);
				if (string.Equals(item.DocumentInitial, item.DocumentFinal, StringComparison.OrdinalIgnoreCase))
					throw new HandledException(Resources.Finance_AccountingEntry_InvalidSummaryEntry_EqualsDocuments);
			}

			// A null or empty line list is rejected here, because the balance check below finds no
			// totals to compare and would pass it.
			if (item.Lines == null || item.Lines.Count == 0)
			{
				throw new HandledException(Resources.Finance_AccountingEntry_LinesRequired);
			}

			if (!AccountingEntryAllLinesAreBalanced(item.Lines))
				throw new HandledException(Resources.Finance_AllAccountingEntriesMustBeBalanced);

			// Each line needs an origin code and currency amounts paired with a currency code.
			// Bank codes must be digit-only, account codes must be digit-only and of the
			// configured length when digitsForAccounts is given, and tax type and tax code must be
			// set together.
			foreach (var line in item.Lines)
			{
				if (string.IsNullOrEmpty(line.OriginCode))
					throw new HandledException(Resources.Finance_AccountingOriginCodeRequired);

				if (!AccountingEntryLineCheckCurrencyMode(line))
					throw new HandledException(Resources.Finance_AmountAndCurrencyAmountNotProperlySetUp);

				if (!AccoutingEntryLineCheckAccountingBankCode(line))
					throw new HandledException(Resources.Finance_InvalidBankCode);

				if (!AccountingEntryLineCheckAccountingAccountFormat(line, digitsForAccounts))
					throw new HandledException(Resources.Finance_InvalidAccountingAccountFormat);

				if (!AccountingEntryLineTaxTypeIsFilled(line))
					throw new HandledException(Resources.Finance_AccountingEntry_InvalidTaxCode);
			}
		}

		/// <summary>
		/// The two list-wide rules run before any per-row rule, so an unbalanced draft reports the
		/// imbalance even when one of its rows also lacks an origin code.
		/// </summary>
		public static void ValidateDraft(List<AccountingEntryDraft> items, int digitsForAccountingAccounts)
		{
			if (!SameDatesForEntriesWithSameNumber(items))
			{
				throw new HandledException(Resources.Finance_InvalidDatesInAccountingEntriesWithSameNumber);
			}
			if (!AllEntriesAreBalanced(items))
			{
				throw new HandledException(Resources.Finance_AllAccountingEntriesMustBeBalanced);
			}
			// Each row then needs an origin code, at least one of debit or credit, consistent
			// currency fields, and an origin code that fits the bank and account rules.
			foreach (var item in items)
			{
				if (String.IsNullOrEmpty(item.OriginCode))
				{
					throw new HandledException(Resources.Finance_AccountingOriginCodeRequired);
				}
				if (!DebitCreditFilled(item))
				{
					throw new HandledException(Resources.Finance_CreditDebitRequired);
				}
				if (!CheckCurrencyMode(item))
				{
					throw new HandledException(Resources.Finance_AmountAndCurrencyAmountNotProperlySetUp);
				}
				if (!CheckAccountingBankCode(item))
				{
					throw new HandledException(Resources.Finance_InvalidBankCode);
				}
				if (!CheckAccountingAccountFormat(item, digitsForAccountingAccounts))
				{
					throw new HandledException(Resources.Finance_InvalidAccountingAccountFormat);
				}
			}
		}

		
		/// <summary>
		/// Duplicate row codes are checked across the whole list first. Then each line, in order,
		/// needs a row code and a name, must not use its own row in its formula, and may only
		/// reference rows that exist in this list.
		/// </summary>
		public static void ValidateSchemaLines(List<AccountSchemaLine> items)
		{
			// duplicated keys
			if (SchemaLineCodesDuplicated(items))
			{
				throw new HandledException(Resources.Finance_AccountingSchema_DuplicatedKey);
			}

			foreach (var item in items)
			{
				// CODE: required
				if (!SchemaLineCodeRequired(item))
				{
					throw new HandledException(string.Format(Resources.Data_Required, Formats.NameInMessage(Resources.Row)));
				}
				// NAME: required
				if (!SchemaLineNameRequired(item))
				{
					// The message is followed by the row label and the formatted row code in
					// parentheses, so the user can find the failing line.
					throw new HandledException(string.Format(Resources.Data_Required, Formats.NameInMessage(Resources.Name)) + " (" + Resources.Row + " " + Formats.CodeInMessage(item.Row) + ")");
				}

				// error in formula -> forumula references itself
				if (!SchemaLineFormulaReferenceItself(item))
				{
					throw new HandledException(Resources.Finance_AccountingSchema_FormulaReferencingToItSelf + " (" + Resources.Row + " " + Formats.CodeInMessage(item.Row) + ")");
				}

				// error in formula -> forumula references to non existing rows
				if (!SchemaLineInThisFormulaExist(item, items))
				{
					throw new HandledException(Resources.Finance_AccountingSchema_NotAllRowsInFormulaExist + " (" + Resources.Row + " " + Formats.CodeInMessage(item.Row) + ")");
				}
			}
		}

		/// <summary>
		/// Column names (ignoring case) and column codes are checked for duplicates across the list
		/// before any per-column rule. Per column the order is code, name, self-reference, formula
		/// presence, period pattern, then existence of referenced columns.
		/// </summary>
		public static void ValidateSchemaColumns(List<SchemaTemplateColumn> items)
		{
			if (SchemaColumnNamesDuplicated(items))
			{
				throw new HandledException(Resources.Finance_AccountingSchema_ColumnNameAlreadyExist);
			}

			if (SchemaColumnCodeDuplicated(items))
			{
				throw new HandledException(Resources.Finance_AccountingSchema_DuplicatedKey);
			}

			foreach (var item in items)
			{
				// CODE: required
				if (!SchemaColumnsCodeRequired(item))
				{
					throw new HandledException(string.Format(Resources.Data_Required, Formats.NameInMessage(Resources.Column)));
				}
				// NAME: required
				if (!SchemaColumnsNameRequired(item))
				{
					throw new HandledException(string.Format(Resources.Data_Required, Formats.NameInMessage(Resources.Name)) + " (" + Resources.Column + " " + Formats.CodeInMessage(item.Column) + ")");
				}

				// error in formula -> forumula references itself
				if (!SchemaColumnFormulaReferenceItself(item))
				{
					throw new HandledException(Resources.Finance_AccountingSchema_FormulaReferencingToItSelf + " (" + Resources.Column + " " + Formats.CodeInMessage(item.Column) + ")");
				}

				// error in formula -> formula required
				if (!SchemaColumnFormulaRequired(item))
				{
					throw new HandledException(Resources.Finance_SchemaColumn_FormulaCannotBeEmpty + " (" + Resources.Column + " " + Formats.CodeInMessage(item.Column) + ")");
				}
				// error in formula -> formula format not correct
				if (!SchemaColumnCorrectFormulaPeriodEntryPattern(item))
				{
					throw new HandledException(Resources.Finance_SchemaColumn_FormulaPeriodEntriesNotFollowPattern + " (" + Resources.Column + " " + Formats.CodeInMessage(item.Column) + ")");
				}

				// error in formula -> forumula references to non existing rows
				if (!SchemaColumnsInThisFormulaExist(item, items))
				{
					throw new HandledException(Resources.Finance_AccountingSchema_NotAllColumnsInFormulaExist + " (" + Resources.Column + " " + Formats.CodeInMessage(item.Column) + ")");
				}
			}
		}
		
		/// <summary>
		/// Only bank-type origins are restricted: their origin code must consist of digits only.
		/// Every other origin type passes.
		/// </summary>
		public static bool CheckAccountingBankCode(AccountingEntryDraft item)
		{
			return (item.OriginType != AccountingOriginType.Bank || Welvitia.Core.Convert.StringIsDigitsOnly(item.OriginCode));
		}

		/// <summary>
		/// Two rules apply to account-type origins. When a digit count is given, a non-empty code
		/// must have exactly that length, so with 8 digits the 7-character "4300001" fails. The
		/// code must also be digits only. Other origin types pass both rules.
		/// </summary>
		public static bool CheckAccountingAccountFormat(AccountingEntryDraft item, int? digitsForAccountingAccounts = null)
		{
			/*
			 * DIGITOS CONTABLES
			 */
			if (digitsForAccountingAccounts.HasValue)
			{
				if (item.OriginType == AccountingOriginType.Account && !String.IsNullOrEmpty(item.OriginCode) && item.OriginCode.Length != digitsForAccountingAccounts)
				{
					return false;
				}
			}
			/*
			 * SOLO DIGITOS
			 */
			return (item.OriginType != AccountingOriginType.Account || Welvitia.Core.Convert.StringIsDigitsOnly(item.OriginCode));
		}

		/// <summary>
		/// For each draft row, every row with the same entry number must carry the same date. The
		/// nested scan compares each row against the whole list, so any mismatch inside one entry
		/// number returns false.
		/// </summary>
		public static bool SameDatesForEntriesWithSameNumber(List<AccountingEntryDraft> items)
		{
			//validate all entries with same number and date
			foreach (var item in items)
			{
				if (items.Where(i => i.EntryNumber == item.EntryNumber).Any(i => i.EntryDate != item.EntryDate)) 
					return false;
			}

			return true;
		}

		/// <summary>
		/// Groups rows by entry number and compares summed credit with summed debit, counting a
		/// missing amount as zero. For example, rows with debit 100, credit 60 and credit 40 under
		/// one number balance.
		/// </summary>
		public static bool AllEntriesAreBalanced(List<AccountingEntryDraft> items)
		{
			var entriesGroups = items.GroupBy(a => a.EntryNumber).Select(a => new { Credit = a.Sum(b => b.Credit.GetValueOrDefault(0)), Debit = a.Sum(b => b.Debit.GetValueOrDefault(0)) }).ToList();
			foreach (var item in entriesGroups)
			{
				if (item.Credit != item.Debit)
					return false;
			}
			return true;
		}

		/// <summary>
		/// A row passes if either side has a value, including an explicit zero.
		/// </summary>
		public static bool DebitCreditFilled(AccountingEntryDraft item)
		{
			return item.Debit.HasValue || item.Credit.HasValue;
		}

		/// <summary>
		/// Returns false at the first row that fails CheckCurrencyMode.
		/// </summary>
		public static bool CheckCurrenciesMode(List<AccountingEntryDraft> items)
		{
			foreach (var item in items)
			{
				if (!CheckCurrencyMode(item))
				{
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// A currency code needs at least one currency amount, and any currency amount needs a
		/// code. When a code is present, each side's base and currency amounts must be set
		/// together. For example, code set with Debit 100 and CurrencyDebit null returns false.
		/// With no code and no currency amounts, the base amounts are not checked here.
		/// </summary>
		public static bool CheckCurrencyMode(AccountingEntryDraft item)
		{
			if (!string.IsNullOrWhiteSpace(item.CurrencyCode))
			{
				if (item.CurrencyDebit == null && item.CurrencyCredit == null)
				{
					return false;
				}
			}
			if (item.CurrencyDebit != null || item.CurrencyCredit != null)
			{
				if (string.IsNullOrWhiteSpace(item.CurrencyCode))
				{
					return false;
				}
			}
			if (!string.IsNullOrWhiteSpace(item.CurrencyCode))
			{
				if (item.Debit != null || item.CurrencyDebit != null)
				{
					if (item.Debit == null || item.CurrencyDebit == null) return false;
				}
				if (item.Credit != null || item.CurrencyCredit != null)
				{
					if (item.Credit == null || item.CurrencyCredit == null) return false;
				}
			}
			return true;
		}

		/// <summary>
		/// Only ColumnFormula columns are checked here, against the codes of every column in the
		/// list.
		/// </summary>
		public static bool SchemaColumnsInThisFormulaExist(SchemaTemplateColumn currentItem, List<SchemaTemplateColumn> items)
		{
			// error in formula -> forumula references to non existing rows
			if (currentItem.FormulaType == SchemaTemplateFormulaType.ColumnFormula && !string.IsNullOrEmpty(currentItem.Formula))
			{
				return AllCodesInThisFormulaExist(currentItem.Formula, items.Select(i => i.Column).ToList());
			}
			return true;
		}

		public static bool SchemaColumnsCodeRequired(SchemaTemplateColumn item)
		{
			return !String.IsNullOrEmpty(item.Column);
		}

		public static bool SchemaColumnsNameRequired(SchemaTemplateColumn item)
		{
			return !String.IsNullOrEmpty(item.Name);
		}

		/// <summary>
		/// Duplicates are found by comparing the number of case-insensitive groups with the list
		/// length, so "Total" and "TOTAL" count as one name.
		/// </summary>
		public static bool SchemaColumnNamesDuplicated(List<SchemaTemplateColumn> items)
		{
			return (items.GroupBy(c => c.Name, StringComparer.InvariantCultureIgnoreCase).Count() != items.Count);
		}

		public static bool SchemaColumnCodeDuplicated(List<SchemaTemplateColumn> items)
		{
			return (items.GroupBy(c => c.Column, StringComparer.InvariantCultureIgnoreCase).Count() != items.Count);
		}

		//forumula required
		public static bool SchemaColumnFormulaRequired(SchemaTemplateColumn item)
		{
			if (item.FormulaType == SchemaTemplateFormulaType.PeriodEntries) return true;
			return !string.IsNullOrWhiteSpace(item.Formula);
		}

		//forumula format
		public static bool SchemaColumnCorrectFormulaPeriodEntryPattern(SchemaTemplateColumn item)
		{
			const string regexFormulaPeriodPattern = @"(?<signo>^[+-])(?<valor>\d{1,})(?<indicador>[MYmyaADd]$)";
			if (item.FormulaType == SchemaTemplateFormulaType.ColumnFormula) return true;
			if (string.IsNullOrWhiteSpace(item.Formula)) return true;
			return System.Text.RegularExpressions.Regex.Match(item.Formula, regexFormulaPeriodPattern).Success;
		}

		/// <summary>
		/// Returns false when any operator-separated piece of the formula equals the column's own
		/// code ignoring case, so column C with formula "A+c" fails. Blank formulas, a null code
		/// and period-entry columns pass.
		/// </summary>
		public static bool SchemaColumnFormulaReferenceItself(SchemaTemplateColumn item)
		{

			if (string.IsNullOrWhiteSpace(item.Formula)) return true;
			if (item.Column == null) return true;
			if (item.FormulaType == SchemaTemplateFormulaType.PeriodEntries) return true;
			List<string> formulaParts = item.Formula.Split('+', '-', '*', '/').ToList();
			if (formulaParts.Any(ki => item.Column.Equals(ki, StringComparison.OrdinalIgnoreCase))) return false;
			return true;
		}

		/// <summary>
		/// Only RowFormula lines are checked. The known row codes come from the whole list,
		/// including the line itself.
		/// </summary>
		public static bool SchemaLineInThisFormulaExist(AccountSchemaLine currentItem, List<AccountSchemaLine> items)
		{
			// error in formula -> forumula references to non existing rows
			if (currentItem.FormulaType == AccountSchemaLineFormulaType.RowFormula && !string.IsNullOrEmpty(currentItem.Formula))
			{
				return AllCodesInThisFormulaExist(currentItem.Formula, items.Select(i => i.Row).ToList());
			}
			return true;
		}

		/// <summary>
		/// Same group-count test as for row codes, using the default case-sensitive comparison.
		/// </summary>
		public static bool SchemaLineNamesDuplicated(List<AccountSchemaLine> items)
		{
			return (items.GroupBy(c => c.Name).Count() != items.Count);
		}

		/// <summary>
		/// Uses the default string comparison, so row codes that differ only in case are not
		/// counted as duplicates here, although formula lookups ignore case.
		/// </summary>
		public static bool SchemaLineCodesDuplicated(List<AccountSchemaLine> items)
		{
			return (items.GroupBy(c => c.Row).Count() != items.Count);
		}

		/// <summary>
		/// Returns true when the formula does not use the line's own row code. Accounts-summary
		/// lines and blank formulas are skipped, and a null row code never matches.
		/// </summary>
		public static bool SchemaLineFormulaReferenceItself(AccountSchemaLine item)
		{
			if (string.IsNullOrWhiteSpace(item.Formula)) return true;
			if (item.FormulaType == AccountSchemaLineFormulaType.AccountsSummary) return true;
			List<string> formulaParts = item.Formula.Split('+', '-', '*', '/').ToList();
			if (formulaParts.Any(ki => item.Row != null && item.Row.Equals(ki, StringComparison.OrdinalIgnoreCase))) return false;
			return true;
		}

		public static bool SchemaLineCodeRequired(AccountSchemaLine item)
		{
			return !String.IsNullOrEmpty(item.Row);
		}

		public static bool SchemaLineNameRequired(AccountSchemaLine item)
		{
			return !String.IsNullOrEmpty(item.Name);
		}

		/// <summary>
		/// Every operator-separated piece must be a known code, ignoring case. Pieces are not
		/// trimmed and numbers are not skipped. With codes R1 and R2, "R1+R2" passes, but "R1 +
		/// R2", "R1*2" and "R1+" fail because "R1 ", "2" and the empty piece are not codes.
		/// </summary>
		private static bool AllCodesInThisFormulaExist(string formulaToValidate, List<string> existingCodesInItems)
		{
			if (string.IsNullOrWhiteSpace(formulaToValidate)) return true;
			List<string> formulaParts = formulaToValidate.Split('+', '-', '*', '/').ToList();
			if (formulaParts == null || !formulaParts.Any()) return true;
			if (formulaParts.Any(ki => !existingCodesInItems.Contains(ki, StringComparer.OrdinalIgnoreCase))) return false;
			return true;
		}

		/// <summary>
		/// Membership test that ignores case; NameAlreadyExists below works the same way for names.
		/// </summary>
		public static bool CodeAlreadyExists(string codeToValidate, List<string> existingCodesInItems)
		{
			if (existingCodesInItems.Contains(codeToValidate, StringComparer.OrdinalIgnoreCase)) return true;
			return false;
		}

		public static bool NameAlreadyExists(string nameToValidate, List<string> existingNamesInItems)
		{
			if (existingNamesInItems.Contains(nameToValidate, StringComparer.OrdinalIgnoreCase)) return true;
			return false;
		}

		/// <summary>
		/// DateTime.MinValue is the default value of an unset DateTime, so it is taken to mean no
		/// date was entered.
		/// </summary>
		public static bool AccountingEntryIsDateFilled(AccountingEntry item)
		{
			return item.EntryDate != DateTime.MinValue;
		}

		/// <summary>
		/// Entries from an accounting draft need a journal code or a reference; entries from any
		/// other source must have no journal code.
		/// </summary>
		public static bool AccountingEntrySourceDraftJournalCodeFilled(AccountingEntry item)
		{
			if (item.SourceType == AccountingEntrySourceType.FromAccountingDraft)
				return !string.IsNullOrEmpty(item.JournalCode) || !string.IsNullOrEmpty(item.Reference);
			else
				return string.IsNullOrEmpty(item.JournalCode);
		}

		/// <summary>
		/// Sales-invoice and invoice-group sources need at least one invoice id. Any other source
		/// must have none, and null counts as none.
		/// </summary>
		public static bool AccountingEntrySourceWithInvoiceIdsValid(AccountingEntry item)
		{
			if (item.SourceType == AccountingEntrySourceType.FromSalesInvoice || item.SourceType == AccountingEntrySourceType.FromSalesInvoiceGroup)
			{
				return item.InvoiceIds != null && item.InvoiceIds.Any();
			}
			else
			{
				return !(item.InvoiceIds != null && item.InvoiceIds.Any());
			}
		}

		/// <summary>
		/// Portfolio-sourced entries need a known portfolio origin; all others must leave it
		/// Unknown.
		/// </summary>
		public static bool AccountingEntrySourcePortfolioOriginFilled(AccountingEntry item)
		{
			if (item.SourceType == AccountingEntrySourceType.FromPortfolio)
				return item.PorfolioOrigin != PortfolioMovementOrigin.Unknown;
			else
				return item.PorfolioOrigin == PortfolioMovementOrigin.Unknown;
		}

		/// <summary>
		/// Groups every line under one constant key, so this compares total credit with total debit
		/// for the whole entry. An empty list yields no group and returns true.
		/// </summary>
		public static bool AccountingEntryAllLinesAreBalanced(List<AccountingEntryLine> lines)
		{
			var entriesGroups = lines.GroupBy(a => 1).Select(a => new { Credit = a.Sum(b => b.Credit), Debit = a.Sum(b => b.Debit) }).ToList();
			foreach (var item in entriesGroups)
			{
				if (item.Credit != item.Debit)
					return false;
			}
			return true;
		}

		/// <summary>
		/// Same rules as CheckCurrencyMode, with zero standing for an absent amount. A currency
		/// code needs a non-zero currency amount, and a non-zero currency amount needs a code. With
		/// a code, each side's base and currency amounts must both be zero or both non-zero.
		/// </summary>
		public static bool AccountingEntryLineCheckCurrencyMode(AccountingEntryLine line)
		{
			if (!string.IsNullOrWhiteSpace(line.CurrencyCode))
			{
				if (line.CurrencyCredit == decimal.Zero && line.CurrencyDebit == decimal.Zero)
				{
					return false;
				}
			}
			if (line.CurrencyCredit != decimal.Zero || line.CurrencyDebit != decimal.Zero)
			{
				if (string.IsNullOrWhiteSpace(line.CurrencyCode))
				{
					return false;
				}
			}
			if (!string.IsNullOrWhiteSpace(line.CurrencyCode))
			{
				if (line.Credit != decimal.Zero || line.CurrencyCredit != decimal.Zero)
				{
					if (line.Credit == decimal.Zero || line.CurrencyCredit == decimal.Zero) return false;
				}
				if (line.Debit != decimal.Zero || line.CurrencyDebit != decimal.Zero)
				{
					if (line.Debit == decimal.Zero || line.CurrencyDebit == decimal.Zero) return false;
				}
			}
			return true;
		}

		/// <summary>
		/// Bank-origin lines need a digit-only origin code; other origin types pass.
		/// </summary>
		public static bool AccoutingEntryLineCheckAccountingBankCode(AccountingEntryLine line)
		{
			return (line.OriginType != AccountingOriginType.Bank || Welvitia.Core.Convert.StringIsDigitsOnly(line.OriginCode));
		}

		/// <summary>
		/// Line-level twin of CheckAccountingAccountFormat, with the same exact-length and
		/// digit-only rules for account-type origins.
		/// </summary>
		public static bool AccountingEntryLineCheckAccountingAccountFormat(AccountingEntryLine line, int? digitsForAccountingAccounts = null)
		{
			/*
			 * DIGITOS CONTABLES
			 */
			if (digitsForAccountingAccounts.HasValue)
			{
				if (line.OriginType == AccountingOriginType.Account && !string.IsNullOrEmpty(line.OriginCode) && line.OriginCode.Length != digitsForAccountingAccounts)
				{
					return false;
				}
			}
			/*
			 * SOLO DIGITOS
			 */
			return (line.OriginType != AccountingOriginType.Account || Welvitia.Core.Convert.StringIsDigitsOnly(line.OriginCode));
		}

		/// <summary>
		/// Tax type and tax code must be set together, so Unknown with a code, or a known type
		/// without one, fails.
		/// </summary>
		public static bool AccountingEntryLineTaxTypeIsFilled(AccountingEntryLine line)
		{
			if (line.TaxType == TaxType.Unknown && !string.IsNullOrEmpty(line.TaxCode)) return false;
			if (line.TaxType != TaxType.Unknown && string.IsNullOrEmpty(line.TaxCode)) return false;
			return true;
		}

		/// <summary>
		/// Appends the journal code to a fixed prefix, giving one key per journal; a null code
		/// yields the prefix alone.
		/// </summary>
		public static string GetAccountingJournalLockCode(string journalCode)
		{
			return "Contabilidad_Borradores#" + journalCode;
		}
	}
}
