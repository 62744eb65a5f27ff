/*
 * Tests for the SQL string helpers. They split a SELECT into tables, fields, condition, grouping
 * and order and build it back, replace nested subqueries with numbered placeholders and restore
 * them, read the first table or alias of a FROM clause, build bracketed names, and produce the
 * pagination clause. Each assertion pairs a split with its rebuild where both exist.
 */
using System.Collections.Generic;
using Xunit;

namespace Welvitia.Core.Tools.Tests
{
    public class SqlTests
    {
        [Fact]
        public void SqlDecomposesAndRecomposesSelect()
        {
            // Keywords inside a literal or a subquery are not split points.
            const string select = "SELECT a, (SELECT MAX(x) FROM y WHERE z = 1) AS m FROM T WHERE b = 'x WHERE' AND c = 1 GROUP BY a ORDER BY a DESC";
            // The inner subquery stays whole inside the fields, and the WHERE inside the quoted
            // literal is kept inside the condition.
            Assert.True(SQL.DecomposeSelect(select, out string tables, out string fields, out string condition, out string group, out string order));
            Assert.Equal(new[] { "T", "a, (SELECT MAX(x) FROM y WHERE z = 1) AS m", "b = 'x WHERE' AND c = 1", "a", "a DESC" },
                new[] { tables, fields, condition, group, order });
            // A maxRecords of 10 adds TOP 10 right after SELECT. The other clauses are rebuilt in
            // their usual order.
            Assert.Equal("SELECT TOP 10 a, (SELECT MAX(x) FROM y WHERE z = 1) AS m FROM T WHERE b = 'x WHERE' AND c = 1 GROUP BY a ORDER BY a DESC",
                SQL.ComposeSelect(tables, fields, condition, group, order, 10));

            // A leading AND left by appended conditions is dropped; ORDER BY without GROUP BY.
            SQL.DecomposeSelect("select\nId FROM T WHERE AND x = 1 ORDER BY Id", out tables, out fields, out condition, out group, out order);
            // A lowercase keyword and a newline are accepted as separators. A missing GROUP BY
            // comes back as an empty string, not null.
            Assert.Equal(new[] { "T", "Id", "x = 1", "", "Id" }, new[] { tables, fields, condition, group, order });
            // With maxRecords 0 there is no TOP, and empty condition, group and order parts add no
            // clause.
            Assert.Equal("SELECT Id FROM T", SQL.ComposeSelect("T", "Id", maxRecords: 0));

            // Any statement that is not a SELECT makes DecomposeSelect return false.
            Assert.False(SQL.DecomposeSelect("UPDATE T SET a = 1", out tables, out fields, out condition, out group, out order));
            // SELECT must be a whole word, so "SELECTION" does not count.
            Assert.False(SQL.IsSelect("SELECTION FROM T"));
        }

        [Fact]
        public void SqlSplitsSubqueriesAndFindsThemByAlias()
        {
            const string sql = "SELECT * FROM (SELECT a FROM (SELECT a FROM T) AS x) AS y WHERE b IN (1,2)";
            List<string> queries = SQL.DecomposeToQueries(sql);
            // Each parenthesised subquery becomes <<n>>, where n is its index in the list,
            // numbered from the outermost inward. IN (1,2) holds no SELECT and stays in place.
            Assert.Equal(new[] { "SELECT * FROM (<<1>>) AS y WHERE b IN (1,2)", "SELECT a FROM (<<2>>) AS x", "SELECT a FROM T" }, queries);
            // Composing puts every placeholder back and rebuilds the original text exactly.
            Assert.Equal(sql, SQL.ComposeFromQueries(queries));
            // The body of the subquery aliased y is returned with its own inner subquery restored,
            // not as a placeholder.
            Assert.Equal("SELECT a FROM (SELECT a FROM T) AS x", SQL.FindQueryByAlias(sql, "y"));
            // An alias that is not found returns the whole statement rather than null.
            Assert.Equal(sql, SQL.FindQueryByAlias(sql, "z"));
            Assert.Equal("SELECT a FROM T", SQL.FindQueryByAlias("SELECT * FROM (SELECT a FROM T) AS x", "x"));
        }

        [Fact]
        public void SqlReadsFirstTableAndBuildsAliases()
        {
            // Only the first table is read; its alias and the joins that follow are ignored.
            Assert.Equal("Notas", SQL.GetFirstTableOfFrom("FROM Notas AS n LEFT OUTER JOIN Lineas ON n.Id = Lineas.IdNota"));
            Assert.Equal("n", SQL.GetFirstAliasOfFROM("FROM Notas AS n LEFT OUTER JOIN Lineas ON n.Id = Lineas.IdNota"));
            // With no alias, the table name serves as the alias.
            Assert.Equal("Clientes", SQL.GetFirstAliasOfFROM("FROM Clientes"));
            // A FROM that starts with a subquery has no first table, so the result is null.
            Assert.Null(SQL.GetFirstTableOfFrom("FROM (SELECT a FROM T) AS q"));

            // A null database gives just the bracketed table, aliased to its own name.
            Assert.Equal("[Notas] AS [Notas]", SQL.GetAliasTable(null, "Notas"));
            // A database adds the [dbo] schema between database and table, and an empty alias
            // leaves out the AS part.
            Assert.Equal("[Emp0001].[dbo].[Notas]", SQL.GetAliasTable("Emp0001", "Notas", ""));
            // The default field alias is "Table.Field", bracketed as one name.
            Assert.Equal("[Emp0001].[dbo].[Calendarios_Tipos_Dia].[Nombre] AS [Calendarios_Tipos_Dia.Nombre]",
                SQL.GetAliasField("Emp0001", "Calendarios_Tipos_Dia", "Nombre"));
            // A blank database counts as none, an already bracketed table is not bracketed twice,
            // and the given alias replaces the default.
            Assert.Equal("[T].[F] AS [x]", SQL.GetAliasField(" ", "[T]", "F", "x"));

            // The offset is (page − 1) × size: page 3 with 20 rows skips (3 − 1) × 20 = 40.
            Assert.Equal(" OFFSET 40 ROWS FETCH NEXT 20 ROWS ONLY", SQL.GetPaginationClause(3, 20));
            // Page 0 gives offset 0, not −20.
            Assert.Equal(" OFFSET 0 ROWS FETCH NEXT 20 ROWS ONLY", SQL.GetPaginationClause(0, 20));
        }
    }
}
