/*
 * One entry of LoginConnectionResponse.PlugIns: a name, a path and a timestamp, serialized in that
 * order.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using System.IO;

namespace Welvitia.Core.Access
{
    [Serializable]
	[DataContract]
    public class LoginPlugIn
    {
		[DataMember(Order = 1)]
        public string Name;

		[DataMember(Order = 2)]
        public string Path;

        [DataMember(Order = 3)]
        public DateTime Time;
    }
}
