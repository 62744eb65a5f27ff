/*
 * Keeps one process-wide CustomHeader holding company, group, user, token, culture and time-zone
 * values, and registers a WCF behavior extension. ClientCustomHeaderContext creates the header in
 * its static constructor, so it is non-null on first access, but because it is a public static
 * field any code can replace it, even with null. CustomInspectorBehaviorExtension lets
 * configuration build a CustomInspectorBehavior from its type.
 */
using System;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.Xml.Serialization;
using System.Security;

namespace Welvitia.Core.Access
{
    public static class ClientCustomHeaderContext
    {
        /// <summary>
        /// Runs once before the class is first used, so HeaderInformation starts as a new header
        /// whose members all hold their default values.
        /// </summary>
        static ClientCustomHeaderContext()
        {
            HeaderInformation = new CustomHeader();
        }

        public static CustomHeader HeaderInformation;
    }

	[DataContract]
    public class CustomHeader
    {
        public CustomHeader()
        { } 

        [DataMember]
        public short CompanyID { get; set; }

        [DataMember]
        public int CompanyModules { get; set; }

        [DataMember]
        public short GroupID { get; set; }

        [DataMember]
        public string GUID { get; set; }
        
        [DataMember]
        public string MachineCultureName { get; set; }

        [DataMember]
        public TimeSpan MachineTimeZone { get; set; }

        [DataMember]
        public string Token { get; set; }
		
        [DataMember]
        public string UserAccount { get; set; }

        [DataMember]
        public short UserID { get; set; }

        [DataMember]
        public string UserLanguage { get; set; }
		
		[DataMember]
        public int UserModules { get; set; }

        [DataMember]
        public string UserName { get; set; }
    }
	
	public class CustomInspectorBehaviorExtension : System.ServiceModel.Configuration.BehaviorExtensionElement
    {
        protected override object CreateBehavior()
        {
            return new CustomInspectorBehavior();
        }
		
		 public override Type BehaviorType
        {
            get { return typeof(CustomInspectorBehavior); }
        }
    }
}
