/*
 * Declares the data contracts for accounting: an entry header that owns its lines, flat draft
 * lines, and the lines and columns of account schemas and their templates, each pairing a formula
 * with a formula type. Every class is both [Serializable] and [DataContract], and only
 * [DataMember] properties travel under DataContractSerializer. Since no Name is given, each
 * property's name is its contract name, so renaming one changes the wire format.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Asiento contable con sus apuntes.
    /// </summary>
    [Serializable]
    [DataContract]
    public class AccountingEntry
    {
        [DataMember] public DateTime EntryDate { get; set; }
        [DataMember] public string JournalCode { get; set; }
        [DataMember] public string Reference { get; set; }
        [DataMember] public string DocumentInitial { get; set; }
        [DataMember] public string DocumentFinal { get; set; }
        [DataMember] public bool SummaryEntry { get; set; }
        /// <summary>
        /// SourceType records where the entry came from: draft, sales invoice, invoice group or
        /// portfolio. PorfolioOrigin and InvoiceIds carry source details alongside it.
        /// </summary>
        [DataMember] public AccountingEntrySourceType SourceType { get; set; }
        [DataMember] public PortfolioMovementOrigin PorfolioOrigin { get; set; }
        [DataMember] public List<long> InvoiceIds { get; set; }
        /// <summary>
        /// Lines is an auto-property that starts null, so callers must create the list before
        /// adding lines.
        /// </summary>
        [DataMember] public List<AccountingEntryLine> Lines { get; set; }
    }

    /// <summary>
    /// Apunte de un asiento contable.
    /// </summary>
    [Serializable]
    [DataContract]
    public class AccountingEntryLine
    {
        [DataMember] public AccountingOriginType OriginType { get; set; }
        [DataMember] public string OriginCode { get; set; }
        /// <summary>
        /// Debit and Credit are paired with CurrencyDebit and CurrencyCredit, which hold the
        /// amounts in CurrencyCode. All four are non-nullable and default to 0.
        /// </summary>
        [DataMember] public decimal Debit { get; set; }
        [DataMember] public decimal Credit { get; set; }
        [DataMember] public string CurrencyCode { get; set; }
        [DataMember] public decimal CurrencyDebit { get; set; }
        [DataMember] public decimal CurrencyCredit { get; set; }
        /// <summary>
        /// Unknown is the zero value of TaxType and so the default, matching a line that carries no
        /// TaxCode.
        /// </summary>
        [DataMember] public TaxType TaxType { get; set; }
        [DataMember] public string TaxCode { get; set; }
    }

    /// <summary>
    /// Apunte de un borrador de asientos.
    /// </summary>
    [Serializable]
    [DataContract]
    public class AccountingEntryDraft
    {
        /// <summary>
        /// A draft has no header object: each line carries its own EntryNumber and EntryDate.
        /// </summary>
        [DataMember] public int EntryNumber { get; set; }
        [DataMember] public DateTime EntryDate { get; set; }
        [DataMember] public AccountingOriginType OriginType { get; set; }
        [DataMember] public string OriginCode { get; set; }
        /// <summary>
        /// These amounts are nullable, unlike those of AccountingEntryLine, so a draft line can
        /// leave a side unset rather than zero.
        /// </summary>
        [DataMember] public decimal? Debit { get; set; }
        [DataMember] public decimal? Credit { get; set; }
        [DataMember] public string CurrencyCode { get; set; }
        [DataMember] public decimal? CurrencyDebit { get; set; }
        [DataMember] public decimal? CurrencyCredit { get; set; }
        [DataMember] public List<Analytical> Analytical { get; set; }
    }

    /// <summary>
    /// Internal draft entry.
    /// </summary>
    [Serializable]
    [DataContract]
    public class AccountingEntryDraftInternal : AccountingEntryDraft
    {
    }

    /// <summary>
    /// Línea de un esquema contable.
    /// </summary>
    [Serializable]
    [DataContract]
    public class AccountSchemaLine
    {
        [DataMember] public string Row { get; set; }
        [DataMember] public string Name { get; set; }
        /// <summary>
        /// FormulaType states how Formula is meant to be read; both are stored as given, with no
        /// parsing here.
        /// </summary>
        [DataMember] public AccountSchemaLineFormulaType FormulaType { get; set; }
        [DataMember] public string Formula { get; set; }
    }

    /// <summary>
    /// Internal account schema line.
    /// </summary>
    [Serializable]
    [DataContract]
    public class AccountSchemaLineInternal : AccountSchemaLine
    {
    }

    /// <summary>
    /// Columna de una plantilla de esquema contable.
    /// </summary>
    [Serializable]
    [DataContract]
    public class SchemaTemplateColumn
    {
        [DataMember] public string Column { get; set; }
        [DataMember] public string Name { get; set; }
        [DataMember] public SchemaTemplateFormulaType FormulaType { get; set; }
        [DataMember] public string Formula { get; set; }
    }
}
