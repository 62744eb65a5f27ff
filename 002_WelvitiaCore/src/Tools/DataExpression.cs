/*
 * Replaces brace-delimited markers in text with values that the caller supplies through the
 * ExpressionValueRequested event. Process first expands each <foreach name=...> block. It
 * evaluates the block's body again and again, passing an IterationData with a rising item index,
 * until indexIteration is set back to -1. It then resolves the markers left in the whole text.
 * Each marker is split into a base, bracketed arithmetic operations, an optional [culture] and a
 * format, and patterns on the base pick its type. The returned value goes through the operations,
 * base64 conversion of byte arrays, formatting and, in SQL mode, SQL conversion before it replaces
 * the marker text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Welvitia.Core.Exceptions;

namespace Welvitia.Core.Tools
{
    /// <summary>
    /// Resolves markers in content passed to Process; the ExpressionValueRequested event is the
    /// only source of values, and indexIteration carries iteration state between the private
    /// evaluation methods.
    /// </summary>
    public class MarkerExpression
    {
        /// <summary>
        /// When true, EvaluateContent passes each substituted value through Data.ToSQLString or
        /// Data.ToSQLDataType; it can be set only through the constructor.
        /// </summary>
        private bool isSql;

        //Evento para que el cliente de la clase entregue la info de la expresion consultada
        public event EventHandler<RequestedMarkerExpressionValueArgs> ExpressionValueRequested;

        public bool IsSql
        {
            get { return isSql; }
        }

        /// <summary>
        /// Marker type characters come from EnumExtension.ToReference; the regexes below embed each
        /// one escaped with a backslash, and GetResultExpression strips it from the name. Language
        /// markers use resourceCharacter and Parameter markers use companyCharacter.
        /// </summary>
        private readonly static string dataCharacter = EnumExtension.ToReference(MarkerExpressionType.Data);
        private readonly static string enviromentCharacter = EnumExtension.ToReference(MarkerExpressionType.Enviroment);
        private readonly static string resourceCharacter = EnumExtension.ToReference(MarkerExpressionType.Language);
        private readonly static string companyCharacter = EnumExtension.ToReference(MarkerExpressionType.Parameter);
        private readonly static string functionCharacter = EnumExtension.ToReference(MarkerExpressionType.Function);
        /// <summary>
        /// Matches a whole marker: an opening brace, a type character, then text in which inner
        /// braces push and pop the Level balancing group, failing if any stay open, then the
        /// closing brace. A marker that holds other markers is therefore one match. The layout and
        /// the # notes need RegexOptions.IgnorePatternWhitespace.
        /// </summary>
        private static readonly string markerExpressionPattern = $@"
                    \{{[\{functionCharacter}|\{resourceCharacter}\{dataCharacter}|\{enviromentCharacter}|\{companyCharacter}]                    # Match (
                    (
                        [^{{}}]+            # all chars except ()
                        | (?<Level>\{{)    # or if ( then Level += 1
                        | (?<-Level>\}})   # or if ) then Level -= 1
                    )+                    # Repeat (to go from inside to outside)
                    (?(Level)(?!))        # zero-width negative lookahead assertion
                    \}}                    # Match )";
        /// <summary>
        /// Data base: the data character, an optional table of word characters or spaces, an
        /// optional dot, and the field as the rest; it is anchored at the start, unlike the other
        /// type patterns.
        /// </summary>
        private static readonly string dataTypePattern = $@"^[\{dataCharacter}](?<table>[\w\s]*)?(\.)?(?<field>[\w\W\s]*)";
        /// <summary>
        /// The environment, parameter and language patterns take the type character and the word
        /// text that follows, with optional dots, wherever it occurs in the base.
        /// </summary>
        private static readonly string enviromentTypePattern = $@"(?<element>\{enviromentCharacter}[\w\s]*[\.]*[\w\s]*)";
        private static readonly string companyParameterTypePattern = $@"(?<element>\{companyCharacter}[\w\s]*[\.]*[\w\s]*)";
        private static readonly string resourceTypePattern = $@"(?<element>\{resourceCharacter}[\w\s]*[\.]*[\w\s]*)";
        /// <summary>
        /// Takes the function character and everything after it, so the name and the arguments stay
        /// together for GetFunctionName and BuildFunctionArgs.
        /// </summary>
        private static readonly string functionTypePattern = $@"(?<element>\{functionCharacter}[\w\W\d\D]*)";

        public MarkerExpression()
        {
            isSql = false;
        }

        /// <summary>
        /// Pass true when the output is SQL text, so that substituted values are converted for SQL.
        /// </summary>
        public MarkerExpression(bool isSql) : this()
        {
            this.isSql = isSql;
        }


        /// <summary>
        /// Procesa el contenido generacion nueva complementa para ejecutar el nuevo metodo.
        /// </summary>
        /// <param name="content">Contenido al que se le aplican las expresiones.</param>
        /// <returns>Contenido procesado.</returns>
        public string Process(string content)
        {
            // Iterations go first, so each foreach body is resolved with its model name and item
            // index; the second pass resolves the markers still left, without iteration data.
            string result = string.Empty;
            result = EvaluateIterations(content);
            result = EvaluateContent(result);

            return result;
        }

        /// <summary>
        /// Valida que exista almena una marca
        /// </summary>
        /// <param name="content">Contenido donde validar</param>
        /// <returns></returns>
        public static bool ContainsResourceMarker(string content)
        {
            // Looks only for a literal '&' right after the opening brace, with no inner braces;
            // empty or whitespace content gives false.
            if (string.IsNullOrWhiteSpace(content)) return false;
            return Regex.IsMatch(content, "{&[^{}]*}", RegexOptions.IgnorePatternWhitespace);
        }

        /// <summary>
        /// Valida que exista almena una marca
        /// </summary>
        /// <param name="content">Contenido donde validar</param>
        /// <returns></returns>
        public static bool ContainsMarkers(string content)
        {
            if (string.IsNullOrWhiteSpace(content)) return false;
            // Uses the full nested-brace pattern, so a marker of any type counts.
            return Regex.IsMatch(content, markerExpressionPattern, RegexOptions.IgnorePatternWhitespace);
        }

        /// <summary>
        /// Remove las marcas del mensaje.
        /// </summary>
        /// <param name="content">Contenido donde remover las marcas</param>
        /// <returns></returns>
        public string RemoveMarkers(string content)
        {
            // Null, empty or whitespace input returns an empty string, not the input.
            if (string.IsNullOrWhiteSpace(content)) return string.Empty;
            if (!ContainsMarkers(content)) return content;

            string result = content;
            // Matches are found on the original text; each matched marker text is removed
            // everywhere it occurs, repeats included, and nested markers go with their outer
            // marker.
            for (Match match = Regex.Match(result, markerExpressionPattern, RegexOptions.IgnorePatternWhitespace); match.Success; match = match.NextMatch())
            {
                result = result.Replace(match.Value ?? "", string.Empty);
            }

            return result;
        }

        /// <summary>
        /// Evalua la funcion, filtra el nombre de la misma y los argumentos
        /// </summary>
        /// <param name="markerExpression">Expresion de la marca a evaluar</param>
        /// <returns></returns>
        public ResultMarkerExpression EvaluateMarkerExpression(string markerExpression)
        {
            string functionExpression = markerExpression;

            //Normaliza la expresion
            if (functionExpression.StartsWith("{") && functionExpression.EndsWith("}"))
                functionExpression = functionExpression.Substring(1, functionExpression.Length - 2);

            string functionArgsSection = string.Empty;

            // Function arguments may contain colons. Swapping the first parenthesised group for
            // '()' keeps them out of the base/format split below, and they are restored after it.
            // The lazy match stops at the first ')'.
            if (IsFunctionType(functionExpression))
            {
                Match functionArgs = Regex.Match(functionExpression, @"\((.*?)\)", RegexOptions.IgnoreCase);
                if (functionArgs.Success)
                {
                    functionArgsSection = functionArgs.Value;
                    functionExpression = functionExpression.Replace(functionArgsSection, "()");
                }
            }


            var mPart = Regex.Match(markerExpression, markerExpressionPattern, RegexOptions.IgnoreCase);
            if (mPart.Success)
            {
                //La expresion comienza y termina con llaves
                functionExpression = mPart.Value;
            }

            //Separa el data o resource mark de las funciones o argumentos
            Match data = Regex.Match(functionExpression, dataPattern, RegexOptions.IgnoreCase);
            // dataPattern takes everything before the first colon as the base; for example,
            // 'X[+3d]:[es-ES]N2' gives the base 'X[+3d]'.
            string dataValue = data.Value;

            // Puts back the arguments that were hidden as '()' above.
            if (!string.IsNullOrWhiteSpace(functionArgsSection))
                dataValue = dataValue.Replace("()", functionArgsSection);

            // With no base text, as for empty input or input made only of colons, the method
            // returns null, and EvaluateContent treats that as the end of iteration.
            if (data.Success)
            {
                List<MarkerExpressionOperation> operations = GetOperations(dataValue);

                //Limpia todas las operaciones que contiene la expresión
                foreach (MarkerExpressionOperation operation in operations)
                {
                    // Strips each bracketed operation from the base, so 'X[+3d]' leaves 'X';
                    // TrimEnd drops the trailing spaces this can leave.
                    dataValue = dataValue.Replace(operation.OriginalOperation, "").TrimEnd();
                }

                //Extrae la última parte, es decir, la parte del formato y las operaciones. Ej.:
                //{_fecha:@(_fecha)}  se extrae lo siguiente @(_fecha)
                Match mextraData = Regex.Match(functionExpression, extraDataPattern, RegexOptions.IgnoreCase);

                // extraDataPattern takes everything after the first colon, here '[es-ES]N2', which
                // GetResultExpression splits into culture 'es-ES' and format 'N2'.
                ResultMarkerExpression resultMarkerExpression = GetResultExpression(dataValue, mextraData.Value, operations);
                return resultMarkerExpression;
            }

            return null;
        }

        /// <summary>
        /// Perfoma las operaciones que vienen con la expresión de la marca
        /// </summary>
        /// <param name="value">Valor al que se le aplican las operaciones</param>
        /// <param name="operations">Las operaciones a realizar</param>
        /// <returns></returns>
        public static object PerfomOperations(object value, List<MarkerExpressionOperation> operations)
        {
            // Operations run in the order written, each on the previous result. An empty operator
            // (as in '[5]'), a modifier longer than one character, or an operator other than + - *
            // / raises a HandledException before any arithmetic.
            const string allowedOperations = "+-*/";

            foreach (MarkerExpressionOperation operation in operations)
            {
                if (string.IsNullOrEmpty(operation.Operation))
                    throw new HandledException(Properties.Resources.DataExpression_OperationRequired);
                if (operation.Modifier.Length > 1)
                    throw new HandledException(string.Format(Properties.Resources.DataExpression_InvalidModifier, operation.Modifier));
                if (operation.Operation.Length > 1 || !allowedOperations.Contains(operation.Operation))
                    throw new HandledException(string.Format(Properties.Resources.DataExpression_InvalidOperation, operation.Operation));

                try
                {
                    // Dates are checked before numbers, so a value that converts to both is
                    // treated as a date; any other value is rejected.
                    if (Convert.ValueIsDateTime(value))
                    {
                        value = PerfomOperation(Convert.ValueToDateTime(value), operation);
                    }
                    else if (Convert.ValueIsNumeric(value))
                    {
                        value = PerfomOperation(Convert.ValueToDecimal(value), operation);
                    }
                    else
                    {
                        throw new HandledException(Properties.Resources.DataExpression_DataTypeOperationNotAllowed);
                    }
                }
                catch (HandledException e)
                {
                    // The method's own validation messages pass through unchanged; any other
                    // failure, such as a date or decimal result out of range, is wrapped with the
                    // OperationException message below.
                    throw e;
                }
                catch (Exception e)
                {
                    throw new HandledException(string.Format(Properties.Resources.DataExpression_OperationException, e.Message));
                }
            }

            return value;
        }

        /// <summary>
        /// Aplica el formato que viene con la expresión de la marca
        /// </summary>
        /// <param name="value">Valor al que se la aplica el formato</param>
        /// <param name="format">El formato a aplicar</param>
        /// <param name="culture">La cultura a aplicar</param>
        /// <returns></returns>
        public static string ApplyFormat(object value, string format, string culture)
        {
            try
            {
                // Wraps the format in a composite item, so 'N2' becomes '{0:N2}' and is applied to
                // the single value; a null format builds '{0:}'.
                string formatString = "{0:" + format + "}";
                System.Globalization.CultureInfo globalizationInfo;
                // A null or empty culture means the current culture.
                if (string.IsNullOrEmpty(culture))
                    globalizationInfo = System.Globalization.CultureInfo.CurrentCulture;
                else
                    globalizationInfo = new System.Globalization.CultureInfo(culture);

                // A culture whose English name contains 'unknown' is rejected; like every other
                // failure here, that message is then wrapped again in the FormatException message.
                if (globalizationInfo.EnglishName.ToLower().Contains("unknown"))
                {
                    throw new HandledException(string.Format(Properties.Resources.DataExpression_InvalidCulture, culture));
                }

                return string.Format(globalizationInfo, formatString, value);
            }
            catch (Exception e)
            {
                throw new HandledException(string.Format(Properties.Resources.DataExpression_FormatException, e.Message));
            }
        }

        /// <summary>
        /// Lanza el evento para solicitar el valor de la expresión
        /// </summary>
        public virtual void OnRequestedExpressionValue(RequestedMarkerExpressionValueArgs e)
        {
            // Handlers run synchronously, so Value and CancelRequestReason are read as soon as
            // this returns; a derived class can override this to supply values without the event.
            ExpressionValueRequested?.Invoke(this, e);
        }

        /// <summary>
        /// Parse the content filtering just iterations expressions of a whole content 
        /// </summary>
        /// <param name="content"></param>
        /// <returns></returns>
        private string EvaluateIterations(string content)
        {
            // Each foreach block must carry a name attribute, which is passed to handlers as
            // IterationData.Name.
            string result = string.Empty;
            result = content;

            // Matching runs on the trimmed text while replacement works by value in result, so
            // match offsets are never used here. NextMatch keeps walking the text that was first
            // matched, even after result changes.
            for (Match mainRowTag = Regex.Match(result.Trim(), rowPattern, RegexOptions.IgnoreCase);
                mainRowTag.Success;
                mainRowTag = mainRowTag.NextMatch())
            {
                string evaluatedRowSection = string.Empty;
                string tagSection = string.Empty;
                string modelName = string.Empty;
                string rowSection = string.Empty;

                if (mainRowTag.Groups["tag"].Success)
                    tagSection = mainRowTag.Groups["tag"].Value;

                // A missing tag section and a name attribute that can't be read both raise
                // IterationNameRequired with the block's text.
                if (!string.IsNullOrEmpty(tagSection))
                {
                    modelName = GetValueAttribute("name", tagSection);
                    if (string.IsNullOrEmpty(modelName))
                    {
                        throw new HandledException(string.Format(Properties.Resources.DataExpression_IterationNameRequired, mainRowTag.Value));
                    }
                }
                else
                {
                    throw new HandledException(string.Format(Properties.Resources.DataExpression_IterationNameRequired, mainRowTag.Value));
                }

                if (mainRowTag.Groups["content"].Success)
                    rowSection = mainRowTag.Groups["content"].Value;

                // Drops a leading line break from the body so that each repeated copy does not
                // start with an empty line.
                rowSection = RemovesInitialNewLineCharacter(rowSection);

                // indexIteration starts at -1, so the first pass has item index 0. The body
                // repeats until EvaluateContent resets indexIteration to -1: a handler reports
                // EndOfData (that pass adds nothing), the body has no markers (one pass only), or
                // a marker can't be parsed. For example, three rows and then EndOfData give passes
                // 0, 1 and 2 and an empty pass 3.
                do
                {
                    indexIteration++;
                    evaluatedRowSection += EvaluateContent(rowSection, modelName);
                }
                while (indexIteration > -1);

                // The block is replaced together with a following newline first, so no blank line
                // is left; the second Replace covers a block with no newline after it.
                string resultRowAfterReplace = mainRowTag.Value + Environment.NewLine;

                result = result.Replace(resultRowAfterReplace, evaluatedRowSection);
                result = result.Replace(mainRowTag.Value, evaluatedRowSection);
            }

            return result;
        }


        /// <summary>
        /// Parsea el contenido
        /// </summary>
        /// <param name="content"></param>
        /// <returns></returns>
        private string EvaluateContent(string content, string modelName = "")
        {
            // Resolves each top-level marker in order. Each resolved marker is replaced by value,
            // so identical marker text elsewhere is replaced at the same time, and later matches
            // of it raise the event but find nothing left to change.
            string result = content;

            Match mainMatch = Regex.Match(result, markerExpressionPattern, RegexOptions.IgnorePatternWhitespace);

            // Content with no marker also ends any running iteration.
            if (!mainMatch.Success)
            {
                indexIteration = -1;
                return result;
            }

            while (mainMatch.Success)
            {
                // A backslash before a marker escapes it. The backslash is removed and the marker
                // is kept as literal text. It is removed by value, like the replacements below,
                // because earlier replacements change the offsets in result.
                if (mainMatch.Index > 0 && content.Substring(mainMatch.Index - 1, 1) == @"\")
                {
                    result = result.Replace(@"\" + mainMatch.Value, mainMatch.Value);
                    mainMatch = mainMatch.NextMatch();
                    continue;
                }

                // Strips the outer braces, so that inner markers are matched on their own.
                string expression = mainMatch.Value.Substring(1, mainMatch.Length - 2);

                // Inner markers are replaced first, so the outer expression is parsed with their
                // values in place; the recursive call shares indexIteration.
                if (ContainsMarkers(expression))
                {
                    //Evalua las marcas contenidas, hay marcas anidadas
                    expression = EvaluateContent(expression, modelName);
                }

                ResultMarkerExpression resultExpression = EvaluateMarkerExpression(expression);
                if (resultExpression != null)
                {
                    try
                    {
                        // Expression is the whole content and Index is the marker's offset in it,
                        // so handlers can look at the surrounding text.
                        RequestedMarkerExpressionValueArgs requestedValue = new RequestedMarkerExpressionValueArgs();

                        requestedValue.Expression = content;
                        requestedValue.MarkerExpression = mainMatch.Value;
                        requestedValue.Index = mainMatch.Index;
                        requestedValue.Type = resultExpression.Type;
                        requestedValue.Name = resultExpression.Name?.TrimEnd();
                        requestedValue.FunctionArgs = resultExpression.FunctionArgs;
                        requestedValue.DataMarker = resultExpression.DataMarker;
                        requestedValue.Iteration = null;

                        // Iteration data is sent only during a foreach pass that has a model name.
                        if (indexIteration > -1 && !string.IsNullOrEmpty(modelName))
                        {
                            requestedValue.Iteration = new IterationData()
                            {
                                Name = modelName,
                                ItemIndex = indexIteration
                            };
                        }

                        OnRequestedExpressionValue(requestedValue);

                        // EndOfData returns empty text for the whole content being evaluated, not
                        // only for this marker, and stops the iteration loop.
                        if (requestedValue.CancelRequestReason == CancelRequestType.EndOfData)
                        {
                            //Esto evita que hallan duplicados en un ciclo de registros
                            indexIteration = -1;
                            return string.Empty;
                        }
                        else if (requestedValue.CancelRequestReason == CancelRequestType.FieldNotFound)
                        {
                            // FieldNotFound leaves the marker text in place and moves on to the
                            // next match.
                            mainMatch = mainMatch.NextMatch();
                            continue;
                        }
                        else
                        {
                            object value = requestedValue.Value;

                            // A null value skips the operations.
                            if (value != null && resultExpression.Operations != null)
                                value = PerfomOperations(value, resultExpression.Operations);

                            #region Convert image data to base 64 string
                            // Byte arrays become base64 text before formatting, so binary data
                            // such as an image can be written into the text.
                            byte[] byteImg = value as byte[];

                            if (byteImg != null)
                                value = System.Convert.ToBase64String(byteImg);
                            #endregion Convert image data to base 64 string

                            #region Apply Format
                            // A format of exactly '@' leaves the value raw, with no format,
                            // culture or SQL conversion.
                            if (!string.Equals(resultExpression.Format?.Trim(), "@"))
                            {
                                // Formatting runs when a format is given or a culture was set, and
                                // it turns the value into a string.
                                if (value != null && (!string.IsNullOrEmpty(resultExpression.Format) ||
                                    resultExpression.Culture != null))
                                    value = ApplyFormat(value, resultExpression.Format, resultExpression.Culture);

                                // StartedQuotes decides whether the marker sits inside a
                                // single-quoted SQL literal. Only numbers in that position go
                                // through ToSQLString with false; every other value goes through
                                // ToSQLDataType with its runtime type.
                                if (IsSql)
                                {
                                    if (Convert.ToCategoryData(value?.GetType()) == CategoryData.Numeric
                                        && StartedQuotes(content, mainMatch.Index))
                                    {
                                        value = Data.ToSQLString(value, false);
                                    }
                                    else
                                    {
                                        value = Data.ToSQLDataType(value, value?.GetType());
                                    }
                                }
                            }
                            #endregion Apply Format

                            // A null value turns the marker into empty text, because
                            // string.Replace treats a null replacement as empty.
                            result = result.Replace(mainMatch.Value, value?.ToString());
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure is rethrown with the marker text added, and the original
                        // exception is kept as the inner exception.
                        throw new HandledException(Properties.Resources.DataExpression_GeneralException + " " + mainMatch.Value + ":\n\n" + ex.Message, ex);
                    }
                }
                else
                {
                    // A marker that can't be parsed stays in the text and ends any running
                    // iteration; later markers in this pass get no iteration data.
                    indexIteration = -1;
                }

                mainMatch = mainMatch.NextMatch();
            }

            return result;
        }

        /// <summary>
        /// Comprueba que las marcas comiencen entre comillas para escapar la cadena
        /// </summary>
        /// <param name="content"></param>
        /// <param name="untilIndex"></param>
        /// <returns></returns>
        private bool StartedQuotes(string content, int untilIndex)
        {
            // Counts the single quotes before the marker, and an odd count means a literal is
            // open. For example, with "WHERE a = '" before the marker there is one quote, so the
            // result is true.
            if (untilIndex > content.Length) untilIndex = content.Length;
            int quotesCount = content.Substring(0, untilIndex).Count(c => c == '\'');
            return quotesCount % 2 != 0;
        }

        /// <summary>
        /// Quita el caracter de nueva linea inicial
        /// </summary>
        /// <param name="content"></param>
        /// <returns></returns>
        private string RemovesInitialNewLineCharacter(string content)
        {
            // Removes one leading line break; content without one is returned unchanged.
            string newContent = content;
            // Verifica si el string comienza con el carácter de nueva línea
            if (content.StartsWith(Environment.NewLine))
            {
                // Encuentra el índice del carácter de nueva línea
                int newLineIndex = content.IndexOf(Environment.NewLine);
                // Elimina los primeros carácteres de nueva línea
                newContent = content.Substring(newLineIndex + 2, content.Length - (newLineIndex + 2));
            }
            return newContent;
        }

        /// <summary>
        /// Separa las partes de los valores: Base, culture y format
        /// </summary>
        /// <param name="markerExpression">Expresión de marca</param>
        /// <param name="extraData">Valor sin la expresión</param>
        /// <param name="operations">Operaciones</param>
        /// <returns>Partes de una marca.</returns>
        private ResultMarkerExpression GetResultExpression(string markerExpression, string extraData, List<MarkerExpressionOperation> operations)
        {
            // Splits the extra text into culture and format, then picks the marker type from the
            // base. For example, '[es-ES]N2' gives culture 'es-ES' and format 'N2'. '[]' raises
            // CultureRequired, and text left after the culture that does not match formatPattern
            // raises InvalidFormat.
            ResultMarkerExpression resultMarkerExpression = new ResultMarkerExpression();
            resultMarkerExpression.Operations = operations;

            if (!string.IsNullOrEmpty(extraData))
            {
                // culturePattern spans from the first '[' to the last ']', so only one bracketed
                // culture is expected.
                Match mCulture = Regex.Match(extraData, culturePattern, RegexOptions.IgnoreCase);

                if (mCulture.Success)
                {
                    resultMarkerExpression.Culture = mCulture.Value;

                    if (string.IsNullOrEmpty(mCulture.Value))
                        throw new HandledException(Properties.Resources.DataExpression_CultureRequired);

                    //Limpia la cultura del valor extra
                    extraData = extraData.Replace("[" + resultMarkerExpression.Culture + "]", "");
                }

                if (!string.IsNullOrEmpty(extraData.Trim()))
                {
                    Match mformat = Regex.Match(extraData.Trim(), formatPattern, RegexOptions.IgnoreCase);
                    if (mformat.Success)
                    {
                        resultMarkerExpression.Format = extraData.Trim();
                    }
                    else
                    {
                        throw new HandledException(string.Format(Properties.Resources.DataExpression_InvalidFormat, extraData));
                    }
                }
            }


            // Types are tried in the order environment, parameter, language, function, data. The
            // first three match their character anywhere in the base, so this order decides which
            // type wins.
            Match enviromentData = Regex.Match(markerExpression, enviromentTypePattern, RegexOptions.IgnoreCase);
            if (enviromentData.Success)
            {
                resultMarkerExpression.Type = MarkerExpressionType.Enviroment;
                if (enviromentData.Groups["element"].Success)
                    resultMarkerExpression.Name = enviromentData.Groups["element"].Value.Replace(enviromentCharacter ?? "", "");
                return resultMarkerExpression;
            }


            Match companyParameterData = Regex.Match(markerExpression, companyParameterTypePattern, RegexOptions.IgnoreCase);
            if (companyParameterData.Success)
            {
                resultMarkerExpression.Type = MarkerExpressionType.Parameter;
                if (companyParameterData.Groups["element"].Success)
                    resultMarkerExpression.Name = companyParameterData.Groups["element"].Value.Replace(companyCharacter ?? "", "");
                return resultMarkerExpression;
            }


            Match resourceData = Regex.Match(markerExpression, resourceTypePattern, RegexOptions.IgnoreCase);
            if (resourceData.Success)
            {
                resultMarkerExpression.Type = MarkerExpressionType.Language;
                if (resourceData.Groups["element"].Success)
                    resultMarkerExpression.Name = resourceData.Groups["element"].Value.Replace(resourceCharacter ?? "", "");
                return resultMarkerExpression;
            }

            Match functionData = Regex.Match(markerExpression, functionTypePattern, RegexOptions.IgnoreCase);
            if (functionData.Success)
            {
                resultMarkerExpression.Type = MarkerExpressionType.Function;
                if (functionData.Groups["element"].Success)
                {
                    // Arguments are read only when a name is found; otherwise Name and
                    // FunctionArgs stay null, but the type is still Function.
                    string functionName = GetFunctionName(functionData.Groups["element"].Value);
                    if (!string.IsNullOrEmpty(functionName))
                    {
                        resultMarkerExpression.Name = functionName;
                        resultMarkerExpression.FunctionArgs = BuildFunctionArgs(functionData.Groups["element"].Value);
                    }
                }
                return resultMarkerExpression;
            }

            // The data name keeps table and field together, for example 'orders.total', with every
            // data character removed, and the DataMarker is built from that name.
            Match fieldTypeData = Regex.Match(markerExpression, dataTypePattern, RegexOptions.IgnoreCase);
            if (fieldTypeData.Success)
            {
                resultMarkerExpression.Type = MarkerExpressionType.Data;
                resultMarkerExpression.Name = fieldTypeData.Value.Replace(dataCharacter ?? "", "");
                resultMarkerExpression.DataMarker = new DataMarker(resultMarkerExpression.Name);
                return resultMarkerExpression;
            }

            return null;
        }

        /// <summary>
        /// Obtiene el nombre de la función
        /// </summary>
        /// <param name="functionExpression"></param>
        /// <returns></returns>
        private string GetFunctionName(string functionExpression)
        {
            string result = string.Empty;

            // Takes the text between an equals sign and the next opening parenthesis; with no such
            // pair the name is empty.
            Match m = Regex.Match(functionExpression, @"(?<=\=)(.*?)(?=\()", RegexOptions.IgnoreCase);
            if (m.Success)
            {
                result = m.Value;
            }

            return result;
        }

        /// <summary>
        /// Obtiene los argumentos de la función
        /// </summary>
        /// <param name="functionExpression"></param>
        /// <returns></returns>
        private List<string> BuildFunctionArgs(string functionExpression)
        {
            List<string> result = new List<string>();

            string functionName = GetFunctionName(functionExpression);

            // Takes the text inside the parentheses right after the function name, up to the first
            // ')'.
            Match args = Regex.Match(functionExpression, @"(?<=" + functionName + @"\()(.*?)(?=\))", RegexOptions.IgnoreCase);
            if (args.Success)
            {
                string listArgs = args.Value;

                // A single argument is kept as written, quotes included. With several arguments,
                // each quoted one is cut to the text between its first and last double quote; for
                // example, '"a;b";c' gives 'a;b' and 'c'.
                if (!listArgs.Contains(";"))
                    //Si solo exise un solo argumento entonces lo agrega directamente.
                    result.Add(listArgs);
                else
                {
                    //Separa por cada argumento
                    string[] arrArgs = SplitFunctionParams(args.Value, ';');
                    foreach (string arg in arrArgs)
                    {
                        int startIndex = arg.IndexOf("\"");
                        int endIndex = arg.LastIndexOf("\"");
                        if (startIndex > -1 && endIndex > startIndex)
                            result.Add(arg.Substring(startIndex + 1, endIndex - startIndex - 1));
                        else result.Add(arg);
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Separa la función por palabras separas por el delimitador omitiendo las marcas internas. Así el ";" en un
        /// valor no se evalua como separador.
        /// </summary>
        /// <param name="functionParams"></param>
        /// <param name="delimiter"></param>
        /// <returns></returns>
        private string[] SplitFunctionParams(string functionParams, char delimiter)
        {
            // Splits on the delimiter only outside double quotes. inQuote flips on each quote, and
            // a quote with quotes on both sides flips it back. The final character is appended
            // without these checks.
            List<string> listPieces = new List<string>();
            System.Text.StringBuilder current = new System.Text.StringBuilder("");
            var inQuote = false;

            for (var i = 0; i < functionParams.Length; i++)
            {
                if (i + 1 > functionParams.Length - 1)
                {
                    inQuote = !inQuote;
                    current.Append(functionParams[i]);
                }
                else if (functionParams[i] == '\"')
                {
                    inQuote = !inQuote;
                    if (i > 0)
                    {
                        if (functionParams[i + 1] == '\"' && functionParams[i - 1] == '\"')
                        {
                            inQuote = !inQuote;
                        }
                    }
                    current.Append(functionParams[i]);
                }
                else if (functionParams[i] == delimiter)
                {
                    if (!inQuote)
                    {
                        listPieces.Add(current.ToString());
                        current.Clear();
                    }
                    else current.Append(functionParams[i]);
                }
                else current.Append(functionParams[i]);
            }

            // The last piece is always added, so input with no delimiter gives one piece.
            listPieces.Add(current.ToString());

            return listPieces.ToArray();
        }


        /// <summary>
        /// Returns the value for the specified attribute.  Returns an 
        /// empty string if the attribute can't be found.
        /// </summary>
        private string GetValueAttribute(string attribute, string parameter)
        {
            // Example: for ' name="orders" x=1' the search text ' name=' is found, the rest starts
            // with a quote, and the text up to the next matching quote gives 'orders'. An unquoted
            // value ends at the next space or '>'. Newlines become spaces first, so an attribute
            // on its own line is still found. Any failure, such as an empty rest, returns an empty
            // string.
            string result = string.Empty;
            try
            {
                //Quit enter characters
                parameter = parameter.Replace(System.Environment.NewLine, " ");

                //Make it work with or without leading space
                attribute = " " + attribute.ToLower() + "=";

                //Position of the start of the attrubute in the tag
                int pos = parameter.IndexOf(attribute, StringComparison.OrdinalIgnoreCase);

                //if position found
                if (pos > -1)
                {
                    //Start parsing just past the attribute
                    result = parameter.Substring(pos + attribute.Length).Trim();

                    //if it's quoted, then just return the stuff in quotes
                    if (result.Substring(0, 1) == "'" | result.Substring(0, 1) == "\"")
                    {
                        result = result.Substring(0, result.IndexOf(result.Substring(0, 1), 1));
                        result = result.Substring(1);
                    }
                    else
                    {
                        //not quoted, so just find next space or carat
                        result += " ";
                        result = result.Substring(0, result.IndexOfAny(" >".ToCharArray(), 0));
                    }
                }

                return result.Trim();
            }
            catch
            {
                return string.Empty;
            }
        }

        private static DateTime PerfomOperation(DateTime value, MarkerExpressionOperation operation)
        {
            // Dates accept only + and -, with a one-letter unit: d/D days, M months, m minutes,
            // y/Y/a/A years, h/H hours, s/S seconds. For example, [+3d] adds three days and [-2M]
            // subtracts two months.
            string dataType = "fecha";
            const string allowedModifiers = "DdMmAaYyHhSs";
            int operationDirection = 1;
            DateTime newValue = value;

            if (operation.Operation == "*" || operation.Operation == "/")
                throw new HandledException(string.Format(Properties.Resources.DataExpression_InvalidOperationDataType, operation.Operation, dataType));
            // An empty modifier is rejected for dates.
            if (string.IsNullOrEmpty(operation.Modifier) || !allowedModifiers.Contains(operation.Modifier))
                throw new HandledException(string.Format(Properties.Resources.DataExpression_InvalidModifierDataType, operation.Modifier, dataType));

            if (operation.Operation == "-")
            {
                operationDirection = -1;
            }

            switch (operation.Modifier)
            {
                case "D":
                case "d":
                    newValue = newValue.AddDays(operationDirection * operation.Value);
                    break;
                case "M":
                    newValue = newValue.AddMonths(operationDirection * operation.Value);
                    break;
                case "Y":
                case "y":
                case "A":
                case "a":
                    newValue = newValue.AddYears(operationDirection * operation.Value);
                    break;
                case "H":
                case "h":
                    newValue = newValue.AddHours(operationDirection * operation.Value);
                    break;
                case "m":
                    newValue = newValue.AddMinutes(operationDirection * operation.Value);
                    break;
                case "S":
                case "s":
                    newValue = newValue.AddSeconds(operationDirection * operation.Value);
                    break;
            }

            return newValue;
        }

        private static decimal PerfomOperation(decimal value, MarkerExpressionOperation operation)
        {
            // Numbers take no modifier, and any modifier letter is rejected. '-' works by negating
            // the amount in the shared + case, while * and / use the amount as is. For example, 10
            // with [*3] then [-4] gives 30 and then 26.
            string dataType = "numero";
            const string allowedModifiers = "";
            decimal newValue = value;
            int operationDirection = 1;

            if (operation.Operation == "-")
            {
                operationDirection = -1;
            }


            if (!string.IsNullOrEmpty(operation.Modifier) && !allowedModifiers.Contains(operation.Modifier))
                throw new HandledException(string.Format(Properties.Resources.DataExpression_InvalidModifierDataType, operation.Modifier, dataType));

            // Division by zero is rejected with its own message before any arithmetic.
            if (operation.Operation == "/" && operation.Value == 0)
                throw new HandledException(Properties.Resources.DivisionByZeroNotAllowed);

            switch (operation.Operation)
            {
                case "+":
                case "-":
                    newValue += operationDirection * operation.Value;
                    break;
                case "*":
                    newValue *= operation.Value;
                    break;
                case "/":
                    newValue /= operation.Value;
                    break;
            }

            return newValue;
        }

        private List<MarkerExpressionOperation> GetOperations(string fieldValue)
        {
            // Each '[operator digits modifier]' group becomes one operation. The operator and
            // modifier groups can match empty text, so they are set to empty strings, not left
            // null. Digits beyond the int range make Convert.ToInt32 throw.
            Match m = Regex.Match(fieldValue, operationPattern, RegexOptions.IgnoreCase);
            List<MarkerExpressionOperation> result = new List<MarkerExpressionOperation>();
            while (m.Success)
            {
                MarkerExpressionOperation operation = new MarkerExpressionOperation();
                operation.OriginalOperation = m.Value;

                if (m.Groups["operator"].Success)
                {
                    operation.Operation = m.Groups["operator"].Value;
                }
                if (m.Groups["value"].Success)
                {
                    operation.Value = System.Convert.ToInt32(m.Groups["value"].Value);
                }
                if (m.Groups["modifier"].Success)
                {
                    operation.Modifier = m.Groups["modifier"].Value;
                }

                result.Add(operation);
                m = m.NextMatch();
            }

            return result;
        }

        /// <summary>
        /// Es una marca de tipo función
        /// </summary>
        /// <param name="content"></param>
        /// <returns></returns>
        private bool IsFunctionType(string content)
        {
            // Lets EvaluateMarkerExpression protect function arguments before the colon split.
            Match match = Regex.Match(content, functionTypePattern, RegexOptions.IgnoreCase);
            return match.Success;
        }

        /// <summary>
        /// Matches a &lt;foreach ...&gt; block: the tag group holds its attributes, and content
        /// holds the body up to the first closing &lt;/foreach&gt; (lazy). The surrounding \n
        /// characters are consumed.
        /// </summary>
        private string rowPattern = @"(?<iteration><foreach(?<tag>:>| (?:"".*?""|'.*?'|[^'"">]+)*)*>[\n]*(?<content>(.|\n)*?)[\n]*</foreach>[\n]*)";
        /// <summary>
        /// -1 means no iteration is running. EvaluateIterations increments it before each pass, and
        /// EvaluateContent resets it to -1 to stop the loop.
        /// </summary>
        private int indexIteration = -1;

        #region Pattens of process data parameter

        /// <summary>
        /// dataPattern and extraDataPattern split a marker at its first colon into the base and the
        /// extra part.
        /// </summary>
        private string dataPattern = @"([^:]+)";
        private string extraDataPattern = @"(?<=\:).*";
        /// <summary>
        /// One bracketed operation: non-word operator characters, then digits, then word characters
        /// as the modifier, as in [+3d].
        /// </summary>
        private string operationPattern = @"(\[(?<operator>[\W\s]{0,})(?<value>[\d]{1,})(?<modifier>[\w+\s]{0,})\])";
        private string culturePattern = @"(?<=\[)[\w\W\s]{0,}(?=\])";
        /// <summary>
        /// Applied to the extra text after the culture is removed; that text must be non-empty to
        /// be checked.
        /// </summary>
        private string formatPattern = @"^[\w\W\d ][\w\W\d\D)]{0,}[\w\d|\#|\-]{0,}$";

        #endregion

    }

    /// <summary>
    /// One bracketed operation parsed by GetOperations; OriginalOperation keeps the raw text so it
    /// can be removed from the base.
    /// </summary>
    public class MarkerExpressionOperation
    {
        public string Operation { get; set; }
        /// <summary>
        /// The amount as an int: date operations pass it to the Add methods, and number operations
        /// combine it with a decimal.
        /// </summary>
        public int Value { get; set; }
        public string Modifier { get; set; }
        public string OriginalOperation { get; set; }
    }

    /// <summary>
    /// Sent to handlers during a foreach pass: the block's name and the zero-based pass number.
    /// </summary>
    public class IterationData
    {
        public string Name { get; set; }
        public int ItemIndex { get; set; }
    }

    /// <summary>
    /// Filled by EvaluateContent for one marker. Handlers return Value or set CancelRequestReason:
    /// EndOfData ends the current iteration, and FieldNotFound leaves the marker in the text.
    /// </summary>
    public class RequestedMarkerExpressionValueArgs : EventArgs
    {
        public string Expression { get; set; }
        public string MarkerExpression { get; set; }

        /// <summary>
        /// Offset of the marker within Expression.
        /// </summary>
        public int Index { get; set; }

        public MarkerExpressionType Type { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// Set only for data markers.
        /// </summary>
        public DataMarker DataMarker { get; set; }

        public IterationData Iteration { get; set; }

        /// <summary>
        /// Set only for function markers whose name could be read.
        /// </summary>
        public List<string> FunctionArgs { get; set; }

        public object Value { get; set; }

        public CancelRequestType CancelRequestReason { get; set; }
    }


    /// <summary>
    /// Parsed parts of one marker, returned by EvaluateMarkerExpression, which returns null when no
    /// base or type is found.
    /// </summary>
    public class ResultMarkerExpression
    {
        public MarkerExpressionType Type { get; set; }

        public string Name { get; set; }

        public DataMarker DataMarker { get; set; }

        public List<string> FunctionArgs;

        /// <summary>
        /// Text from the bracket in the extra part; it is null when there is none and never empty,
        /// because '[]' is rejected.
        /// </summary>
        public string Culture { get; set; }

        public string Format { get; set; }

        public List<MarkerExpressionOperation> Operations { get; set; }
    }
}
