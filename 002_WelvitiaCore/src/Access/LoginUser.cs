/*
 * Data contract with the account and password for a login, plus the terminal type and version,
 * serialized in that order as properties.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;


namespace Welvitia.Core.Access
{
    [Serializable]
	[DataContract]
    public class LoginUser
    {

        [DataMember(Order = 1)]
        public string Account { get; set; }
		
		[DataMember(Order = 2)]
        public string Password { get; set; }

        [DataMember(Order = 3)]
        public TerminalType TerminalType { get; set; }
		
		[DataMember(Order = 4)]
        public string TerminalVersion { get; set; }
				
    }
}
