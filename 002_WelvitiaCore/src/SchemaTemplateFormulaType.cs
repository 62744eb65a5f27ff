/*
 * Names two finance schema template formula kinds, each carrying a localized description and a
 * one-letter reference value.
 */
using Welvitia.Core.Properties;

namespace Welvitia.Core
{
	public enum SchemaTemplateFormulaType
	{
		[LocalizedDescription("Finance_SchemaTemplate_ColumnFormula", typeof(Resources))]
		[ReferenceValue("F")]
		ColumnFormula = 0,

		[LocalizedDescription("Finance_SchemaTemplate_PeriodEntriesFormula", typeof(Resources))]
		[ReferenceValue("A")]
		PeriodEntries = 1
	}
}
