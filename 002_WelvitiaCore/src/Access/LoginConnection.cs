/*
 * Data contract bundling the client machine details from LoginTerminal, the terminal type and a
 * super-administrator flag, serialized in that order.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using System.ComponentModel.DataAnnotations;

namespace Welvitia.Core.Access
{
    [Serializable]
	[DataContract]
    public class LoginConnection
    {
		
        [DataMember(Order = 1)]
        public LoginTerminal InfoTerminal;

        [DataMember(Order = 2)]
        public TerminalType TerminalType { get; set; }

        [DataMember(Order = 3)]
        public bool UserSuperAdmin;

    }
}
