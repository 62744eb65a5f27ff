/*
 * Holds per-module session limits as 16-bit counts, each assignment going through the inherited
 * SetProperty, with Order values fixing the wire sequence from SessionsBasic to SessionsCDP. A
 * subclass such as CompanyLicency is serialized with these nine members first.
 */
using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    using Welvitia.Core.Base;

    [Serializable]
    [DataContract]
    public class BaseLicency : BindableCore
    {
        /// <summary>
        /// Nullable counts let a module hold no value at all, which is distinct from zero; a null
        /// is still written, because DataMember emits default values unless told otherwise.
        /// </summary>
        private Nullable<short> sessionsBasic;
        [DataMember(Order = 1)]
        public Nullable<short> SessionsBasic { get => sessionsBasic; set => SetProperty(ref sessionsBasic, value); }
        private Nullable<short> sessionsStores;
        [DataMember(Order = 2)]
        public Nullable<short> SessionsStores { get => sessionsStores; set => SetProperty(ref sessionsStores, value); }
        private Nullable<short> sessionsServices;
        [DataMember(Order = 3)]
        public Nullable<short> SessionsServices { get => sessionsServices; set => SetProperty(ref sessionsServices, value); }
        private Nullable<short> sessionsManufacturing;
        [DataMember(Order = 4)]
        public Nullable<short> SessionsManufacturing { get => sessionsManufacturing; set => SetProperty(ref sessionsManufacturing, value); }
        private Nullable<short> sessionsFinance;
        [DataMember(Order = 5)]
        public Nullable<short> SessionsFinance { get => sessionsFinance; set => SetProperty(ref sessionsFinance, value); }
        private Nullable<short> sessionsMRP;
        [DataMember(Order = 6)]
        public Nullable<short> SessionsMRP { get => sessionsMRP; set => SetProperty(ref sessionsMRP, value); }
        /// <summary>
        /// Unlike the other counts this is a plain short, so it can never be null and is 0 until
        /// something sets it.
        /// </summary>
        private short devicesPOS;
        [DataMember(Order = 7)]
        public short DevicesPOS { get => devicesPOS; set => SetProperty(ref devicesPOS, value); }
        private Nullable<short> sessionsAPI;
        [DataMember(Order = 8)]
        public Nullable<short> SessionsAPI { get => sessionsAPI; set => SetProperty(ref sessionsAPI, value); }
        private Nullable<short> sessionsCDP;
        [DataMember(Order = 9)]
        public Nullable<short> SessionsCDP { get => sessionsCDP; set => SetProperty(ref sessionsCDP, value); }
    }
}
