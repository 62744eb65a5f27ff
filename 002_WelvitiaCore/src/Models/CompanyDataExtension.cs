/*
 * Carries two size figures for a company as long values, each assigned through SetProperty.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    using Welvitia.Core.Base;

    [Serializable]
    [DataContract]
    public class CompanyDataExtension : BindableCore
    {
        /// <summary>
        /// NotMapped keeps Entity Framework from mapping these to database columns, while
        /// DataMember still serializes them, so any value comes from code rather than from a mapped
        /// column.
        /// </summary>
        private long sizeDataBase;
        [DataMember(Order = 1)]
        [NotMapped]
        public long SizeDataBase { get => sizeDataBase; set => SetProperty(ref sizeDataBase, value); }
        private long sizeFolder;
        [DataMember(Order = 2)]
        [NotMapped]
        public long SizeFolder { get => sizeFolder; set => SetProperty(ref sizeFolder, value); }
    }
}
