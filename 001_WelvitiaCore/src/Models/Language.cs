/*
 * Holds a language's code and display name, serializable both as a binary type and through a data
 * contract.
 */
using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    [Serializable, DataContract]
    public class Language
    {
        [DataMember]
        public string Code { get; set; }
        [DataMember]
        public string Name { get; set; }
        public Language(string code, string name) { Code = code; Name = name; }
    }
}
