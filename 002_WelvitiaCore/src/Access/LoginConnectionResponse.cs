/*
 * Data contract with the result of a connection: access claim, company country and culture,
 * licence modules for the company and user, including exceeded and locked sets, an error string,
 * the token, the user's account, language and name, plug-ins and a port number.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Security.Authentication;
using System.Xml.Serialization;

namespace Welvitia.Core.Access
{
    [Serializable]
	[DataContract]
    public class LoginConnectionResponse
	{	
		[DataMember(Order = 1)]
        public string ClaimAccess;

		[DataMember(Order = 2)]
        public string CompanyCodeCountry;

		[DataMember(Order = 3)]
        public string CompanyCulture;

		[DataMember(Order = 4)]
        public LicencyModules CompanyModules;

		[DataMember(Order = 5)]
        public string ErrorString;

		[DataMember(Order = 6)]
        public string Token;

		[DataMember(Order = 7)]
        public string UserAccount;

		[DataMember(Order = 8)]
        public string UserLanguage;

		[DataMember(Order = 9)]
        public LicencyModules UserModules;

		[DataMember(Order = 10)]
        public LicencyModules UserModulesExceed;

		[DataMember(Order = 11)]
        public LicencyModules UserModulesLock;

		[DataMember(Order = 12)]
        public string UserName;

		/// <summary>
		/// Starts as an empty list when the object is built with new, so adding plug-ins needs no
		/// null check first.
		/// </summary>
		[DataMember(Order = 13)]
        public List<LoginPlugIn> PlugIns = new List<LoginPlugIn>();

        [DataMember(Order = 14)]
        public int PortURL;

		
	}
}
