/*
 * Tests three tools: Crypto's string encryption round trip, the CRC8 checksum, and Compiler, which
 * compiles C# snippets at run time, invokes them and can write an executable. The Compiler test
 * reuses one instance, so each PrecompileFunctionCSharp call replaces what the next Invoke call
 * runs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Xunit;

namespace Welvitia.Core.Tools.Tests
{
    public class CryptoTests
    {
        [Fact]
        public void CryptoEncryptsWithTripleDesOfMd5Key()
        {
            var crypto = new Crypto();
            // 3DES-ECB/PKCS7 keyed with MD5("clave"), as `openssl enc -des-ede -K <md5>` gives.
            Assert.Equal("vD62k+VJOC/PLr9uGeWzIA==", crypto.Encrypt("clave", "Hola, señor"));
            Assert.Equal("Hola, señor", crypto.Decrypt("clave", "vD62k+VJOC/PLr9uGeWzIA=="));
            // Text that is not Base64 fails as a FormatException before any decryption.
            Assert.Throws<FormatException>(() => crypto.Decrypt("clave", "no es base64!"));
        }

        [Fact]
        public void Crc8UsesPolynomial07OverUtf8()
        {
            // CRC-8 (poly 0x07, init 0) check value of "123456789".
            Assert.Equal(0xF4, CRC8.Calculate("123456789"));
            Assert.Equal(237, CRC8.Calculate("Año"));
            // An empty string leaves the initial value 0.
            Assert.Equal(0, CRC8.Calculate(""));
        }

        [Fact]
        public void CompilerRunsCSharpFunctions()
        {
            var compiler = new Compiler();
            // The blank declaration adds no parameter; the call passes two arguments. 4 * 2 +
            // "abc".Length = 11.
            Assert.Empty(compiler.PrecompileFunctionCSharp("x * 2 + y.Length", "int x", " ", "string y").Errors);
            Assert.Equal(11, compiler.InvokeFunction(4, "abc"));
            // A snippet with "return " is the whole body; imports become usings.
            compiler.PrecompileFunctionCSharp("if (x > 0) return \"pos\"; return \"neg\";", "int x");
            Assert.Equal("neg", compiler.InvokeFunction(-1));
            compiler.PrecompileFunctionCSharp(new List<string> { "System.Text" }, "new StringBuilder(\"ab\").Append(3).ToString()");
            // The compiled code is reached by class and method name.
            Assert.Equal("ab3", compiler.InvokeSource("AssemblyNet", "Main"));

            // A failed compile leaves nothing to invoke.
            var failed = compiler.PrecompileFunctionCSharp("x +", "int x");
            Assert.NotEmpty(failed.Errors);
            Assert.StartsWith("Line number ", Compiler.CompilerResultsToString(failed));
            // The failed compile replaced the earlier function, so invoking gives null.
            Assert.Null(compiler.InvokeFunction(1));

            string exe = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".exe");
            try
            {
                // The executable is written to the given path, and the finally block deletes it.
                Assert.Empty(Compiler.GenerateExecutableCSharp("class P { static void Main() { } }", exe).Errors);
                Assert.True(File.Exists(exe));
            }
            finally { File.Delete(exe); }
        }
    }
}
