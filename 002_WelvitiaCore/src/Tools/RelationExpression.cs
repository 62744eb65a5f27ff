/*
 * Reads DataSet relation definitions stored as JSON between <RELATIONS> tags in a text expression
 * and applies them to a DataSet. GetRelations extracts and deserializes the list of
 * RelationExpressionModel entries. CreateRelationsDataset checks the tables those entries name and
 * adds one DataRelation per entry, wrapping failures in HandledException.
 */
using Welvitia.Core.Exceptions;
using Welvitia.Core.Tools;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;

namespace Welvitia.Core.Tools
{
    public class RelationExpression
    {
        public List<RelationExpressionModel> GetRelations(string stringExpression)
        {
            // Line breaks become spaces so that the regex '.' (which does not match newlines) can
            // span a block written over several lines.
            stringExpression = stringExpression.Trim().Replace("\r\n", " ").Replace('\r', ' ').Replace('\n', ' ');

            List<RelationExpressionModel> relationsCollection = new List<RelationExpressionModel>();

            // The lazy group stops at the first closing tag. Because the loop returns on the first
            // match, only the first <RELATIONS> block is read, and text with no block returns
            // null.
            string regExpr = @"(?<relations><RELATIONS>(?<relation>.*?)</RELATIONS>)";
            Match expr = Regex.Match(stringExpression, regExpr, RegexOptions.IgnoreCase);

            while (expr.Success)
            {
                string info = string.Empty;

                if (expr.Groups["relation"].Success)
                {
                    //Evaluo la expresion
                    info = expr.Groups["relation"].Value;

                    try
                    {
                        // The block body must be a JSON array of objects with ParentTable,
                        // ChildTable, ParentColumns and ChildColumns. Any parse or serialization
                        // error is rethrown with the original kept as the inner exception.
                        relationsCollection = Serialization.JsonDeserializeObject<List<RelationExpressionModel>>(info);

                        //Solo para comprobar que esta bien
                        string d = Serialization.SerializeObject(relationsCollection);
                    }
                    catch (Exception ex)
                    {
                        throw new HandledException(Properties.Resources.RelationExpression_ReadingRelationsException, ex);
                    }
                    return relationsCollection;
                }
            }

            return null;
        }

        public void CreateRelationsDataset(DataSet dataset, List<RelationExpressionModel> relationsCollection)
        {
            // A null or empty list leaves the DataSet unchanged.
            if (relationsCollection != null)
            {
                if (relationsCollection.Count > 0)
                {
                    //Compruebo que se existen tablas a relacionar
                    foreach (RelationExpressionModel table in relationsCollection)
                    {
                        // This first pass checks the tables and column counts of every entry
                        // before any relation is added, so these errors leave the DataSet
                        // untouched.
                        if (!dataset.Tables.Contains(table.ParentTable))
                        {
                            throw new HandledException(string.Format(Properties.Resources.RelationExpression_ParentTableNotFound, table.ParentTable));
                        }
                        if (!dataset.Tables.Contains(table.ChildTable))
                        {
                            throw new HandledException(string.Format(Properties.Resources.RelationExpression_ChildTableNotFound, table.ChildTable));
                        }
                        if (table.ChildColumns.Count != table.ParentColumns.Count)
                        {
                            throw new HandledException(string.Format(Properties.Resources.RelationExpression_IncorrectNumberOfColumns, table.ParentTable, table.ChildTable));
                        }
                    }

                    //Ahora las siguientes columnas
                    foreach (RelationExpressionModel table in relationsCollection)
                    {
                        List<DataColumn> parentColumns = new List<DataColumn>();
                        List<DataColumn> childColumns = new List<DataColumn>();

                        foreach (string column in table.ParentColumns)
                        {
                            // A missing column name makes the collection indexer return null,
                            // which is reported here; relations from earlier entries have already
                            // been added by then.
                            DataColumn lastColumn = dataset.Tables[table.ParentTable].Columns[column];
                            if (lastColumn == null) throw new HandledException(string.Format(Properties.Resources.RelationExpression_ColumnNotFound, column, table.ParentTable));
                            parentColumns.Add(lastColumn);
                        }

                        foreach (string column in table.ChildColumns)
                        {
                            DataColumn lastColumn = dataset.Tables[table.ChildTable].Columns[column];
                            if (lastColumn == null) throw new HandledException(string.Format(Properties.Resources.RelationExpression_ColumnNotFound, column, table.ChildTable));
                            childColumns.Add(lastColumn);
                        }

                        try
                        {
                            // The relation is named ParentTable_ChildTable and created without
                            // constraints, so no unique or foreign-key constraint is added. A
                            // second entry for the same table pair fails on the duplicate name and
                            // is wrapped.
                            dataset.Relations.Add(table.ParentTable + "_" + table.ChildTable, parentColumns.ToArray(), childColumns.ToArray(), false);
                        }
                        catch (Exception ex)
                        {
                            throw new HandledException(string.Format(Properties.Resources.RelationExpression_ErrorCreatingRelation, table.ParentTable, table.ChildTable, ex.Message), ex);
                        }
                    }
                }
            }
        }

    }

    /// <summary>
    /// Describes one relation entry, where ParentColumns and ChildColumns pair up by position and
    /// must have the same count.
    /// </summary>
    public class RelationExpressionModel
    {
        public string ParentTable { get; set; }
        public string ChildTable { get; set; }
        public List<string> ParentColumns { get; set; }
        public List<string> ChildColumns { get; set; }
    }
}
