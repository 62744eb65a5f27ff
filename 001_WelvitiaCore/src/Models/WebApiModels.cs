using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    // Models exchanged with the WebApi (003 request models and the 004 client). Their fields are
    // defined by the server; only those the client sends or hands back to its callers are declared.

    /// <summary>
    /// Suscripción de un webhook a los eventos de una tabla.
    /// </summary>
    [Serializable]
    [DataContract]
    public class EventSubscription
    {
        [DataMember] public long Id { get; set; }
        [DataMember] public string Name { get; set; }
        [DataMember] public EventType Type { get; set; }
        [DataMember] public string Table { get; set; }
        [DataMember] public string Reference { get; set; }
        [DataMember] public string Url { get; set; }
        [DataMember] public string Headers { get; set; }
        [DataMember] public List<string> Fields { get; set; }
    }

    /// <summary>
    /// Información de un archivo de una carpeta del servidor.
    /// </summary>
    [Serializable]
    [DataContract]
    public class FileInfo
    {
        [DataMember] public string Name { get; set; }
        [DataMember] public long Length { get; set; }
    }

    /// <summary>
    /// Propiedades de un archivo asociado a un registro de una tabla.
    /// </summary>
    [Serializable]
    [DataContract]
    public class TableFileProperties
    {
        [DataMember] public long Id { get; set; }
        [DataMember] public string FileName { get; set; }
    }

    /// <summary>
    /// Estado de bloqueo de un registro.
    /// </summary>
    [Serializable]
    [DataContract]
    public class StateRowLock
    {
        [DataMember] public bool Locked { get; set; }
        [DataMember] public string Process { get; set; }
    }

    /// <summary>
    /// Notificación a un usuario.
    /// </summary>
    [Serializable]
    [DataContract]
    public class Notification
    {
        [DataMember] public long Id { get; set; }
        [DataMember] public string Message { get; set; }
    }

    /// <summary>
    /// Consulta de tarifas de un artículo.
    /// </summary>
    [Serializable]
    [DataContract]
    public class RateQuery
    {
        [DataMember] public string ProductCode { get; set; }
    }

    /// <summary>
    /// Resultado de una consulta de tarifas.
    /// </summary>
    [Serializable]
    [DataContract]
    public class InfoProduct
    {
        [DataMember] public string ProductCode { get; set; }
        [DataMember] public decimal Price { get; set; }
    }

    /// <summary>
    /// Traspaso a cartera.
    /// </summary>
    [Serializable]
    [DataContract]
    public class PortfolioTransfer
    {
    }

    /// <summary>
    /// Factura de compra.
    /// </summary>
    [Serializable]
    [DataContract]
    public class PurchaseInvoice
    {
    }

    /// <summary>
    /// Factura de venta.
    /// </summary>
    [Serializable]
    [DataContract]
    public class SalesInvoice
    {
    }
}
