/*
 * One company entry, as held in LoginUserResponse.Companies: company id, name and server,
 * connection and group ids, group name, and user ids. Members mix public fields and properties,
 * and their Order values fix the serialized sequence from 1 to 8.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;


namespace Welvitia.Core.Access
{
    [Serializable]
	[DataContract]
    public class LoginCompany
    {
		
        [DataMember(Order = 1)]
        public Int16 CompanyId;

        [DataMember(Order = 2)]
        public string CompanyName { get; set; }

		[DataMember(Order = 3)]
        public string CompanyServer { get; set; }

        [DataMember(Order = 4)]
        public Int16 ConnectionId;

        [DataMember(Order = 5)]
        public Int16 GroupId;
		
		[DataMember(Order = 6)]
        public string GroupName { get; set; }
		
		[DataMember(Order = 7)]
        public Int16 GroupUserId;

		[DataMember(Order = 8)]
        public Int16 UserId;
	}

}
