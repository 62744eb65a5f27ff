using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Reflection;
using System.Text;
using Microsoft.CSharp;
using Microsoft.VisualBasic;

namespace Welvitia.Core.Tools
{
    /// <summary>
    /// Compiles VB or C# source through CodeDOM. An instance keeps only the assembly from its
    /// latest successful PrecompileSource, and the Invoke methods run against that.
    /// </summary>
    public class Compiler
    {
        Assembly assemblyCurrent = null;


        #region Funciones Estaticas

        /// <summary>
        /// Genera un ejecutable desde un contenido de CODIGO VB.NET
        /// </summary>
        /// <param name="source"></param>
        /// <param name="outputFile"></param>
        /// <returns></returns>
        public static CompilerResults GenerateExecutableVB(string source, string outputFile)
        {
            return GenerateExecutable(new VBCodeProvider(), source, outputFile);
        }

        /// <summary>
        /// Genera un ejecutable desde un contenido de CODIGO C#
        /// </summary>
        /// <param name="source"></param>
        /// <param name="outputFile"></param>
        /// <returns></returns>
        public static CompilerResults GenerateExecutableCSharp(string source, string outputFile)
        {
            return GenerateExecutable(new CSharpCodeProvider(), source, outputFile);
        }

        /// <summary>
        /// Genera un ejecutable desde un contenido de CODIGO
        /// </summary>
        /// <param name="codeProvider"></param>
        /// <param name="source"></param>
        /// <param name="outputFile"></param>
        /// <returns></returns>
        public static CompilerResults GenerateExecutable(CodeDomProvider codeProvider, string source, string outputFile)
        {

            // Writes an executable assembly to outputFile instead of loading it, so the source
            // needs an entry point.
            CompilerParameters compilerParameters = new CompilerParameters();
            compilerParameters.GenerateExecutable = true;
            compilerParameters.OutputAssembly = outputFile;

            return codeProvider.CompileAssemblyFromSource(compilerParameters, source);
        }

        /// <summary>
        /// Convierte el resultado de la compilación en un string legible.
        /// </summary>
        /// <param name="results"></param>
        /// <returns></returns>
        public static string CompilerResultsToString(CompilerResults results)
        {
            StringBuilder error = new StringBuilder();
            // Errors also holds warnings, so they are listed here too. The result is empty when
            // the collection is empty.
            foreach (CompilerError err in results.Errors)
            {
                error.Append(string.Format("Line number {0}", err.Line));
                error.Append(string.Format(", Error Number: {0}", err.ErrorNumber));
                error.Append(string.Format(", Error: {0};", err.ErrorText));
                error.Append(Environment.NewLine + Environment.NewLine);
            }
            return error.ToString();
        }

        #endregion


        #region Funciones Dinamicas


        /// <summary>
        /// Precompila una funcion en código VB.NET
        /// </summary>
        /// <param name="functionCode"></param>
        /// <param name="parameters"></param>
        /// <returns></returns>
        public CompilerResults PrecompileFunctionVB(string functionCode, params string[] parameters) => PrecompileFunctionVB(null, functionCode, parameters);

        /// <summary>
        /// Precompila una funcion en código VB.NET
        /// </summary>
        /// <param name="importsList"></param>
        /// <param name="functionCode"></param>
        /// <param name="parameters"></param>
        /// <returns></returns>
        public CompilerResults PrecompileFunctionVB(List<string> importsList, string functionCode, params string[] parameters)
        {
            // Wraps the snippet as the shared Main of class AssemblyNet, where InvokeFunction
            // looks for it. Each parameter is a full declaration such as "x As Integer"; blank
            // ones are skipped.
            var sbfunctionCode = new StringBuilder();
            if (importsList != null)
            {
                foreach (var import in importsList)
                    sbfunctionCode.AppendLine("Imports " + import);
            }

            var sbParams = new StringBuilder();
            if (parameters != null)
            {
                foreach (var param in parameters)
                {
                    if (!string.IsNullOrWhiteSpace(param))
                    {
                        if (sbParams.Length > 0) sbParams.Append(", ");

                        sbParams.Append(param);
                    }
                }
            }

            sbfunctionCode.AppendLine("Public Class AssemblyNet");
            sbfunctionCode.AppendLine("   Public Shared Function Main(" + sbParams.ToString() + ") as Object");

            // Any "return", even inside a longer word, makes the snippet the whole body. Otherwise
            // it is treated as an expression, so "a + b" becomes "return a + b".
            if (functionCode.IndexOf("return", StringComparison.OrdinalIgnoreCase) > -1)
                sbfunctionCode.AppendLine(functionCode);
            else
                sbfunctionCode.AppendLine("      return " + functionCode);

            sbfunctionCode.AppendLine("   End Function");
            sbfunctionCode.AppendLine("End Class");

            return PrecompileSourceVB(sbfunctionCode.ToString());
        }

        /// <summary>
        /// Precompila una funcion en código C#
        /// </summary>
        /// <param name="functionCode"></param>
        /// <param name="parameters"></param>
        /// <returns></returns>
        public CompilerResults PrecompileFunctionCSharp(string functionCode, params string[] parameters) => PrecompileFunctionCSharp(null, functionCode, parameters);

        /// <summary>
        /// Precompila una funcion en código C#
        /// </summary>
        /// <param name="importsList"></param>
        /// <param name="functionCode"></param>
        /// <param name="parameters"></param>
        /// <returns></returns>
        public CompilerResults PrecompileFunctionCSharp(List<string> importsList, string functionCode, params string[] parameters)
        {
            // Example: "x * 2" with parameter "int x" gives public static object Main(int x) {
            // return x * 2; }.
            StringBuilder sbfunctionCode = new StringBuilder();
            if (importsList != null)
            {
                foreach (var import in importsList)
                    sbfunctionCode.AppendLine("using " + import + ";");
            }

            var sbParams = new StringBuilder();
            if (parameters != null)
            {
                foreach (var param in parameters)
                {
                    if (!string.IsNullOrWhiteSpace(param))
                    {
                        if (sbParams.Length > 0) sbParams.Append(", ");

                        sbParams.Append(param);
                    }
                }
            }

            sbfunctionCode.AppendLine("public class AssemblyNet");
            sbfunctionCode.AppendLine("{");
            sbfunctionCode.AppendLine("   public static object Main(" + sbParams.ToString() + ")");
            sbfunctionCode.AppendLine("   {");

            // Here only "return" followed by a space makes the snippet the whole body.
            if (functionCode.IndexOf("return ", StringComparison.OrdinalIgnoreCase) > -1)
                sbfunctionCode.AppendLine(functionCode);
            else
                sbfunctionCode.AppendLine("      return " + functionCode + ";");

            sbfunctionCode.AppendLine("   }");
            sbfunctionCode.AppendLine("}");

            return PrecompileSourceCSharp(sbfunctionCode.ToString());

        }

        #endregion


        #region Funciones Genericas

        /// <summary>
        /// Precompila un codigo en VB.NET
        /// </summary>
        /// <param name="source"></param>
        /// <returns></returns>
        public CompilerResults PrecompileSourceVB(string source)
        {
            return PrecompileSource(new VBCodeProvider(), source);
        }

        /// <summary>
        /// Precompila un codigo en CSharp
        /// </summary>
        /// <param name="source"></param>
        /// <returns></returns>
        public CompilerResults PrecompileSourceCSharp(string source)
        {
            return PrecompileSource(new CSharpCodeProvider(), source);
        }

        /// <summary>
        /// Precompila un codigo fuente generico
        /// </summary>
        /// <param name="codeProvider"></param>
        /// <param name="source"></param>
        /// <returns></returns>
        public CompilerResults PrecompileSource(CodeDomProvider codeProvider, string source)
        {
            CompilerParameters compilerParameters = new CompilerParameters();
            // The assembly is loaded in memory and no file is kept as output.
            compilerParameters.GenerateInMemory = true;

            // Cleared first so a failed compile leaves nothing to invoke. Errors counts warnings
            // too, so a warning alone also leaves it null.
            assemblyCurrent = null;
            var retorno = codeProvider.CompileAssemblyFromSource(compilerParameters, source);
            if (retorno.Errors.Count == 0) assemblyCurrent = retorno.CompiledAssembly;
            return retorno;
        }

        /// <summary>
        /// Ejecuta la función precompilada
        /// </summary>
        /// <param name="parameters"></param>
        /// <returns></returns>
        public object InvokeFunction(params object[] parameters)
        {
            // The arguments must match Main's declared parameters in count and type, or reflection
            // throws.
            return InvokeSource("AssemblyNet", "Main", parameters);
        }


        /// <summary>
        /// Ejecuta invocar un assembly desde su nombre, metodo y parametros(en caso de tenerlos)
        /// </summary>
        /// <param name="assemblyName"></param>
        /// <param name="methodName"></param>
        /// <param name="parameters"></param>
        /// <returns></returns>
        public object InvokeSource(string assemblyName, string methodName, params object[] parameters)
        {
            // Returns null when nothing is compiled or assemblyName is blank. assemblyName is
            // looked up as a type name, and only static methods work because Invoke gets no
            // target.
            if (assemblyCurrent == null | string.IsNullOrWhiteSpace(assemblyName)) return null;

            Type type = assemblyCurrent.GetType(assemblyName);
            return type.GetMethod(methodName).Invoke(null, parameters);
        }




        #endregion



    }
}
