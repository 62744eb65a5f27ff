/*
 * Creates a new AccountSchemaLine and passes it, with the source object and public plus non-public
 * instance binding flags, to Reflection.SetPropertiesValues, then returns it.
 */
using Welvitia.Core.Models;

namespace Welvitia.Core
{
    public static class AccountSchemaLineInternalExtension
    {

        public static AccountSchemaLine ToAccountSchemaLine(this AccountSchemaLineInternal value)
        {
            var accountSchemaLine = new AccountSchemaLine();
            Reflection.SetPropertiesValues(value, accountSchemaLine, null, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic);
            return accountSchemaLine;
        }
	}
	
}
