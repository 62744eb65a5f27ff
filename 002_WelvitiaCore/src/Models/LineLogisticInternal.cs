/*
 * Extends LineLogistic with the fields that stay internal: record id, prepared and delivered
 * quantities, destination location, package, pallet and packing list, links to a manufacturing
 * order and component, and who changed the row and when. ToLogistic goes the other way, building a
 * plain LineLogistic from the inherited fields only.
 */
using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Internal line logistic record, with the quantities, packing and audit data of the row.
    /// </summary>
    [Serializable]
    [DataContract]
    public class LineLogisticInternal : LineLogistic
    {
        /// <summary>
        /// Order fixes the position of these members in serialized form, and the members of the
        /// base contract are written before them.
        /// </summary>
        [DataMember(Order = 1)] public long? Id { get; set; }
        [DataMember(Order = 3)] public decimal? QuantityPrepared { get; set; }
        [DataMember(Order = 4)] public decimal? QuantityDelivered { get; set; }
        [DataMember(Order = 5)] public string LocationStoreDestinationCode { get; set; }
        [DataMember(Order = 6)] public short? PackageNumber { get; set; }
        [DataMember(Order = 7)] public short? PalletNumber { get; set; }
        [DataMember(Order = 8)] public string PackingList { get; set; }
        [DataMember(Order = 9)] public bool Automatico { get; set; }
        [DataMember(Order = 10)] public long? IdOrdenFabricacion { get; set; }
        [DataMember(Order = 11)] public long? IdComponenteFabricacion { get; set; }
        [DataMember(Order = 12)] public short? IdUsuarioModificacion { get; set; }
        [DataMember(Order = 13)] public DateTime? DateModification { get; set; }

        /// <summary>
        /// Copia los datos logísticos públicos en un nuevo <see cref="LineLogistic"/>.
        /// </summary>
        public LineLogistic ToLogistic()
        {
            // Returns a new object holding only the ten inherited properties. Every internal field
            // is left behind, and later changes to the copy do not reach this record.
            return new LineLogistic
            {
                SerialNumber = SerialNumber,
                Batch = Batch,
                Reference = Reference,
                DateProduction = DateProduction,
                DateExpiration = DateExpiration,
                DateEntry = DateEntry,
                Quantity = Quantity,
                LocationStoreCode = LocationStoreCode,
                PhysicalUnitCode = PhysicalUnitCode,
                PhysicalUnitRatio = PhysicalUnitRatio
            };
        }
    }
}
