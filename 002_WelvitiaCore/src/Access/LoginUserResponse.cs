/*
 * Data contract returned for a login: error text, password security type, server id, flags asking
 * for a new password or a terminal update, and the LoginCompany list. Built with new, both flags
 * start false and the list starts empty.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using System.ComponentModel.DataAnnotations;

namespace Welvitia.Core.Access
{
    [Serializable]
	[DataContract]
    public class LoginUserResponse
    {
		[DataMember(Order = 1)]
        public string ErrorString;

		[DataMember(Order = 2)]
        public PasswordSecurityType PasswordSecurity;

		[DataMember(Order = 3)]
        public bool RequestUserNewPassword = false;

		[DataMember(Order = 4)]
        public string ServerId;

        [DataMember(Order = 5)]
        public bool UpdateTerminalVersion = false;

		[DataMember(Order = 6)]
        public List<LoginCompany> Companies = new List<LoginCompany>();
	}
}
