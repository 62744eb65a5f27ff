/*
 * Data contract describing the client machine, as carried in LoginConnection.InfoTerminal: user,
 * name, operating system details, processor, memory, firmware, screen resolution and scale,
 * culture, machine GUID and terminal version. Order values fix the serialized sequence from 1 to
 * 14.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using System.ComponentModel.DataAnnotations;

namespace Welvitia.Core.Access
{
    [Serializable]
	[DataContract]
    public class LoginTerminal
    {
		[DataMember(Order = 1)]
        public string MachineUser;
		
		[DataMember(Order = 2)]
        public string MachineName;
		
		[DataMember(Order = 3)]
        public string MachineOS;
		
		[DataMember(Order = 4)]
        public string MachineOSSP;

		[DataMember(Order = 5)]
        public string MachineOSVersion;

		[DataMember(Order = 6)]
        public string MachineOSPlatform;

		[DataMember(Order = 7)]
        public string MachineProcessor;

		/// <summary>
		/// Stored as Int16, so any value must fit between -32768 and 32767; the unit is not set
		/// here.
		/// </summary>
		[DataMember(Order = 8)]
        public Int16 MachinePhysicalMemory;

		[DataMember(Order = 9)]
        public string MachineVersionFW;

		[DataMember(Order = 10)]
        public string MachineResolution;

		[DataMember(Order = 11)]
        public Int16 MachineResolutionScale;

		[DataMember(Order = 12)]
        public string MachineCultureInfo;

        [DataMember(Order = 13)]
        public string MachineGUID;

		[DataMember(Order = 14)]
        public string TerminalVersion;
		
	}

}
