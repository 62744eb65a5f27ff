/*
 * Tests the expression tools that turn templates into text and data. MarkerExpression fills
 * markers such as {#Name} through its ExpressionValueRequested event, applying operations,
 * formats, cultures, SQL literals and foreach repetition. DataExpressions fills markers from a
 * record. QueryExpression runs several <SQL> blocks through its QueryRequested event, orders them
 * by the markers they share and reports the DataSet on ExecuteCompleted. RelationExpression turns
 * <RELATIONS> JSON into DataSet relations, and ConditionExpression turns lookup expressions into
 * SQL WHERE text. The invariant culture is set before each test.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Models;
using Welvitia.Core.Tools;
using Xunit;
using R = Welvitia.Core.Properties.Resources;

namespace Welvitia.Core.Tools.Tests
{
    public class ExpressionTests
    {
        public ExpressionTests()
        {
            CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
        }

        /// <summary>
        /// The handler answers from the dictionary. An unknown name gets FieldNotFound, and the
        /// marker is then left as written, as {#Falta} shows. The optional list keeps every request
        /// so its kind and arguments can be checked.
        /// </summary>
        private static MarkerExpression Markers(bool isSql, Dictionary<string, object> values, List<RequestedMarkerExpressionValueArgs> seen = null)
        {
            var me = new MarkerExpression(isSql);
            me.ExpressionValueRequested += (s, e) =>
            {
                seen?.Add(e);
                if (values.TryGetValue(e.Name, out object value)) e.Value = value;
                else e.CancelRequestReason = CancelRequestType.FieldNotFound;
            };
            return me;
        }

        [Fact]
        public void MarkerExpressionFillsMarkersWithOperationsFormatsAndCulture()
        {
            // A marker takes the form {#name[operation]:format[culture]}. A backslash before the
            // brace leaves the marker as plain text.
            var values = new Dictionary<string, object> { ["Notas.Fecha"] = new DateTime(2024, 1, 31), ["Importe"] = 1234.5m };
            // 31 Jan + 1 month = 29 Feb (leap year); 1234.5 * 2 = 2,469.00 in en-US.
            Assert.Equal("Vence 29/02/2024 por 2,469.00 {#Falta} {#Importe}",
                Markers(false, values).Process(@"Vence {#Notas.Fecha[+1M]:dd/MM/yyyy[es-ES]} por {#Importe[*2]:N2[en-US]} {#Falta} \{#Importe}"));
            // Hours, minutes ("m") and seconds on dates; "-" and "/" on numbers.
            values["Fecha"] = new DateTime(2024, 1, 1, 10, 0, 0);
            // Dates: 10:00 − 2h = 08:00, + 30m = 08:30, + 5s = 08:30:05. Numbers: 1234.5 × 2 =
            // 2469, − 9 = 2460, / 100 = 24.60.
            Assert.Equal("2024-01-01 08:30:05 | 24.60", Markers(false, values).Process("{#Fecha[-2h][+30m][+5s]:yyyy-MM-dd HH:mm:ss} | {#Importe[*2][-9][/100]:0.00}"));
            // A format of "@" inserts the value as it is, even in SQL.
            Assert.Equal("1234.5", Markers(true, values).Process("{#Importe:@}"));
        }

        [Fact]
        public void MarkerExpressionReportsKindNameAndFunctionArguments()
        {
            var seen = new List<RequestedMarkerExpressionValueArgs>();
            var values = new Dictionary<string, object> { ["Usuario"] = "ana", ["Titulo"] = "T", ["Serie"] = "A", ["Concat"] = "x" };
            // The prefix sets the kind: @ environment, & language, ? parameter and = function.
            // Function arguments are split on ";".
            Assert.Equal("ana T A x", Markers(false, values, seen).Process("{@Usuario} {&Titulo} {?Serie} {=Concat(\"a;b\";c)}"));
            Assert.Equal(new[] { MarkerExpressionType.Enviroment, MarkerExpressionType.Language, MarkerExpressionType.Parameter, MarkerExpressionType.Function },
                seen.Select(e => e.Type).ToArray());
            // A quoted argument keeps its ";" and loses its quotes.
            Assert.Equal(new[] { "a;b", "c" }, seen[3].FunctionArgs);
            Assert.True(MarkerExpression.ContainsMarkers("a {#b} c"));
            Assert.False(MarkerExpression.ContainsMarkers("a {b} c"));
            // Only the marker is removed, so both spaces around it stay.
            Assert.Equal("a  c", new MarkerExpression().RemoveMarkers("a {#b.c} c"));
        }

        [Fact]
        public void MarkerExpressionWritesSqlLiterals()
        {
            var values = new Dictionary<string, object> { ["Nombre"] = "O'Brien", ["Fecha"] = new DateTime(2024, 3, 5), ["Nulo"] = null, ["Cantidad"] = 7.5m, ["Activo"] = true };
            // In SQL mode, strings are quoted with apostrophes doubled and dates become
            // 'yyyy-MM-dd HH:mm:ss'. Null becomes NULL, decimals use the invariant form and true
            // becomes 1.
            Assert.Equal("WHERE N = 'O''Brien' AND F = '2024-03-05 00:00:00' AND X = NULL AND C = 7.5 AND A = 1",
                Markers(true, values).Process("WHERE N = {#Nombre} AND F = {#Fecha} AND X = {#Nulo} AND C = {#Cantidad} AND A = {#Activo}"));
        }

        [Fact]
        public void MarkerExpressionRepeatsForeachSectionPerRow()
        {
            var rows = new[] { "A", "B" };
            var me = new MarkerExpression();
            me.ExpressionValueRequested += (s, e) =>
            {
                // Markers outside a foreach come with no Iteration.
                if (e.Iteration == null) { e.Value = "cab"; return; }
                Assert.Equal("Lineas", e.Iteration.Name);
                // Inside the section, ItemIndex counts rows. EndOfData ends the repetition, so the
                // section repeats once per value: "A;B;".
                if (e.Iteration.ItemIndex >= rows.Length) e.CancelRequestReason = CancelRequestType.EndOfData;
                else e.Value = rows[e.Iteration.ItemIndex];
            };
            Assert.Equal("cab: A;B;", me.Process("{#Cab}: <foreach name=\"Lineas\">{#Lineas.Articulo};</foreach>"));
            // A foreach without a name is refused.
            Assert.Throws<HandledException>(() => me.Process("<foreach>{#Lineas.Articulo}</foreach>"));
        }

        [Fact]
        public void MarkerExpressionRejectsBadOperations()
        {
            var values = new Dictionary<string, object> { ["Fecha"] = new DateTime(2024, 1, 1), ["Num"] = 10m, ["Texto"] = "abc" };
            var cases = new Dictionary<string, string>
            {
                ["{#Num[/0]}"] = R.DivisionByZeroNotAllowed,
                ["{#Fecha[*2d]}"] = string.Format(R.DataExpression_InvalidOperationDataType, "*", "fecha"),
                ["{#Fecha[+2x]}"] = string.Format(R.DataExpression_InvalidModifierDataType, "x", "fecha"),
                ["{#Num[+2d]}"] = string.Format(R.DataExpression_InvalidModifierDataType, "d", "numero"),
                ["{#Texto[+1]}"] = R.DataExpression_DataTypeOperationNotAllowed,
                ["{#Num[%1]}"] = string.Format(R.DataExpression_InvalidOperation, "%"),
            };
            foreach (var c in cases)
            {
                // The message may carry a prefix, so only its ending is compared.
                var ex = Assert.Throws<HandledException>(() => Markers(false, values).Process(c.Key));
                Assert.EndsWith(c.Value, ex.Message);
            }
        }

        [Fact]
        public void DataExpressionsConvertFillsFromRecord()
        {
            var data = new Models.Data
            {
                Table = "Clientes",
                Fields = new List<DataField> { new DataField("Nombre", "Ana", true), new DataField("Paises.Nombre", "España", false) }
            };
            // A bare field and the record's own table read the record; another model needs its qualified key.
            Assert.Equal("Ana (Ana) de España {#Otros.Campo}", DataExpressions.Convert("{#Nombre} ({#clientes.Nombre}) de {#Paises.Nombre} {#Otros.Campo}", data, false));
            // In SQL mode the value is written as a quoted literal.
            Assert.Equal("Nombre = 'Ana'", DataExpressions.Convert("Nombre = {#Nombre}", data, true));
            // Every # marker becomes NULL, while markers of other kinds are left in place.
            Assert.Equal("x = NULL AND y = {@Usuario}", DataExpressions.ConvertSQLNull("x = {#A.B} AND y = {@Usuario}"));
            var ex = Assert.Throws<HandledException>(() => DataExpressions.Convert("{#Nombre}", null, false));
            Assert.Equal(R.Exception_DataNotFound, ex.Message);
        }

        /// <summary>
        /// Builds a one-column table with one row per value, or no rows when no values are given.
        /// </summary>
        private static DataTable Table(string column, Type type, params object[] values)
        {
            var table = new DataTable();
            table.Columns.Add(column, type);
            foreach (var value in values) table.Rows.Add(value);
            return table;
        }

        [Fact]
        public void QueryExpressionRunsBlocksInDependencyOrderAndRelatesThem()
        {
            var sentences = new List<string>();
            DataSet result = null;
            var query = new QueryExpression();
            query.QueryRequested += (s, e) =>
            {
                sentences.Add(e.Sentence);
                // Replies depend on the sentence: Notas gives Ids 5 and 6, and any other sentence
                // gives IdNota 5, 5 and 6.
                e.Data = e.Sentence.Contains("FROM Notas") ? Table("Id", typeof(int), 5, 6) : Table("IdNota", typeof(int), 5, 5, 6);
            };
            query.ExecuteCompleted += (s, e) => result = e.Data;
            // Lineas is written first but uses {#Notas.Id}, so it has to wait for Notas.
            query.Execute(@"<SQL name='Lineas'>SELECT * FROM Lineas WHERE IdNota IN {#Notas.Id}</SQL>
<SQL name='Notas'>SELECT Id FROM Notas</SQL>
<RELATIONS>[{""ParentTable"":""Notas"",""ChildTable"":""Lineas"",""ParentColumns"":[""Id""],""ChildColumns"":[""IdNota""]}]</RELATIONS>");

            // The block that depends on Notas waits for it, then takes every Id as an IN list.
            Assert.Equal(new[] { "SELECT Id FROM Notas", "SELECT * FROM Lineas WHERE IdNota IN (5,6)" }, sentences);
            // The relation is named Parent_Child. Id 5 has two child rows and Id 6 has one.
            Assert.Equal(2, result.Tables["Notas"].Rows[0].GetChildRows("Notas_Lineas").Length);
            Assert.Single(result.Tables["Notas"].Rows[1].GetChildRows("Notas_Lineas"));
        }

        [Fact]
        public void QueryExpressionByRowQueriesDependentBlocksOncePerRow()
        {
            var sentences = new List<string>();
            int loads = 0;
            DataSet result = null;
            var query = new QueryExpression();
            query.QueryRequested += (s, e) =>
            {
                sentences.Add(e.Sentence);
                e.Data = e.Sentence.Contains("FROM Clientes") ? Table("Id", typeof(int), 1, 2) : Table("Total", typeof(decimal), 10m);
            };
            query.LoadCompleted += (s, e) => loads++;
            query.ExecuteCompleted += (s, e) => result = e.Data;
            // byrow marks Clientes as the driving block, so Ventas is asked once for each Clientes
            // row.
            query.Execute("<SQL name='Clientes' byrow=true>SELECT Id FROM Clientes</SQL><SQL name='Ventas'>SELECT Total FROM Ventas WHERE IdCliente = {#Clientes.Id}</SQL>");

            // "=" takes the current row's value.
            Assert.Equal(new[] { "SELECT Id FROM Clientes", "SELECT Total FROM Ventas WHERE IdCliente = (1)", "SELECT Total FROM Ventas WHERE IdCliente = (2)" }, sentences);
            Assert.Equal(2, loads);
            // The final DataSet holds only the driving table; the per-row Ventas results are not
            // kept in it.
            Assert.Equal("Clientes", result.Tables.Cast<DataTable>().Single().TableName);
        }

        [Fact]
        public void QueryExpressionHandlesEmptyResultsAndMarkersWithoutOperator()
        {
            var sentences = new List<string>();
            DataSet result = null;
            var query = new QueryExpression();
            query.QueryRequested += (s, e) =>
            {
                sentences.Add(e.Sentence);
                // "EMPTY" answers with a table without rows, while "NONE" leaves Data unset.
                if (e.Sentence == "EMPTY") e.Data = Table("X", typeof(int));
                else if (e.Sentence != "NONE") e.Data = Table("X", typeof(int), 7);
            };
            query.ExecuteCompleted += (s, e) => result = e.Data;

            // A marker after a comma has no operator and is filled all the same.
            query.Execute("<SQL name='A'>SELECT 1</SQL><SQL name='B'>SELECT 2,{#A.X}</SQL>");
            Assert.Equal("SELECT 2,(7)", sentences.Last());

            // A driving query that gives no table completes with an empty one.
            query.Execute("<SQL name='Clientes' byrow=true>NONE</SQL><SQL name='Ventas'>SELECT {#Clientes.X}</SQL>");
            // A driving block that got no table still yields an empty Clientes table.
            Assert.Equal(0, result.Tables["Clientes"].Rows.Count);

            // A block that never loads ends the run with an error, though another block came back empty.
            var run = Task.Run(() => Assert.Throws<HandledException>(() => query.Execute("<SQL name='A'>EMPTY</SQL><SQL name='B'>NONE</SQL>")));
            Assert.True(run.Wait(TimeSpan.FromSeconds(30)));
            Assert.Equal(R.QueryExpression_ErrorEvaluatingExpression, run.Result.Message);
        }

        [Fact]
        public void QueryExpressionRejectsInvalidExpressions()
        {
            // Each expression maps to the exact message expected. The handler throws for "FAIL",
            // and its text "boom" ends up inside the message.
            var cases = new Dictionary<string, string>
            {
                ["UPDATE x SET a = 1"] = R.QueryExpression_NotExpressionFound,
                ["<SQL name='A'>SELECT 1</SQL><SQL name='A'>SELECT 2</SQL>"] = R.QueryExpression_TablenameDuplicated,
                ["<SQL byrow=true>SELECT 1</SQL>"] = R.QueryExpression_TablenameRequired,
                ["<SQL name='A' byrow=true>SELECT 1</SQL><SQL name='B' byrow=true>SELECT 2</SQL>"] = R.QueryExpression_ByRowUnique,
                ["<SQL name='A' byrow=true>SELECT {#B.X}</SQL><SQL name='B'>SELECT 2</SQL>"] = R.QueryExpression_ByRowNoDepency,
                // Two blocks waiting on each other never load.
                ["<SQL name='A'>SELECT {#B.X}</SQL><SQL name='B'>SELECT {#A.X}</SQL>"] = R.QueryExpression_ErrorEvaluatingExpression,
                ["<SQL name='A'>SELECT X</SQL><SQL name='B'>SELECT {#A.Y}</SQL>"] = string.Format(R.QueryExpression_FieldNotDefined, Formats.CodeInMessage("Y"), Formats.CodeInMessage("A")),
                ["<SQL name='A'>FAIL</SQL>"] = string.Format(R.QueryExpression_ErrorExecutingQuery, Formats.CodeInMessage("A"), "boom"),
            };
            foreach (var c in cases)
            {
                var query = new QueryExpression();
                query.QueryRequested += (s, e) =>
                {
                    if (e.Sentence == "FAIL") throw new InvalidOperationException("boom");
                    e.Data = Table("X", typeof(int), 1);
                };
                var ex = Assert.Throws<HandledException>(() => query.Execute(c.Key));
                Assert.Equal(c.Value, ex.Message);
            }
        }

        [Fact]
        public void RelationExpressionChecksTablesAndColumns()
        {
            var relation = new RelationExpression();
            // Text without a RELATIONS tag gives null. Malformed JSON inside one throws.
            Assert.Null(relation.GetRelations("SELECT 1"));
            Assert.Throws<HandledException>(() => relation.GetRelations("<RELATIONS>[{not json</RELATIONS>"));

            var ds = new DataSet();
            ds.Tables.Add(Table("Id", typeof(int), 1)); ds.Tables[0].TableName = "P";
            ds.Tables.Add(Table("IdP", typeof(int), 1, 9)); ds.Tables[1].TableName = "H";
            RelationExpressionModel Rel(string parent, string child, string[] pc, string[] cc) =>
                new RelationExpressionModel { ParentTable = parent, ChildTable = child, ParentColumns = pc.ToList(), ChildColumns = cc.ToList() };

            var bad = new Dictionary<RelationExpressionModel, string>
            {
                [Rel("X", "H", new[] { "Id" }, new[] { "IdP" })] = string.Format(R.RelationExpression_ParentTableNotFound, "X"),
                [Rel("P", "X", new[] { "Id" }, new[] { "IdP" })] = string.Format(R.RelationExpression_ChildTableNotFound, "X"),
                [Rel("P", "H", new[] { "Id" }, new[] { "IdP", "Id" })] = string.Format(R.RelationExpression_IncorrectNumberOfColumns, "P", "H"),
                [Rel("P", "H", new[] { "Id" }, new[] { "Nada" })] = string.Format(R.RelationExpression_ColumnNotFound, "Nada", "H"),
            };
            foreach (var b in bad)
            {
                var ex = Assert.Throws<HandledException>(() => relation.CreateRelationsDataset(ds, new List<RelationExpressionModel> { b.Key }));
                Assert.Equal(b.Value, ex.Message);
            }
            // None of the refused relations was added.
            Assert.Empty(ds.Relations);
            // No constraints: the orphan child row (9) is accepted.
            relation.CreateRelationsDataset(ds, relation.GetRelations("<relations>[{\"ParentTable\":\"P\",\"ChildTable\":\"H\",\"ParentColumns\":[\"Id\"],\"ChildColumns\":[\"IdP\"]}]</relations>"));
            Assert.Single(ds.Tables["P"].Rows[0].GetChildRows("P_H"));
        }

        [Fact]
        public void ConditionExpressionBuildsRangesLikesAndExactTerms()
        {
            var condition = new ConditionExpression(null);
            // With true, plain numbers act as prefixes. "100..199" compares the first 3 characters
            // as numbers, "25" becomes like '25%' and "3%" stays a LIKE. The repeated "25" is used
            // only once.
            Assert.Equal("(SUBSTRING(Codigo,1,3) >= 100 AND SUBSTRING(Codigo,1,3) <= 199)  OR Codigo like '25%' OR Codigo like '3%'",
                condition.GetCondition(LookupContent.Numbers, true, "Codigo", "100..199;25;3%;25"));
            // With false, a plain number is an exact, quoted match.
            Assert.Equal("  Codigo = '7' OR Codigo like '8%'", condition.GetCondition(LookupContent.Numbers, false, "Codigo", "7;8%"));
            // A bound too long for int is quoted.
            Assert.Equal("(SUBSTRING(C,1,10) >= '4300000000' AND SUBSTRING(C,1,10) <= '4399999999') ",
                condition.GetCondition(LookupContent.Numbers, false, "C", "4300000000..4399999999"));
            // Accounts: "43.1" fills with zeros to the digit count and is exact; a short one is a prefix.
            Assert.Equal("(  Cuenta = '4300000001' OR Cuenta like '43%')", condition.GetConditionForAccountingAccounts("Cuenta", "43.1;43", 10));
        }

        [Fact]
        public void ConditionExpressionValidatesTheExpression()
        {
            // '*' is passed in the constructor list, and a Characters expression that contains it
            // is refused with that character named.
            var condition = new ConditionExpression(new List<char> { '*' });
            Assert.Equal(R.ConditionExpression_NumericExpressionError,
                Assert.Throws<ArgumentException>(() => condition.GetCondition(LookupContent.Numbers, true, "C", "12a")).Message);
            Assert.Equal(R.ConditionExpression_2pointsAndPercentageSignNotAccepted,
                Assert.Throws<ArgumentException>(() => condition.GetCondition(LookupContent.Numbers, true, "C", "1%..5")).Message);
            Assert.Equal(string.Format(R.ConditionExpression_CharacterExpressionError, "*"),
                Assert.Throws<ArgumentException>(() => condition.GetCondition(LookupContent.Characters, true, "C", "ab*")).Message);
            Assert.Equal(R.ConditionExpression_NumericExpressionError,
                condition.CheckExpression("x", LookupContent.Numbers, condition.GetInvolvedNumbers("x"), false));
            Assert.Equal(string.Empty, condition.CheckExpression("ab", LookupContent.Characters, condition.GetInvolvedNumbers("ab"), false));
        }
    }
}
