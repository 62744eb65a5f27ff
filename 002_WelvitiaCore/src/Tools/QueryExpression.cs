/*
 * Runs a composite query written as one or more <SQL name='…' byrow='…' optional='…'>…</SQL>
 * blocks, whose text may contain {…} markers that take values from another block's results.
 * GetExpression parses the blocks and their markers, and Validate checks names and flags. LoadData
 * then repeatedly substitutes loaded values into pending sentences and passes each ready sentence
 * to the QueryRequested handler, which must fill Data. Loaded tables are joined into a DataSet
 * with relations and delivered through LoadCompleted and ExecuteCompleted. The parsed text and
 * relation helper are instance state, so each Execute call replaces the previous call's state.
 */
using Welvitia.Core.Exceptions;
using Welvitia.Core.Properties;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;

namespace Welvitia.Core.Tools
{
    public class QueryExpression
    {
        private string incomingSqlExpression = string.Empty;
        private RelationExpression relationExpression;

        /// <summary>
        /// Matches a marker that opens with { followed by anything except @, ?, &amp;, =, | or ^,
        /// and captures up to, but not including, the closing brace. It also captures an optional
        /// preceding operator (=, &lt;&gt;, &lt;, &gt; or any word) and skips opening parentheses;
        /// for "Id IN ({…})" the operator is IN.
        /// </summary>
        const string PATTERN_FOR_DEPENDENCIES = @"(?<operator>(=|<>|<|>|\w+)[ ]*)?[(]*[ ]*(?<dataExpression>{[^\@|^\?|^\&|^\=].+?(?=\}))";
        /// <summary>
        /// Detects a bare SELECT or SELECT ALL so that an untagged query can be wrapped as a single
        /// block.
        /// </summary>
        const string PATTERN_FOR_SQL_SELECT = @"\b(SELECT( +ALL){0,1})\b";



        public event EventHandler<QueryCompletedEventArgs> LoadCompleted;
        public event EventHandler<QueryCompletedEventArgs> ExecuteCompleted;
        /// <summary>
        /// Handlers receive the sentence to run and must set Data; if Data stays null, the block
        /// stays unloaded.
        /// </summary>
        public event EventHandler<QueryRequestedEventArgs> QueryRequested;

        public void Execute(string stringExpression)
        {
            // Each call starts a fresh relation helper and keeps the trimmed input, which
            // BuildQueryCompletedEventArgs rereads later to find relations.
            relationExpression = new RelationExpression();
            incomingSqlExpression = stringExpression.Trim();
            var expressions = GetExpression(incomingSqlExpression);

            if (expressions != null && expressions.Count > 0)
            {
                Validate(expressions);

                // Without a by-row block, all blocks load once, and LoadCompleted then
                // ExecuteCompleted are raised with DataSets built separately from the same tables.
                if (!expressions.Any(x => x.ByRow))
                {
                    LoadData(expressions);
                    QueryCompletedEventArgs e = BuildQueryCompletedEventArgs(expressions);
                    OnExecuteCompleted(e);
                }
                else
                {
                    var expressionByRow = expressions.Where(x => x.ByRow).FirstOrDefault();
                    // Validate forbids dependencies on the by-row block, so its sentence is its
                    // body unchanged.
                    string sentenceRowByRow = GetSentenceToExecute(expressions, expressionByRow);
                    string tableName = expressionByRow.TableName;
                    QueryRequestedEventArgs eData = new QueryRequestedEventArgs(sentenceRowByRow);
                    OnQueryRequested(eData);
                    if (eData.Data != null)
                    {
                        expressionByRow.Data = eData.Data;
                        expressionByRow.Data.TableName = expressionByRow.TableName;
                        // The foreach holds the row collection of the full result, so replacing
                        // expressionByRow.Data inside the loop does not change what is iterated.
                        foreach (DataRow row in expressionByRow.Data.Rows)
                        {
                            // Clone copies only the schema, so each pass gives the by-row block a
                            // one-row table; LoadData then loads every other block against that
                            // row and raises LoadCompleted once per row.
                            expressionByRow.Data = eData.Data.Clone();
                            expressionByRow.Data.Rows.Add(row.ItemArray);
                            LoadData(expressions,expressionByRow.TableName);
                            // Resetting the by-row table and every other block's Data lets the
                            // next row reload all of them; otherwise LoadData would skip blocks
                            // that are already loaded.
                            expressionByRow.Data = null;
                            foreach (var item in expressions.Where(x => x.TableName != expressionByRow.TableName))
                            {
                                item.Data = null;
                            }
                        }
                    }
                    // ExecuteCompleted carries only a copy of the full by-row result, or an empty
                    // table when the handler returned none; the per-row results of other blocks go
                    // out through LoadCompleted.
                    var ex = new QueryCompletedEventArgs();
                    ex.Data = new DataSet();
                    DataTable t = eData.Data?.Copy() ?? new DataTable();
                    ex.Data.Tables.Add(t);
                    ex.Data.Tables[0].TableName= tableName;
                    OnExecuteCompleted(ex);
                }
            }
            else
            {
                throw new HandledException(Resources.QueryExpression_NotExpressionFound);
            }
        }

        /// <summary>
        /// Resolves blocks in passes, and a block runs once all its markers can be substituted, so
        /// blocks load in dependency order whatever their position. The block named tableNameParent
        /// is preloaded by the caller and is excluded.
        /// </summary>
        private void LoadData(List<QueryExpressionModel> expressions, string tableNameParent="")
        {
            bool ready = false;
            while (!ready)
            {
                // Only blocks that are not loaded yet are tried on later passes.
                foreach (var expression in expressions.Where(x => x.Data == null && x.TableName!=tableNameParent))
                {
                    // Non-optional blocks may always run; an optional block waits until at least
                    // one non-optional block has data.
                    bool canExecute = ((expression.Optional && expressions.Any(c => !c.Optional && c.Data != null))) || !expression.Optional;

                    if (canExecute)
                    {
                        string sentenceToExecute = GetSentenceToExecute(expressions,expression);

                        // A marker still present means that a referenced block has no Data yet, so
                        // this block is retried in a later pass.
                        if (!PendingDependencies(sentenceToExecute))
                        {
                            if (expression.Optional)
                            {
                                // Blocks whose Data is still null are not counted, because a null
                                // count is not equal to zero. If every other block loaded with
                                // zero rows, the optional block gets an empty table without a
                                // query; e.g. with three blocks, two empty others give 2 == 3 - 1.
                                int countRelationParentsWithNoData = expressions.Where(c => c.Data?.Rows.Count == 0 && c.TableName != expression.TableName).Count();
                                int totalRelation = expressions.Count() - 1;
                                bool omit = countRelationParentsWithNoData == totalRelation;
                                if (omit)
                                {
                                    expression.Data = new DataTable { TableName = expression.TableName };
                                    ready = true;
                                    continue;
                                }
                                
                            }
                            
                            try
                            {
                                QueryRequestedEventArgs e = new QueryRequestedEventArgs(sentenceToExecute);
                                OnQueryRequested(e);
                                if (e.Data!=null)
                                {
                                    expression.Data = e.Data;
                                    expression.Data.TableName = expression.TableName;
                                    // Here ready only records that this pass loaded at least one
                                    // block.
                                    ready = true;
                                }
                            }
                            catch (Exception ex)
                            {
                                // Any handler failure is rethrown with the block name and the
                                // original message.
                                throw new HandledException(string.Format(Resources.QueryExpression_ErrorExecutingQuery, Formats.CodeInMessage(expression.TableName),ex.Message));
                            }
                        }
                    }
                }
                // A pass with no progress turns ready true and ends the loop; after progress, the
                // loop continues only while a block is still unloaded. A block whose referenced
                // block never loads therefore stops the loop after one idle pass, and the check
                // below throws.
                ready = !ready || !expressions.Any(x => x.Data == null);
            }

            if (expressions.Any(x=>x.Data==null))
            {
                throw new HandledException(Resources.QueryExpression_ErrorEvaluatingExpression);
            }
            else
            {
                QueryCompletedEventArgs e = BuildQueryCompletedEventArgs(expressions);
                OnLoadCompleted(e);
            }
        }

        /// <summary>
        /// Expects every block to have Data, as LoadData ensures. If all tables are empty, Data is
        /// null; otherwise each table is copied into a new DataSet and the relations found in the
        /// original text are added.
        /// </summary>
        private QueryCompletedEventArgs BuildQueryCompletedEventArgs(List<QueryExpressionModel> expressions)
        {
            var retorno = new QueryCompletedEventArgs();
            DataSet resultSet = new DataSet();
            if (expressions.Where(c => c.Data.Rows.Count == 0).Count()== expressions.Count())
            {
                retorno.Data = null;
            }
            else
            {
                foreach (var expression in expressions)
                {
                    resultSet.Tables.Add(Data.CopyTable(expression.Data));
                }

                List<RelationExpressionModel> relations = relationExpression.GetRelations(incomingSqlExpression);
                if (relations != null && relations.Count > 0)
                {
                    relationExpression.CreateRelationsDataset(resultSet, relations);
                }

                retorno.Data = resultSet;
            }
            return retorno;
        }
    

        private string GetSentenceToExecute(List<QueryExpressionModel> expressions, QueryExpressionModel expression)
        {
            // Each resolved marker is replaced by "(" + value + ")", which removes it from the
            // matches that PendingDependencies looks for.
            string sentence = expression.Sentence;

            if (expression.Dependencies != null && expression.Dependencies.Count > 0)
            {
                foreach (var dependecy in expression.Dependencies)
                {
                    var exp = expressions.Where(c => c.TableName == dependecy.TableName).FirstOrDefault();
                    object valueToSQL = null; ;
                    // While the referenced block has no Data, the marker stays in place, which
                    // keeps this block pending.
                    if (exp?.Data != null)
                    {
                        if (exp.Data.Columns.Count > 0)
                        {
                            if (exp.Data.Columns.Contains(dependecy.FieldName) && exp.Data.Columns.Count > 0)
                            {
                                try
                                {

                                    // IN builds a list from every row of the referenced table,
                                    // typed by the column's category; a Format on the marker turns
                                    // all values into strings instead.
                                    if (dependecy.Operator.ToLower() == "in")
                                    {
                                        Type foundType = exp.Data.Columns[dependecy.FieldName].DataType;
                                        if (string.IsNullOrEmpty(dependecy.dataExpression?.Format))
                                        {
                                            switch (Convert.ToCategoryData(foundType))
                                            {
                                                case CategoryData.numeric:
                                                    valueToSQL = ConvertList<decimal>(exp.Data, dependecy.FieldName, foundType, dependecy.dataExpression);
                                                    break;
                                                case CategoryData.whole:
                                                    valueToSQL = ConvertList<int>(exp.Data, dependecy.FieldName, foundType, dependecy.dataExpression);
                                                    break;
                                                case CategoryData.logical:
                                                    valueToSQL = ConvertList<bool>(exp.Data, dependecy.FieldName, foundType);
                                                    break;
                                                case CategoryData.datetime:
                                                    valueToSQL = ConvertList<DateTime>(exp.Data, dependecy.FieldName, foundType, dependecy.dataExpression);
                                                    break;
                                                default:
                                                    valueToSQL = ConvertList<string>(exp.Data, dependecy.FieldName, foundType);
                                                    break;
                                            }                                            
                                        }
                                        else
                                        {
                                            valueToSQL = ConvertList<string>(exp.Data, dependecy.FieldName, foundType, dependecy.dataExpression);
                                        }                                        
                                    }
                                    else
                                    {
                                        valueToSQL = null;
                                        if (exp?.Data != null && exp.Data.Rows.Count > 0)
                                        {
                                            // Other operators, including none, use only the first
                                            // row's value, apply the marker's operations and
                                            // render the result as a SQL literal for the column
                                            // type.
                                            valueToSQL = exp.Data.Rows[0][dependecy.FieldName];                                            

                                            if (dependecy.dataExpression?.Operations != null) valueToSQL = MarkerExpression.PerfomOperations(valueToSQL, dependecy.dataExpression.Operations);
                                        }

                                        valueToSQL = Data.ToSQLDataType(valueToSQL, exp.Data.Columns[dependecy.FieldName].DataType);
                                    }                                    

                                    // For IN over an empty table, ConvertList returns null, so
                                    // this ToString throws and the error surfaces as the
                                    // HandledException below.
                                    sentence = sentence.Replace(dependecy.OriginalDependencyExpression, "(" + valueToSQL.ToString() + ")");
                                }
                                catch (Exception ex)
                                {

                                    throw new HandledException(Resources.QueryExpression_GeneralException + " " + dependecy.OriginalDependencyExpression + ":\n\n" + ex.Message,ex);
                                }
                                
                            }
                            else
                            {
                                throw new HandledException(string.Format(Resources.QueryExpression_FieldNotDefined, Formats.CodeInMessage(dependecy.FieldName), Formats.CodeInMessage(exp.TableName))); ;
                            }
                        }
                        else
                        {
                            // A referenced table that loaded without any columns substitutes
                            // (NULL).
                            sentence = sentence.Replace(dependecy.OriginalDependencyExpression, "(NULL)");
                        }
                    }
                }
            }
            return sentence;
        }
        
        /// <summary>
        /// Returns the SQL list text for every value in fieldName, or null when the table has no
        /// rows. Operations apply only to date and numeric columns; a Format or Culture renders
        /// each value as a string before conversion to T.
        /// </summary>
        private string ConvertList<T>(DataTable table, string fieldName, Type fieldType, ResultMarkerExpression dataExpression=null)
        {
            if (table.Rows.Count > 0)
            {

            
                List<T> lst = new List<T>();

                foreach (DataRow item in table.Rows)
                {
                    object valueToList = item[fieldName];
                    if (dataExpression?.Operations != null)
                    {                        
                        if (Convert.ToCategoryData(fieldType) == CategoryData.datetime)
                        {
                            valueToList = MarkerExpression.PerfomOperations(Convert.ValueToDateTime(item[fieldName]), dataExpression.Operations);
                        }
                        else if (Convert.ToCategoryData(fieldType) == CategoryData.numeric || Convert.ToCategoryData(fieldType) == CategoryData.whole)
                        {
                            valueToList = MarkerExpression.PerfomOperations(Convert.ValueToDecimal(item[fieldName]), dataExpression?.Operations);
                        }
                    }
                    if (!string.IsNullOrEmpty(dataExpression?.Format) || dataExpression?.Culture!= null)
                    {
                        valueToList = MarkerExpression.ApplyFormat(valueToList, dataExpression.Format, dataExpression.Culture);

                        lst.Add((T)System.Convert.ChangeType(Convert.ValueToString(valueToList), typeof(T)));
                    }
                    else
                    {
                        // Without formatting, the value, possibly changed by Operations, is first
                        // converted back to the column's type and then to T.
                        lst.Add((T)System.Convert.ChangeType(Convert.ValueToType(valueToList, table.Columns[fieldName].DataType), typeof(T)));
                    }
                    
                    
                }
                return Data.ToSQLValues<T>(lst);
            }
            else return null;
        }

        /// <summary>
        /// Builds one dependency per marker match. Table and field come from the evaluated marker's
        /// ModelName and FieldName, and stay empty when the marker cannot be evaluated.
        /// </summary>
        private List<ExpressionDependencyModel> GetDependencies(string sentence)
        {
            List<ExpressionDependencyModel> dependencies = new List<ExpressionDependencyModel>();


            for (Match m = Regex.Match(sentence, PATTERN_FOR_DEPENDENCIES, RegexOptions.IgnoreCase); m.Success; m = m.NextMatch())
            {
                string tableName = string.Empty;
                string fieldName = string.Empty;
                string operador = string.Empty;
                string originalDependencyExpression = string.Empty;
                ResultMarkerExpression de = null;
                if (m.Groups["dataExpression"].Success)
                {

                    MarkerExpression me = new MarkerExpression();
                    // The pattern's lookahead stops before the closing brace, so the brace is
                    // appended to rebuild the full marker text that GetSentenceToExecute replaces.
                    originalDependencyExpression = m.Groups["dataExpression"].Value.Trim()+"}";
                    de = me.EvaluateMarkerExpression(originalDependencyExpression);
                    if (de!=null)
                    {
                        fieldName = de.DataMarker.FieldName;
                        tableName = de.DataMarker.ModelName;
                    }
                }


                if (m.Groups["operator"].Success)
                {
                    operador = m.Groups["operator"].Value.Trim();
                }
                dependencies.Add(new ExpressionDependencyModel { FieldName = fieldName,TableName = tableName, Operator = operador,
                    OriginalDependencyExpression = (operador.Length > 0 ? originalDependencyExpression.Replace(operador,"") : originalDependencyExpression).Trim(), dataExpression = de});
            }
            return dependencies;
        }

        /// <summary>
        /// True while any dependency marker is still in the sentence.
        /// </summary>
        private bool PendingDependencies(string sentence)
        {
            Match m = Regex.Match(sentence, PATTERN_FOR_DEPENDENCIES, RegexOptions.IgnoreCase);
            return m.Success;
            
        }

        
        /// <summary>
        /// Finds the attribute by searching for a leading space plus name plus "=",
        /// case-insensitively. Quoted values run to the matching quote, and unquoted ones end at a
        /// space or &gt;. E.g. " name='Detail' byrow=true" gives Detail for name and true for
        /// byrow. Any failure, such as an unclosed quote, yields an empty string.
        /// </summary>
        private string GetValueAttribute(string attribute, string parameter)
        {
            string retorno = string.Empty;
            try
            {
                parameter = parameter.Replace(Environment.NewLine, " ");

                attribute = " " + attribute.ToLower() + "=";
                int inicio = parameter.IndexOf(attribute, StringComparison.OrdinalIgnoreCase);
                if (inicio > -1)
                {
                    retorno = parameter.Substring(inicio + attribute.Length).Trim();
                    if (retorno.Substring(0, 1) == "'" | retorno.Substring(0, 1) == "\"")
                    {
                        retorno = retorno.Substring(0, retorno.IndexOf(retorno.Substring(0, 1), 1));
                        retorno = retorno.Substring(1);
                    }
                    else
                    {
                        retorno = retorno + " ";
                        retorno = retorno.Substring(0, retorno.IndexOfAny(" >".ToCharArray(), 0));
                    }
                }
                return retorno.Trim();
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Newlines are flattened first because . in the block pattern does not match a line break.
        /// </summary>
        private List<QueryExpressionModel> GetExpression(string expression)
        {
            List<QueryExpressionModel> expressionIdentityList = null;

            expression = expression.Trim().Replace(Environment.NewLine, " ");
            expression = expression.Trim().Replace("\n", " ");

            // Captures each <SQL …>…</SQL> block: tag holds the attribute text including its
            // leading space, and expresion holds the lazily matched body, so consecutive blocks
            // match separately.
            string pattern = @"(?<sql><SQL(?<tag>:>| (?:"".*?""|'.*?'|[^'"">]+)*)*>(?<expresion>.*?)</SQL>)";

            Match m = Regex.Match(expression, pattern, RegexOptions.IgnoreCase, new TimeSpan(0, 2, 0));
            if (!m.Success)
            {
                var reg = Regex.Match(expression, PATTERN_FOR_SQL_SELECT, RegexOptions.IgnoreCase);
                if (reg.Success)
                {
                    // Text with no blocks but with SELECT is wrapped as one block named Table; any
                    // other text returns null, which Execute reports as no expression found.
                    expression = "<SQL name='Table'>" + expression + "</SQL>";
                    m = Regex.Match(expression, pattern, RegexOptions.IgnoreCase);
                }
                else
                {
                    return null;
                }
                                
            }

            while(m.Success)
            {
                if (expressionIdentityList == null) expressionIdentityList = new List<QueryExpressionModel>();

                string parameter = string.Empty;
                string sentenceName = string.Empty;
                bool byRow = false;
                bool optional = false;
                
                if (m.Groups["tag"].Success) parameter = m.Groups["tag"].Value;
                // A block without attributes keeps an empty name, which Validate rejects; an
                // unreadable byrow or optional value counts as false.
                if (!string.IsNullOrEmpty(parameter))
                {
                    sentenceName = GetValueAttribute("name", parameter);
                    if (string.IsNullOrEmpty(sentenceName)) throw new HandledException(Resources.QueryExpression_TablenameRequired);

                    try
                    {
                        byRow = Convert.ValueToBoolean(GetValueAttribute("byrow", parameter));
                    }
                    catch (Exception)
                    {
                        byRow = false;
                    }

                    try
                    {
                        optional = Convert.ValueToBoolean(GetValueAttribute("optional", parameter));
                    }
                    catch (Exception)
                    {
                        optional = false;
                    }
                    
                }

                string sentence = string.Empty;
                if (m.Groups["expresion"].Success) sentence = m.Groups["expresion"].Value;
                // Blocks with an empty body are dropped without error.
                if (!string.IsNullOrEmpty(sentence))
                {
                    List<ExpressionDependencyModel> dependencies = GetDependencies(sentence);
                    
                    expressionIdentityList.Add(new QueryExpressionModel {
                                                        Dependencies = dependencies,Optional = optional,ByRow=byRow,                                                        
                                                        Sentence= sentence, TableName= sentenceName });
                }
                m = m.NextMatch();
            }
            return expressionIdentityList;
        }

        /// <summary>
        /// Names must be present and unique because blocks are found by name. At most one block may
        /// be by-row, and it may not depend on others because it runs first and alone.
        /// </summary>
        private void Validate(List<QueryExpressionModel> expressions)
        {
            if (expressions.Any(c => string.IsNullOrEmpty(c.TableName))) throw new HandledException(Resources.QueryExpression_TablenameRequired);

            if (expressions.GroupBy(c => c.TableName).Where(grp => grp.Count() > 1).Any()) throw new HandledException(Resources.QueryExpression_TablenameDuplicated);

            if (expressions.Where(c => c.ByRow).Count() > 1) throw new HandledException(Resources.QueryExpression_ByRowUnique);

            if (expressions.Where(c => c.ByRow && c.Dependencies.Count > 0).Any()) throw new HandledException(Resources.QueryExpression_ByRowNoDepency);
        }

        


        #region Events
        /// <summary>
        /// These virtual raisers let subclasses intercept the events, and each does nothing when
        /// there are no subscribers.
        /// </summary>
        public virtual void OnLoadCompleted(QueryCompletedEventArgs e)
        {
            LoadCompleted?.Invoke(this, e);
        }

        public virtual void OnQueryRequested(QueryRequestedEventArgs e)
        {
            QueryRequested?.Invoke(this, e);
        }

        public virtual void OnExecuteCompleted(QueryCompletedEventArgs e)
        {
            ExecuteCompleted?.Invoke(this, e);
        }

        #endregion




    }
}
