using System;
using System.Text;
using System.Security.Principal;
using Welvitia.Core.Exceptions;
using System.Diagnostics;

namespace Welvitia.Core.Access
{
	public class Tools
    {
		
        public static string HashPassword(string sPassword)
        {
            byte[] data = null;
            System.Text.UnicodeEncoding ByteConverter = new System.Text.UnicodeEncoding();
            System.Security.Cryptography.SHA1CryptoServiceProvider provider = new System.Security.Cryptography.SHA1CryptoServiceProvider();
            data = provider.ComputeHash(ByteConverter.GetBytes(sPassword));
            return System.Convert.ToBase64String(data);
        }

        public static string GetGUID()
        {
            return string.Format("{0}:{1}", GetTerminalID(), GetSessionID()).Trim();
        }

        public static string GetTerminalID()
        {
            try
            {
                string terminalID = WindowsRegister.ReadWelvitiaValue("IdTerminal");

                if (string.IsNullOrWhiteSpace(terminalID))
                    throw new HandledException(Core.Properties.Resources.Exception_TerminalIDNotValid);

                return terminalID;
            }
            catch
            {
                throw new HandledException(Core.Properties.Resources.Exception_TerminalIDNotValid);
            }
        }

        public static string GetSessionID()
        {
            try
            {
                int sessionID = Process.GetCurrentProcess().SessionId;
                return sessionID.ToString();
            }
            catch
            {
                return null;
            }
        }

        public static bool IsUserWindowsAdministrator()
        {
            try
            {
                WindowsIdentity identity = WindowsIdentity.GetCurrent();
                WindowsPrincipal principal = new WindowsPrincipal(identity);
                return principal.IsInRole(WindowsBuiltInRole.Administrator);
            }
            catch
            {
                return false;
            }
        }

        public static string CreateNewPassword(int lenght)
        {
            // Función para generar password nuevo.
            // Se le envía la longitud que queremos tenga el password.

            // Caracteres que queremos emplear para generar el password
            string charsBank = "AaBbCcDdEeFfGgHhIiJjKkLlMmNnOoPpQqRrSsTtUuVvWwXxYyZz0123456789";

            // String donde se cumple el password generado
            string password = string.Empty;

            // Generador criptográfico de números aleatorios
            using (System.Security.Cryptography.RNGCryptoServiceProvider randomGenerator = new System.Security.Cryptography.RNGCryptoServiceProvider())
            {
                byte[] buffer = new byte[4];

                // Bucle que genera cada caracter y lo añade al password
                for (int i = 0; i < lenght; i++)
                {
                    // Generamos un número aleatorio que nos indica la posición del caracter a tomar.
                    randomGenerator.GetBytes(buffer);
                    int index = (int)(BitConverter.ToUInt32(buffer, 0) % (uint)charsBank.Length);
                    password += charsBank.Substring(index, 1);
                }
            }

            // Retorno de la función: password generado
            return password;
        }
    }
}
