/*
 * Models a work order as a tree of data contracts. The order header with its contact, notice,
 * expected, start and end data holds teams and products. Each team holds employees, each employee
 * holds services, assets and actions, and each action holds its evaluations. Dates and times are
 * split into separate nullable DateTime pairs, and every list starts null until assigned.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Parte de trabajo: cabecera, contacto, fechas, equipos y productos.
    /// </summary>
    [Serializable]
    [DataContract]
    public class WorkOrder
    {
        /// <summary>
        /// Id is an int?, unlike the long? ids of the child records.
        /// </summary>
        [DataMember] public int? Id { get; set; }
        [DataMember] public string Document { get; set; }
        [DataMember] public string TypeCode { get; set; }
        [DataMember] public string StatusCode { get; set; }
        /// <summary>
        /// Each moment is split across two DateTime? properties, one for the day and one for the
        /// clock time, and the pair must be combined to get a single point in time.
        /// </summary>
        [DataMember] public DateTime? StatusDate { get; set; }
        [DataMember] public DateTime? StatusTime { get; set; }
        [DataMember] public string GradeCode { get; set; }
        [DataMember] public string TypeOfDayCode { get; set; }
        /// <summary>
        /// CustomerCode and SupplierCode are independent; nothing here requires one or the other.
        /// </summary>
        [DataMember] public string CustomerCode { get; set; }
        [DataMember] public string SupplierCode { get; set; }
        [DataMember] public string ProjectCode { get; set; }
        [DataMember] public string ManagerCode { get; set; }
        [DataMember] public string Reference { get; set; }
        [DataMember] public string Description { get; set; }
        /// <summary>
        /// IsBillable, IsWarranty and IsPreventive are separate flags, each false by default, and
        /// nothing here stops several from being true.
        /// </summary>
        [DataMember] public bool IsBillable { get; set; }
        [DataMember] public bool IsWarranty { get; set; }
        [DataMember] public bool IsPreventive { get; set; }
        [DataMember] public bool AgreedDateWithCustomer { get; set; }
        /// <summary>
        /// The contact's address, phones and email are stored on the order itself as plain strings.
        /// </summary>
        [DataMember] public string ContactPerson { get; set; }
        [DataMember] public string ContactVATNumber { get; set; }
        [DataMember] public string ContactAddress { get; set; }
        [DataMember] public string ContactZipCode { get; set; }
        [DataMember] public string ContactCity { get; set; }
        [DataMember] public string ContactState { get; set; }
        [DataMember] public string ContactCountryCode { get; set; }
        [DataMember] public string ContactZoneCode { get; set; }
        [DataMember] public string ContactPhone1 { get; set; }
        [DataMember] public string ContactPhone2 { get; set; }
        [DataMember] public string ContactPhone3 { get; set; }
        [DataMember] public string ContactEmail { get; set; }
        [DataMember] public DateTime? NoticeDate { get; set; }
        [DataMember] public DateTime? NoticeTime { get; set; }
        [DataMember] public string NoticeDetails { get; set; }
        [DataMember] public DateTime? ExpectedDate { get; set; }
        [DataMember] public DateTime? ExpectedTime { get; set; }
        [DataMember] public DateTime? StartDate { get; set; }
        [DataMember] public DateTime? StartTime { get; set; }
        [DataMember] public DateTime? EndDate { get; set; }
        [DataMember] public DateTime? EndTime { get; set; }
        [DataMember] public string WorkDetails { get; set; }
        [DataMember] public string Observations { get; set; }
        [DataMember] public string ObservationsTechnical { get; set; }
        /// <summary>
        /// Teams and Products hang off the order independently; a product refers to an employee
        /// only through EmployeeCode.
        /// </summary>
        [DataMember] public List<WorkOrderTeam> Teams { get; set; }
        [DataMember] public List<WorkOrderProduct> Products { get; set; }
    }

    /// <summary>
    /// Equipo de un parte de trabajo.
    /// </summary>
    [Serializable]
    [DataContract]
    public class WorkOrderTeam
    {
        [DataMember] public long? Id { get; set; }
        [DataMember] public string Code { get; set; }
        [DataMember] public string Description { get; set; }
        [DataMember] public DateTime? StartDate { get; set; }
        [DataMember] public DateTime? StartTime { get; set; }
        [DataMember] public DateTime? EndDate { get; set; }
        [DataMember] public DateTime? EndTime { get; set; }
        /// <summary>
        /// Employees nest under a team, and each team and each employee has its own start and end
        /// pairs.
        /// </summary>
        [DataMember] public List<WorkOrderEmployee> Employees { get; set; }
    }

    /// <summary>
    /// Empleado de un equipo con sus servicios, activos y acciones.
    /// </summary>
    [Serializable]
    [DataContract]
    public class WorkOrderEmployee
    {
        [DataMember] public long? Id { get; set; }
        [DataMember] public string Code { get; set; }
        [DataMember] public string Description { get; set; }
        [DataMember] public DateTime? StartDate { get; set; }
        [DataMember] public DateTime? StartTime { get; set; }
        [DataMember] public DateTime? EndDate { get; set; }
        [DataMember] public DateTime? EndTime { get; set; }
        [DataMember] public List<WorkOrderService> Services { get; set; }
        [DataMember] public List<WorkOrderAsset> Assets { get; set; }
        [DataMember] public List<WorkOrderAction> Actions { get; set; }
    }

    /// <summary>
    /// Servicio realizado por un empleado.
    /// </summary>
    [Serializable]
    [DataContract]
    public class WorkOrderService
    {
        [DataMember] public long? Id { get; set; }
        [DataMember] public string Code { get; set; }
        [DataMember] public decimal Quantity { get; set; }
        /// <summary>
        /// DocumentTypeToGenerate is a nullable NoteType, so null is distinct from every document
        /// type.
        /// </summary>
        [DataMember] public NoteType? DocumentTypeToGenerate { get; set; }
    }

    /// <summary>
    /// Activo (vehículo, teléfono o artículo) de un empleado.
    /// </summary>
    [Serializable]
    [DataContract]
    public class WorkOrderAsset
    {
        [DataMember] public long? Id { get; set; }
        /// <summary>
        /// Type tells which kind of asset Code refers to, and by WorkOrderAssetType which column
        /// holds it: Matricula, NumTelefono or CodArticulo. Product is the zero value and so the
        /// default.
        /// </summary>
        [DataMember] public WorkOrderAssetType Type { get; set; }
        [DataMember] public string Code { get; set; }
        /// <summary>
        /// Quantity is a short here, whereas services and products use decimal.
        /// </summary>
        [DataMember] public short Quantity { get; set; }
        [DataMember] public string SerialNumber { get; set; }
        [DataMember] public string Reference { get; set; }
    }

    /// <summary>
    /// Acción realizada por un empleado.
    /// </summary>
    [Serializable]
    [DataContract]
    public class WorkOrderAction
    {
        [DataMember] public long? Id { get; set; }
        [DataMember] public long? ContractedActionId { get; set; }
        [DataMember] public string Code { get; set; }
        /// <summary>
        /// MachineCode is an int?, not a string like the other codes, and sits beside MachineName
        /// and MachineReference.
        /// </summary>
        [DataMember] public int? MachineCode { get; set; }
        [DataMember] public string MachineName { get; set; }
        [DataMember] public string MachineReference { get; set; }
        [DataMember] public string Description { get; set; }
        [DataMember] public string Observations { get; set; }
        [DataMember] public decimal? TimeInHours { get; set; }
        [DataMember] public bool Completed { get; set; }
        /// <summary>
        /// Evaluations starts null until assigned.
        /// </summary>
        [DataMember] public List<WorkOrderEvaluation> Evaluations { get; set; }
    }

    /// <summary>
    /// Evaluación de una acción.
    /// </summary>
    [Serializable]
    [DataContract]
    public class WorkOrderEvaluation
    {
        [DataMember] public long? Id { get; set; }
        [DataMember] public string Code { get; set; }
        [DataMember] public string Description { get; set; }
        /// <summary>
        /// Value, ValueMin and ValueMax are all nullable; nothing here compares Value with the
        /// range or sets Status from it.
        /// </summary>
        [DataMember] public decimal? Value { get; set; }
        [DataMember] public decimal? ValueMin { get; set; }
        [DataMember] public decimal? ValueMax { get; set; }
        /// <summary>
        /// Status defaults to Undefined, the zero value of WorkOrderEvaluationStatus.
        /// </summary>
        [DataMember] public WorkOrderEvaluationStatus Status { get; set; }
        [DataMember] public string Observations { get; set; }
    }

    /// <summary>
    /// Producto de un parte de trabajo.
    /// </summary>
    [Serializable]
    [DataContract]
    public class WorkOrderProduct
    {
        [DataMember] public long? Id { get; set; }
        [DataMember] public string EmployeeCode { get; set; }
        [DataMember] public string Code { get; set; }
        [DataMember] public string Name { get; set; }
        /// <summary>
        /// Date is a non-nullable DateTime, unlike the other dates of the order, so a product whose
        /// date is never set carries DateTime.MinValue.
        /// </summary>
        [DataMember] public DateTime Date { get; set; }
        [DataMember] public string StoreCode { get; set; }
        [DataMember] public string SerialNumber { get; set; }
        [DataMember] public decimal Quantity { get; set; }
        [DataMember] public decimal Price { get; set; }
        /// <summary>
        /// Price and PercentDiscount are stored as given; no total is computed here.
        /// </summary>
        [DataMember] public decimal PercentDiscount { get; set; }
        [DataMember] public NoteType? DocumentTypeToGenerate { get; set; }
    }
}
