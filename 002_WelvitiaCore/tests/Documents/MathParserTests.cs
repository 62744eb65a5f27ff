/*
 * Tests for MathParser formulas whose names take their values from a dictionary or from the
 * ValueRequested event, and for its divide-by-zero switch. Each parser lives in a using block and
 * is disposed after its checks.
 */
using System;
using System.Collections.Generic;
using Welvitia.Core.Tools;
using Xunit;

namespace Welvitia.Core.Documents.Tests
{
	public class MathParserTests
	{
		[Fact]
		public void ComputeFormula_WithNamedValues()
		{
			using (var parser = new MathParser { KeyValuePairs = new Dictionary<string, decimal?> { { "a", 2m }, { "b", -3m } } })
			{
				// b is negative after "-", so it is kept in parentheses: 2 * (1 - (-3)) = 8.
				Assert.Equal(8m, parser.ComputeFormula("a * (1 - b)"));
				Assert.Equal(2.5m, parser.ComputeFormula("(a + 3) / 2"));
			}
			using (var parser = new MathParser())
			{
				// The handler resolves only "Horas" and leaves every other name without a value.
				parser.ValueRequested += (s, e) => { if (e.FormulaPart == "Horas") e.Value = 7.5m; };
				Assert.Equal(15m, parser.ComputeFormula("Horas*2"));
				// An unresolved name throws ArgumentNullException with that name as ParamName.
				var ex = Assert.Throws<ArgumentNullException>(() => parser.ComputeFormula("Horas*Precio"));
				Assert.Equal("Precio", ex.ParamName);
				// With true, an unresolved name stays in the text as it was.
				Assert.EndsWith("*Precio", parser.ReplaceFormulaParts("Horas*Precio", true));
			}
		}

		[Fact]
		public void ComputeFormula_DivideByZero()
		{
			using (var parser = new MathParser { KeyValuePairs = new Dictionary<string, decimal?> { { "a", 4m }, { "b", 0m } } })
			{
				Assert.Throws<DivideByZeroException>(() => parser.ComputeFormula("a/b"));
				parser.DivideByZeroException = false;
				// With the flag off, a zero divisor returns null instead of throwing.
				Assert.Null(parser.ComputeFormula("a/b"));
			}
		}
	}
}
