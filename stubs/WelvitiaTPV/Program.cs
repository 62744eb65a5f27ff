// Stand-in for the point-of-sale program WelvitiaTPV.exe, which cannot be had here.
// Its file version is the installed TPV version that UpdateTPV reads. Run as its installer would be:
//   WelvitiaTPV.exe /install <SqlDatabase> <ApiUri> <ApiKey>
//       writes the TPV's registry settings (HKLM Software[\Wow6432Node]\Welvitia\TPV 5).
//   WelvitiaTPV.exe /setup <SqlServer> <SqlUser> <SqlPassword>
//       what SetupTPV's Install does: saves the SQL connection and attaches Data\<SqlDatabase>.MDF.
// Started without arguments (as UpdateTPV does after an update) it only says which version it is.
using System;
using System.Data.SqlClient;
using System.IO;
using Microsoft.Win32;
using UpdateTPV;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length == 4 && args[0] == "/install")
        {
            using (var key = Registry.LocalMachine.CreateSubKey(Helper.GetRegistryWelvitiaTpvKey()))
            {
                key.SetValue(HelperSql.KEY_DATABASE, args[1]);
                key.SetValue(HelperWebApi.KEY_URI, args[2]);
                key.SetValue(HelperWebApi.KEY_TOKEN, args[3]);
            }
            return 0;
        }
        if (args.Length == 4 && args[0] == "/setup")
        {
            HelperSql.SetRegistryParameters(args[1], args[2], args[3]);
            var database = Helper.GetRegistryWelvitiaTpvKeyValue(HelperSql.KEY_DATABASE).ToString();
            var data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data");
            try
            {
                using (var conn = new SqlConnection(HelperSql.ConnectionString()))
                using (var cmd = new SqlCommand("EXEC sp_attach_db @dbname = @dbname, @filename1 = @filename1, @filename2 = @filename2", conn))
                {
                    cmd.Parameters.AddWithValue("@dbname", database);
                    cmd.Parameters.AddWithValue("@filename1", Path.Combine(data, database + ".MDF"));
                    cmd.Parameters.AddWithValue("@filename2", Path.Combine(data, database + "_Log.LDF"));
                    conn.Open();
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message); // already attached
            }
            return 0;
        }
        Console.WriteLine($"WelvitiaTPV {System.Diagnostics.FileVersionInfo.GetVersionInfo(typeof(Program).Assembly.Location).FileVersion}");
        return 0;
    }
}
