using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

using Welvitia.Core.Configuration;

namespace Welvitia.Core
{
    /// <summary>
    /// Class for disassembling SQL expressions in their fundamental parts.
    /// </summary>
    public class SQL
    {
        /// <summary>
        /// Check if it is a SELECT instruction.
        /// </summary>
        /// <param name="expression">SQL expression that is checked if it is SELECT.</param>
        /// <returns>True if SQL expression is SELECT instruction.</returns>
        public static bool IsSelect(string expression)
        {
            // New lines are replaced first so that "SELECT" followed by a line break still counts.
            // The trailing space keeps names that only begin with SELECT from matching.
            return expression.Replace(Environment.NewLine, " ").Trim().StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Separates the SELECT instruction into its FROM, WHERE, GROUP and ORDER clauses
        /// </summary>
        /// <param name="expression">SQL expression that is decomposed in their basic clauses (FROM, WHERE, GROUP, ORDER).</param>
        /// <param name="tables">Tables of FROM.</param>
        /// <param name="fields">Fields of SELECT.</param>
        /// <param name="condition">Condition of WHERE.</param>
        /// <param name="group">Fields of GROUP.</param>
        /// <param name="order">Fields of ORDER.</param>
        /// <returns>True if expression contains SELECT.</returns>
        public static bool DecomposeSelect(string expression, out string tables, out string fields, out string condition, out string group, out string order)
        {
            tables = string.Empty;
            fields = string.Empty;
            condition = string.Empty;
            group = string.Empty;
            order = string.Empty;
            // The split expects the clauses in the order FROM, WHERE, GROUP BY, ORDER BY; each
            // found clause is split off the remainder that comes before it.
            expression = expression.Replace(Environment.NewLine, " ").Trim();
            if (!IsSelect(expression))
            {
                return false;
            }
            else
            {
                expression = Strings.SubstringStartsWith(expression, "SELECT ");
                // Without a FROM, fields keep the whole text after SELECT and the other outputs
                // stay empty, yet the method still returns true.
                DecomposeClause(expression, "FROM", out fields, out tables);
                if (!string.IsNullOrEmpty(tables))
                {
                    DecomposeClause(tables, "WHERE", out tables, out condition);
                    if (string.IsNullOrEmpty(condition))
                    {
                        DecomposeClause(tables, "GROUP BY", out tables, out group);
                        if (string.IsNullOrEmpty(group))
                            DecomposeClause(tables, "ORDER BY", out tables, out order);
                        else
                            DecomposeClause(group, "ORDER BY", out group, out order);
                    }
                    else
                    {
                        DecomposeClause(condition, "GROUP BY", out condition, out group);
                        if (string.IsNullOrEmpty(group))
                            DecomposeClause(condition, "ORDER BY", out condition, out order);
                        else
                            DecomposeClause(group, "ORDER BY", out group, out order);
                        if (!string.IsNullOrEmpty(condition))
                        {
                            // A leading AND or OR left on the condition is stripped, so a WHERE
                            // built by appending conditions can be recomposed.
                            condition = Strings.SubstringStartsWith(condition, "AND ");
                            condition = Strings.SubstringStartsWith(condition, "OR ");
                        }
                    }
                }                
                return true;
            }
        }

        private static void DecomposeClause(string expression, string clause, out string beforeClause, out string afterClause)
        {
            beforeClause = expression;
            afterClause = string.Empty;
            // Quoted strings and balanced parenthesised groups are matched as alternatives, so a
            // keyword inside a literal or a subquery is consumed by those groups and is never
            // taken as the split point. Only the first top-level match is used.
            string pattern = string.Format(@"(?<clause>\b{0}\b)|(?<text>'.*?')|(?<expression>\((?>[^()]+|\((?<Depth>)|\)(?<-Depth>))*(?(Depth)(?!))\))", clause);
            MatchCollection matches = Regex.Matches(expression, pattern, RegexOptions.IgnoreCase);
            foreach (Match match in matches)
            {
                Group group = match.Groups["clause"];
                if (group.Success)
                {
                    beforeClause = expression.Substring(0, group.Index).Trim();
                    // clause.Length is used for the skip because the regex matches exactly the
                    // keyword text, case insensitively.
                    afterClause = expression.Substring(group.Index + clause.Length).Trim();
                    break;
                }
            }
        }

        /// <summary>
        /// Composes a SELECT statement from its main clauses
        /// </summary>
        /// <param name="tables">Tables of FROM.</param>
        /// <param name="fields">Fields of SELECT.</param>
        /// <param name="condition">Condition of WHERE.</param>
        /// <param name="group">Fields of GROUP.</param>
        /// <param name="order">Fields of ORDER.</param>
        /// <param name="maxRecords">Maximum number of records to extract. Default = 0 for everything.</param>
        public static string ComposeSelect(string tables, string fields, string condition = "", string group = "", string order = "", int maxRecords = 0)
        {
            StringBuilder str = new StringBuilder();

            // TOP is emitted only for a positive maxRecords; zero or a negative value returns
            // every row.
            if (maxRecords > 0)
                str.Append(string.Format("SELECT TOP {0} {1} FROM {2}", Data.ToSQLNumber(maxRecords), fields, tables));
            else
                str.Append(string.Format("SELECT {0} FROM {1}", fields, tables));

            if (!string.IsNullOrEmpty(condition)) str.Append(string.Format(" WHERE {0}", condition));
            if (!string.IsNullOrEmpty(group)) str.Append(string.Format(" GROUP BY {0}", group));
            if (!string.IsNullOrEmpty(order)) str.Append(string.Format(" ORDER BY {0}", order));

            return str.ToString();
        }

        /// <summary>
        /// Decomposes an SQL expression into several SELECT sentences.
        /// </summary>
        /// <param name="expression">SQL expression that is decomposed into several SELECT sentences.</param>
        /// <returns>SELECT statement separated into a list of queries.</returns>
        public static List<string> DecomposeToQueries(string expression)
        {
            List<string> lstExpressions = new List<string>() { expression };
            return DecomposeToQueries(lstExpressions.Count - 1, lstExpressions);
        }

        /// <summary>
        /// Replaces each top-level parenthesised SELECT in queries[index] with a
        /// "&lt;&lt;n&gt;&gt;" placeholder, where n is the subquery's position in the list, then
        /// recurses into the newly added entries. Index 0 always stays the outer statement.
        /// </summary>
        private static List<string> DecomposeToQueries(int index, List<string> queries)
        {
            StringBuilder str = new StringBuilder();
            string expression = queries[index];
            int count = queries.Count;

            string pattern = @"^[^\(\)]*(((?<Open>\()[^\(\)]*)+((?<Close-Open>\))[^\(\)]*)+)*(?(<Open>)(?!))$";
            Match m = Regex.Match(expression, pattern, RegexOptions.IgnoreCase | RegexOptions.Multiline);

            int ini = 0;
            if (m.Groups["Close"].Success)
            {
                foreach (Capture closeCap in m.Groups["Close"].Captures)
                {
                    bool include = true;
                    foreach (Capture closeCap2 in m.Groups["Close"].Captures)
                    {
                        // A capture that lies inside another capture is nested, and is left for
                        // the recursion on its parent instead of being extracted twice.
                        if (closeCap.Index > closeCap2.Index & closeCap.Index < closeCap2.Index + closeCap2.Length)
                         {
                             include = false;
                             break;
                         }
                    }

                    if (include && closeCap.Value.TrimStart().StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase))
                    {
                        str.Append(expression.Substring(ini, closeCap.Index - ini));
                        // The placeholder number is the list count before the Add, so it equals
                        // the new item's index.
                        str.Append(string.Format("<<{0}>>", queries.Count));
                        queries.Add(closeCap.Value);
                        ini = closeCap.Index + closeCap.Length;
                    }
                }
            }
            str.Append(expression.Substring(ini));
            queries[index] = str.ToString();

            int countTotal = queries.Count;
            // Only the entries added in this call are visited, so each subquery is decomposed
            // once.
            for (int i = count; i <= countTotal - 1; i++)
                queries = DecomposeToQueries(i, queries);

            return queries;
        }

        /// <summary>
        /// Composes an SQL expression from its queries.
        /// </summary>
        /// <param name="queries">List of queries.</param>
        /// <returns>SQL expression.</returns>
        public static string ComposeFromQueries(List<string> queries)
        {
            if (queries.Count > 0)
            {
                return ComposeFromQueries(queries[0], queries);
            }

            return null;
        }

        /// <summary>
        /// Compose an SQL expression from its several queries.
        /// </summary>
        /// <param name="expression">SQL expression.</param>
        /// <param name="queries">List of queries.</param>
        /// <returns>SQL expression.</returns>
        public static string ComposeFromQueries(string expression, List<string> queries)
        {
            // Inverse of DecomposeToQueries: each "<<n>>" is replaced recursively by queries[n],
            // so nested placeholders are also expanded.
            StringBuilder str = new StringBuilder();
            int i_fin = 0;

            string pattern = @"<<\d*>>";
            for (Match m_query = Regex.Match(expression, pattern, RegexOptions.IgnoreCase | RegexOptions.Multiline); m_query.Success; m_query = m_query.NextMatch())
            {
                str.Append(expression.Substring(i_fin, m_query.Index - i_fin));
                i_fin = m_query.Index + m_query.Length;

                string index = m_query.Value;
                index = Strings.SubstringStartsWith(index, "<<");
                index = Strings.SubstringEndsWith(index, ">>");
                string query = queries[int.Parse(index)];
                query = ComposeFromQueries(query, queries);
                str.Append(query);
            }
            str.Append(expression.Substring(i_fin));

            return str.ToString();
        }

        /// <summary>
        /// Goes through the SQL expression in search of a certain query that is in the table or alias of some subquery.
        /// </summary>
        /// <param name="expression">SQL expression within which to search for a query.</param>
        /// <param name="queryAlias">Main alias or table to which the query should be found.</param>
        /// <returns>Updated query that defines the SQL expression whose main subquery corresponds to table or alias.</returns>
        public static string FindQueryByAlias(string expression, string queryAlias)
        {
            List<string> queriesList = DecomposeToQueries(expression);

            foreach (string item in queriesList)
            {
                string query = FindQueryByAlias(item, queryAlias, queriesList);
                if (!string.IsNullOrEmpty(query)) return ComposeFromQueries(query, queriesList);
            }

            return expression;
        }

        private static string FindQueryByAlias(string expression, string queryAlias, List<string> queries)
        {
            string queryRes = null;
            // queryAlias is inserted into the pattern unescaped. The alias must be followed by
            // whitespace, a comma or the end of the text.
            string pattern = @"\(<<(?<exp>\d*)>>\)\s*AS\s*(" + queryAlias + @"|\[" + queryAlias + @"])(?:[\s,]|$)";
            Match match = Regex.Match(expression, pattern, RegexOptions.IgnoreCase | RegexOptions.Multiline);
            if (match.Groups["exp"].Success)
            {                
                int indexQuery = int.Parse(match.Groups["exp"].Value);
                // The deepest subquery with the same alias is preferred; otherwise the directly
                // aliased one is returned.
                queryRes = FindQueryByAlias(queries[indexQuery], queryAlias, queries);
                if (string.IsNullOrEmpty(queryRes)) queryRes = queries[indexQuery];
            }

            return queryRes;
        }

        /// <summary>
        /// Searches for the name of the first table in an SQL expression starting with FROM.
        /// </summary>
        /// <param name="expressionFrom">SQL expression starting with FROM.</param>
        /// <returns>The table name, or the query if the first table of the FROM corresponds to a SELECT command.</returns>
        public static string GetFirstTableOfFrom(string expressionFrom)
        {
            string clauseFirst = GetFirstSentenceOfFROM(expressionFrom);
            // The alias split uses " AS " with spaces, so an alias written without AS is kept as
            // part of the table text.
            int index = clauseFirst.IndexOf(" AS ", StringComparison.OrdinalIgnoreCase);
            if (index >= 0)
                clauseFirst = clauseFirst.Substring(0, index).Trim();

            clauseFirst = Strings.SubstringWith(clauseFirst, "(", ")", false).Trim();

            // Null means the first FROM source is a subquery, not a named table.
            if (IsSelect(clauseFirst)) return null;
            else return clauseFirst;
        }

        /// <summary>
        /// Searches for the alias of the first table in an SQL expression starting with FROM.
        /// </summary>
        /// <param name="expressionFrom">SQL expression starting with FROM.</param>
        /// <returns>The main expression alias. If it is not found, it returns the table name.</returns>
        public static string GetFirstAliasOfFROM(string expressionFrom)
        {
            string clauseFirst = GetFirstSentenceOfFROM(expressionFrom);
            int index = clauseFirst.IndexOf(" AS ", StringComparison.OrdinalIgnoreCase);
            if (index >= 0)
                return clauseFirst.Substring(index + " AS ".Length).Trim();
            else
                return GetFirstTableOfFrom(clauseFirst);
        }

        private static string GetFirstSentenceOfFROM(string expressionFrom)
        {
            expressionFrom = Strings.SubstringStartsWith(expressionFrom, "FROM ");

            // Only the text before the first JOIN is kept, with any join qualifier trimmed from
            // its end. The longer forms are trimmed before the shorter ones, so "LEFT OUTER" is
            // not left as "OUTER".
            int i = expressionFrom.IndexOf(" JOIN ", StringComparison.OrdinalIgnoreCase);
            if (i >= 0)
            {
                expressionFrom = expressionFrom.Substring(0, i).Trim();
                expressionFrom = Strings.SubstringEndsWith(expressionFrom, "INNER");
                expressionFrom = Strings.SubstringEndsWith(expressionFrom, "LEFT OUTER");
                expressionFrom = Strings.SubstringEndsWith(expressionFrom, "LEFT");
                expressionFrom = Strings.SubstringEndsWith(expressionFrom, "RIGHT OUTER");
                expressionFrom = Strings.SubstringEndsWith(expressionFrom, "RIGHT");
                expressionFrom = Strings.SubstringEndsWith(expressionFrom, "FULL OUTER");
                expressionFrom = Strings.SubstringEndsWith(expressionFrom, "FULL");
                expressionFrom = Strings.SubstringEndsWith(expressionFrom, "CROSS");
            }

            return expressionFrom;
        }

        /// <summary>
        /// Get the expression with which to refer to a table with its database and its alias.
        /// </summary>
        /// <param name="database">Database name.</param>
        /// <param name="table">Table name.</param>
        /// <param name="alias">Alias of table. If it is NULL then it takes the table name as alias. If it is empty then it puts nothing.</param>
        /// <returns>Expression for the table with alias.</returns>
        public static string GetAliasTable(string database, string table, string alias = null)
        {
            string res = string.Empty;

            if (string.IsNullOrWhiteSpace(database))
            {
                res = Utils.BracketsAdd(table);
            }
            else
            {
                res = string.Format("{0}.[dbo].{1}", Utils.BracketsAdd(database), Utils.BracketsAdd(table));
            }

            // Null and empty differ on purpose: null uses the table name as the alias, while empty
            // or blank gives no alias at all.
            if (alias == null)
            {
                alias = table;
            }
            if (!string.IsNullOrWhiteSpace(alias))
            {
                res = string.Format("{0} AS {1}", res, Utils.BracketsAdd(alias));
            }

            return res;
        }

        /// <summary>
        /// Get the expression with which to refer to a field of a table with its database and its alias.
        /// </summary>
        /// <param name="database">Database name.</param>
        /// <param name="table">Table name.</param>
        /// <param name="field">Field name.</param>
        /// <param name="alias">Alias of table. If it is NULL then it takes the table and field names as alias. If it is empty then it puts nothing.</param>
        /// <returns>Expression for the table with alias.</returns>
        public static string GetAliasField(string database, string table, string field, string alias = null)
        {
            string res = string.Empty;

            if (string.IsNullOrWhiteSpace(database))
            {
                res = string.Format("{0}.{1}", Utils.BracketsAdd(table), Utils.BracketsAdd(field));
            }
            else
            {
                res = string.Format("{0}.[dbo].{1}.{2}", Utils.BracketsAdd(database), Utils.BracketsAdd(table), Utils.BracketsAdd(field));
            }

            if (alias == null)
            {
                // The default alias is "table.field" in brackets, the same form the calendar
                // fields use, such as [Calendarios_Tipos_Dia.Nombre].
                alias = string.Format("{0}.{1}", Utils.BracketsRemove(table), Utils.BracketsRemove(field));
            }
            if (!string.IsNullOrWhiteSpace(alias))
            {
                res = string.Format("{0} AS {1}", res, Utils.BracketsAdd(alias));
            }

            return res;
        }

        /// <summary>
        /// Get the pagination clause for page size and current page.
        /// </summary>
        /// <param name="currentPage">Current page.</param>
        /// <param name="pageSize">Page size.</param>
        /// <returns>Clause for pagination.</returns>
        public static string GetPaginationClause(int currentPage, int pageSize)
        {
            // Pages are 1-based and any value below 1 becomes the first page. For example, page 3
            // with size 20 gives OFFSET 40 ROWS FETCH NEXT 20. The leading space lets it be
            // appended after ORDER BY.
            if (currentPage < 1) currentPage = 1;
            return string.Format(" OFFSET {0} ROWS FETCH NEXT {1} ROWS ONLY"
                                            , pageSize * (currentPage - 1), pageSize);
        }
    }
}
