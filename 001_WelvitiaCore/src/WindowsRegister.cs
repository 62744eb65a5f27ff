using System;
using Microsoft.Win32;

namespace Welvitia.Core
{
    public class WindowsRegister
    {
        /// <summary>
        /// Retorna el subkey del registry del umbrella de Welvitia para sistemas Windows 32 y 64
        /// </summary>
        /// <returns>[32] Software\Welvitia - [64] Software\Wow6432Node\Welvitia</returns>
        public static string RegistryKeyWelvitia()
        {
            return System.Environment.Is64BitOperatingSystem ? @"Software\Wow6432Node\Welvitia" : @"Software\Welvitia";
        }

        /// <summary>
        /// Consulta una propiedad del registry del umbrella de Welvitia
        /// </summary>
        /// <param name="name">Propiedad del registry a consultar</param>
        /// <returns>Valor de la propiedad</returns>
        public static string ReadWelvitiaValue(string name)
        {
            return Convert.ValueToString(ReadWelvitiaValue(name, string.Empty));
        }

        /// <summary>
        /// Consulta una propiedad del registry del umbrella de Welvitia
        /// </summary>
        /// <param name="name">Propiedad del registry a consultar</param>
        /// <param name="defaultValue">Valor por defecto si no existe la propiedad</param>
        /// <returns>Valor de la propiedad o valor por defecto si no existe</returns>
        public static string ReadWelvitiaValue(string name, string defaultValue = "")
        {
            return ReadWelvitiaValue(Registry.LocalMachine, name, defaultValue);
        }

        /// <summary>
        /// Guarda una propiedad en el registry del umbrella de Welvitia (RegistryKeyWelvitia)
        /// </summary>
        /// <param name="name">Nombre de la propiedad a guardar</param>
        /// <param name="value">Valor que tendrá la propiedad en el registry</param>
        public static void SaveWelvitiaValue(string name, string value)
        {
            try
            {
                Save(RegistryKeyWelvitia(), name, value);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Consulta una propiedad del registry del umbrella de Welvitia
        /// </summary>
        /// <param name="registryKey">RegistryKey a quien debe consultar el valor de la propiedad</param>
        /// <param name="name">Propiedad del registry a consultar</param>
        /// <param name="defaultValue">Valor por defecto si no existe la propiedad</param>
        /// <returns>Valor de la propiedad o valor por defecto si no existe</returns>
        public static string ReadWelvitiaValue(RegistryKey registryKey, string name, string defaultValue = "")
        {
            try
            {
                if (!ExistsSubKey(registryKey, RegistryKeyWelvitia()))
                    CreateSubKey(registryKey, RegistryKeyWelvitia());

                return Convert.ValueToString(Read(registryKey, RegistryKeyWelvitia(), name, defaultValue));
            }
            catch
            {
                return defaultValue;
            }
        }

        /// <summary>
        /// Guarda una propiedad en el registry del umbrella de Welvitia (RegistryKeyWelvitia)
        /// </summary>
        /// <param name="registryKey">RegistryKey a quien debe guardar el valor de la propiedad</param>
        /// <param name="name">Nombre de la propiedad a guardar</param>
        /// <param name="value">Valor que tendrá la propiedad en el registry</param>
        public static void SaveWelvitiaValue(RegistryKey registryKey, string name, string value)
        {
            try
            {
                Save(registryKey, RegistryKeyWelvitia(), name, value);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Elimina una propiedad del registry del umbrella de Welvitia (RegistryKeyWelvitia)
        /// </summary>
        /// <param name="name">Propiedad del registry a eliminar</param>
        private static void CleanWelvitiaValue(string name)
        {
            Clean(RegistryKeyWelvitia(), name);
        }

        /// <summary>
        /// Consulta la versión del producto del Sistema Operativo
        /// </summary>
        public static string GetTypeProductOS()
        {
            try
            {
                return ReadString(@"System\CurrentControlSet\Control\ProductOptions", "ProductType", "");
            }
            catch { return null; }
        }

        /// <summary>
        /// Consulta la última versión de .Net Framework instalada en el equipo (Full)
        /// </summary>
        /// <returns>String con la versión</returns>
        public static string GetLastestVersionFramework()
        {
            try
            {
                return ReadString(@"Software\Microsoft\Net Framework Setup\NDP\v4\Full", "Version", "");
            }
            catch { return null; }
        }

        /// <summary>
        /// Consulta el número de la última versión de .Net Framework instalada en el equipo (Full)
        /// </summary>
        /// <returns>String con el número de la versión</returns>
        public static string GetLastestReleaseFramework()
        {
            try
            {
                return ReadString(@"Software\Microsoft\Net Framework Setup\NDP\v4\Full", "Release", "");
            }
            catch { return null; }
        }

        /// <summary>
        /// Retorna el subkey del registry para sistemas Windows 32 y 64
        /// </summary>
        /// <returns>[32] Software - [64] Software\Wow6432Node</returns>
        public static string RegistryKey()
        {
            return System.Environment.Is64BitOperatingSystem ? @"Software\Wow6432Node" : @"Software";
        }

        /// <summary>
        /// Consulta una propiedad del registry
        /// </summary>
        /// <param name="subkey">Subkey del registry a consultar, ejemplo: <br />Software\Welvitia</param>
        /// <param name="name">Valor de la propiedad a consultar</param>
        /// <param name="defaultValue">Valor por defecto si no se encuentra el valor proporcionado a consultar</param>
        /// <returns>Valor de la propiedad del registry como un String</returns>
        public static string ReadString(string subkey, string name, string defaultValue = "")
        {
            return Convert.ValueToString(Read(subkey, name, defaultValue));
        } // ReadString

        /// <summary>
        /// Consulta una propiedad del registry
        /// </summary>
        /// <param name="subkey">Subkey del registry a consultar, ejemplo: <br />Software\Welvitia</param>
        /// <param name="name">Valor de la propiedad a consultar</param>
        /// <param name="defaultValue">Valor por defecto si no se encuentra el valor proporcionado a consultar</param>
        /// <returns>Valor de la propiedad del registry como un Object</returns>
        public static object Read(string subkey, string name, string defaultValue = null)
        {
            return Read(Registry.LocalMachine, subkey, name, defaultValue);
        } // Read

        /// <summary>
        /// Consulta una propiedad del registry
        /// </summary>
        /// <param name="registryKey">RegistryKey a quien debe consultar el valor de la propiedad</param>
        /// <param name="subkey">Subkey del registry a consultar, ejemplo: <br />Software\Welvitia</param>
        /// <param name="name">Valor de la propiedad a consultar</param>
        /// <param name="defaultValue">Valor por defecto si no se encuentra el valor proporcionado a consultar</param>
        /// <returns>Valor de la propiedad del registry como un Object</returns>
        public static object Read(RegistryKey registryKey, string subkey, string name, string defaultValue = null)
        {
            object value;

            try
            {
                RegistryKey key = registryKey.OpenSubKey(subkey, false);
                value = key.GetValue(name, defaultValue);
                key.Close();
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return value;

        } // Read

        /// <summary>
        /// Guarda una propiedad en el registry
        /// </summary>
        /// <param name="subkey">Subkey del registry a donde será guardada la propiedad, ejemplo: <br />Software\Welvitia</param>
        /// <param name="name">Nombre de la propiedad a guardar</param>
        /// <param name="value">Valor que tendrá la propiedad en el registry</param>
        public static void Save(string subkey, string name, object value)
        {
            Save(Registry.LocalMachine, subkey, name, value);
        } // Save

        /// <summary>
        /// Guarda una propiedad en el registry
        /// </summary>
        /// <param name="registryKey">RegistryKey a quien debe guardar el valor de la propiedad</param>
        /// <param name="subkey">Subkey del registry a donde será guardada la propiedad, ejemplo: <br />Software\Welvitia</param>
        /// <param name="name">Nombre de la propiedad a guardar</param>
        /// <param name="value">Valor que tendrá la propiedad en el registry</param>
        public static void Save(RegistryKey registryKey, string subkey, string name, object value)
        {
            try
            {
                RegistryKey key = registryKey.CreateSubKey(subkey);
                key.SetValue(name, value);
                key.Close();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        } // Save

        /// <summary>
        /// Guarda una propiedad en el registry como DWordValue
        /// </summary>
        /// <param name="subkey">Subkey del registry a donde será guardada la propiedad, ejemplo: <br />Software\Welvitia</param>
        /// <param name="name">Nombre de la propiedad a guardar</param>
        /// <param name="value">Valor que tendrá la propiedad en el registry</param>
        private static void SaveDWord(string subkey, string name, string value)
        {
            SaveDWord(Registry.LocalMachine, subkey, name, value);
        }

        /// <summary>
        /// Guarda una propiedad en el registry como DWordValue
        /// </summary>
        /// <param name="registryKey">RegistryKey a quien debe guardar el valor de la propiedad</param>
        /// <param name="subkey">Subkey del registry a donde será guardada la propiedad, ejemplo: <br />Software\Welvitia</param>
        /// <param name="name">Nombre de la propiedad a guardar</param>
        /// <param name="value">Valor que tendrá la propiedad en el registry</param>
        private static void SaveDWord(RegistryKey registryKey, string subkey, string name, string value)
        {
            try
            {
                RegistryKey key = registryKey.OpenSubKey(subkey, true);
                key.SetValue(name, value, RegistryValueKind.DWord);
                key.Close();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        } // SaveDWord

        /// <summary>
        /// Elimina una propiedad del registry
        /// </summary>
        /// <param name="subkey">Subkey del registry de donde será eliminada la propiedad, ejemplo: <br />Software\Welvitia</param>
        /// <param name="name">Nombre de la propiedad a eliminar</param>
        private static void Clean(string subkey, string name)
        {
            Clean(Registry.LocalMachine, subkey, name);
        }

        /// <summary>
        /// Elimina una propiedad del registry
        /// </summary>
        /// <param name="registryKey">RegistryKey de quien debera eliminar el valor de la propiedad</param>
        /// <param name="subkey">Subkey del registry de donde será eliminada la propiedad, ejemplo: <br />Software\Welvitia</param>
        /// <param name="name">Nombre de la propiedad a eliminar</param>
        private static void Clean(RegistryKey registryKey, string subkey, string name)
        {
            try
            {
                RegistryKey key = registryKey.OpenSubKey(subkey, true);
                key.DeleteValue(name);
                key.Close();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Crea un Subkey
        /// </summary>
        /// <param name="subkey">Subkey a crear, ejemplo: <br />Software\Welvitia</param>
        public static void CreateSubKey(string subkey)
        {
            CreateSubKey(Registry.LocalMachine, subkey);
        }

        /// <summary>
        /// Crea un Subkey
        /// </summary>
        /// <param name="registryKey">RegitryKey a quien se le debe crear el subkey</param>
        /// <param name="subkey">Subkey a crear, ejemplo: <br />Software\Welvitia</param>
        public static void CreateSubKey(RegistryKey registryKey, string subkey)
        {
            registryKey.CreateSubKey(subkey);
        }

        /// <summary>
        /// Consulta si existe un SubKey
        /// </summary>
        /// <param name="subkey">Subkey del registry a consultar, ejemplo: <br />Software\Welvitia</param>
        /// <returns>Boolean que determina si el subkey existe o no</returns>
        public static bool ExistsSubKey(string subkey)
        {
            return ExistsSubKey(Registry.LocalMachine, subkey);
        }

        /// <summary>
        /// Consulta si existe un SubKey
        /// </summary>
        /// <param name="registryKey">RegistryKey a quien debemos consultar el subkey</param>
        /// <param name="subkey">Subkey del registry a consultar, ejemplo: <br />Software\Welvitia</param>
        /// <returns>Boolean que determina si el subkey existe o no</returns>
        public static bool ExistsSubKey(RegistryKey registryKey, string subkey)
        {
            using (RegistryKey key = registryKey.OpenSubKey(subkey, false))
                return key != null;
        }
    }
}
