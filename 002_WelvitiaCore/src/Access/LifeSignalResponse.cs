/*
 * Data contract reply holding a single flag: whether the terminal's version must be updated.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Welvitia.Core.Access
{
    [Serializable]	
	[DataContract]
    public class LifeSignalResponse
    {
		[DataMember(Order=1)]
		public bool UpdateTerminalVersion;

    }
}
