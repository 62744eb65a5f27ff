/*
 * Holds the setup for eight analytical dimensions: a name for each, and five groups of eight
 * boolean flags that pair each dimension with customers, suppliers, products, accounts or fixed
 * assets. Every property wraps one private field. Each setter passes that field by reference, the
 * new value and the property's own name to SetProperty inherited from BindableCore, so any
 * handling of an assignment happens there and not here. Each property also carries a DataMember
 * order and a Column name, so the same object can be serialized as a data contract and mapped to a
 * table whose column names differ from the property names. Nothing here reads, checks or combines
 * the values; the class only stores them.
 */
using Welvitia.Core.Base;
using System;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// DataContract limits the serialized contract to members marked DataMember. Serializable also
    /// lets field-based formatters persist the private fields directly, and those formatters skip
    /// the setters and SetProperty entirely.
    /// </summary>
    [Serializable]
    [DataContract]
    public class EnvironmentAnalytical : BindableCore
    {
        #region Fields

        /// <summary>
        /// The eight name fields are null, not empty, until something assigns them, so code that
        /// reads a DimensionNName must handle null for a dimension that was never named.
        /// </summary>
        private string dimension1Name;
        private string dimension2Name;
        private string dimension3Name;
        private string dimension4Name;
        private string dimension5Name;
        private string dimension6Name;
        private string dimension7Name;
        private string dimension8Name;
        /// <summary>
        /// The forty flag fields share one layout: five groups of eight, in the order customer,
        /// supplier, product, account, fixed asset, each group indexed by dimension number. Being
        /// bool, they start false, so a new instance has no dimension paired with any kind of
        /// record.
        /// </summary>
        private bool dimension1ForCustomer;
        private bool dimension2ForCustomer;
        private bool dimension3ForCustomer;
        private bool dimension4ForCustomer;
        private bool dimension5ForCustomer;
        private bool dimension6ForCustomer;
        private bool dimension7ForCustomer;
        private bool dimension8ForCustomer;
        /// <summary>
        /// Supplier flags are the second group, and their DataMember orders run from 17 to 24.
        /// </summary>
        private bool dimension1ForSupplier;
        private bool dimension2ForSupplier;
        private bool dimension3ForSupplier;
        private bool dimension4ForSupplier;
        private bool dimension5ForSupplier;
        private bool dimension6ForSupplier;
        private bool dimension7ForSupplier;
        private bool dimension8ForSupplier;
        /// <summary>
        /// Product flags are the third group, with orders 25 to 32; their columns end in Articulos.
        /// </summary>
        private bool dimension1ForProduct;
        private bool dimension2ForProduct;
        private bool dimension3ForProduct;
        private bool dimension4ForProduct;
        private bool dimension5ForProduct;
        private bool dimension6ForProduct;
        private bool dimension7ForProduct;
        private bool dimension8ForProduct;
        /// <summary>
        /// Account flags are the fourth group, with orders 33 to 40; their columns end in Cuentas.
        /// </summary>
        private bool dimension1ForAccount;
        private bool dimension2ForAccount;
        private bool dimension3ForAccount;
        private bool dimension4ForAccount;
        private bool dimension5ForAccount;
        private bool dimension6ForAccount;
        private bool dimension7ForAccount;
        private bool dimension8ForAccount;
        /// <summary>
        /// Fixed-asset flags are the last group, with orders 41 to 48; their columns end in
        /// ActivosFijos.
        /// </summary>
        private bool dimension1ForFixedAsset;
        private bool dimension2ForFixedAsset;
        private bool dimension3ForFixedAsset;
        private bool dimension4ForFixedAsset;
        private bool dimension5ForFixedAsset;
        private bool dimension6ForFixedAsset;
        private bool dimension7ForFixedAsset;
        private bool dimension8ForFixedAsset;

        #endregion

        #region Properties

        /// <summary>
        /// DataMember orders run from 1 to 48 with no gaps. The names take 1 to 8, and each flag
        /// group then takes the next block of eight. A flag's order is therefore 8 + 8 × group +
        /// dimension, counting groups from 0 in the order customer, supplier, product, account,
        /// fixed asset. For example, Dimension3ForAccount is in group 3, so its order is 8 + 24 + 3
        /// = 35. Renumbering changes the element order that stored data and other parties expect.
        /// </summary>
        [DataMember(Order = 1)]
        [Column("NombreDimension1")]
        public string Dimension1Name
        {
            // Reading returns the stored reference as it is, with no defaulting, and never passes
            // through SetProperty.
            get
            {
                return dimension1Name;
            }
            // nameof ties the reported name to the property, so a rename updates it. The field
            // goes by ref so that SetProperty itself can write it.
            set
            {
                SetProperty(ref dimension1Name, value, nameof(Dimension1Name));
            }
        }

        /// <summary>
        /// For names, the DataMember order equals the dimension number, and the column is
        /// NombreDimension followed by that number.
        /// </summary>
        [DataMember(Order = 2)]
        [Column("NombreDimension2")]
        public string Dimension2Name
        {
            get
            {
                return dimension2Name;
            }
            // The Column string, not the property name, decides the column. Renaming the property
            // leaves the mapping alone, but editing the string moves it.
            set
            {
                SetProperty(ref dimension2Name, value, nameof(Dimension2Name));
            }
        }

        [DataMember(Order = 3)]
        [Column("NombreDimension3")]
        public string Dimension3Name
        {
            get
            {
                return dimension3Name;
            }
            set
            {
                SetProperty(ref dimension3Name, value, nameof(Dimension3Name));
            }
        }

        [DataMember(Order = 4)]
        [Column("NombreDimension4")]
        public string Dimension4Name
        {
            get
            {
                return dimension4Name;
            }
            set
            {
                SetProperty(ref dimension4Name, value, nameof(Dimension4Name));
            }
        }

        [DataMember(Order = 5)]
        [Column("NombreDimension5")]
        public string Dimension5Name
        {
            get
            {
                return dimension5Name;
            }
            set
            {
                SetProperty(ref dimension5Name, value, nameof(Dimension5Name));
            }
        }

        [DataMember(Order = 6)]
        [Column("NombreDimension6")]
        public string Dimension6Name
        {
            get
            {
                return dimension6Name;
            }
            set
            {
                SetProperty(ref dimension6Name, value, nameof(Dimension6Name));
            }
        }

        [DataMember(Order = 7)]
        [Column("NombreDimension7")]
        public string Dimension7Name
        {
            get
            {
                return dimension7Name;
            }
            set
            {
                SetProperty(ref dimension7Name, value, nameof(Dimension7Name));
            }
        }

        /// <summary>
        /// Dimension8Name closes the name block at order 8. The customer flags start the next block
        /// at 9.
        /// </summary>
        [DataMember(Order = 8)]
        [Column("NombreDimension8")]
        public string Dimension8Name
        {
            get
            {
                return dimension8Name;
            }
            set
            {
                SetProperty(ref dimension8Name, value, nameof(Dimension8Name));
            }
        }

        /// <summary>
        /// This is the first flag group. Dimension1ForCustomer gets 8 + 8 × 0 + 1 = 9, and its
        /// column follows the pattern Dimension, number, AplicaClientes.
        /// </summary>
        [DataMember(Order = 9)]
        [Column("Dimension1AplicaClientes")]
        public bool Dimension1ForCustomer
        {
            get
            {
                return dimension1ForCustomer;
            }
            // DataContractSerializer fills DataMember properties through their setters, so
            // SetProperty also runs for each value as an instance is deserialized.
            set
            {
                SetProperty(ref dimension1ForCustomer, value, nameof(Dimension1ForCustomer));
            }
        }

        [DataMember(Order = 10)]
        [Column("Dimension2AplicaClientes")]
        public bool Dimension2ForCustomer
        {
            get
            {
                return dimension2ForCustomer;
            }
            set
            {
                SetProperty(ref dimension2ForCustomer, value, nameof(Dimension2ForCustomer));
            }
        }

        [DataMember(Order = 11)]
        [Column("Dimension3AplicaClientes")]
        public bool Dimension3ForCustomer
        {
            get
            {
                return dimension3ForCustomer;
            }
            set
            {
                SetProperty(ref dimension3ForCustomer, value, nameof(Dimension3ForCustomer));
            }
        }

        [DataMember(Order = 12)]
        [Column("Dimension4AplicaClientes")]
        public bool Dimension4ForCustomer
        {
            get
            {
                return dimension4ForCustomer;
            }
            set
            {
                SetProperty(ref dimension4ForCustomer, value, nameof(Dimension4ForCustomer));
            }
        }

        [DataMember(Order = 13)]
        [Column("Dimension5AplicaClientes")]
        public bool Dimension5ForCustomer
        {
            get
            {
                return dimension5ForCustomer;
            }
            set
            {
                SetProperty(ref dimension5ForCustomer, value, nameof(Dimension5ForCustomer));
            }
        }

        /// <summary>
        /// Dimension6ForCustomer gets 8 + 0 + 6 = 14. This order matches the number in its column
        /// name only by the block layout, not through any shared rule in code.
        /// </summary>
        [DataMember(Order = 14)]
        [Column("Dimension6AplicaClientes")]
        public bool Dimension6ForCustomer
        {
            get
            {
                return dimension6ForCustomer;
            }
            set
            {
                SetProperty(ref dimension6ForCustomer, value, nameof(Dimension6ForCustomer));
            }
        }

        [DataMember(Order = 15)]
        [Column("Dimension7AplicaClientes")]
        public bool Dimension7ForCustomer
        {
            get
            {
                return dimension7ForCustomer;
            }
            set
            {
                SetProperty(ref dimension7ForCustomer, value, nameof(Dimension7ForCustomer));
            }
        }

        [DataMember(Order = 16)]
        [Column("Dimension8AplicaClientes")]
        public bool Dimension8ForCustomer
        {
            get
            {
                return dimension8ForCustomer;
            }
            set
            {
                SetProperty(ref dimension8ForCustomer, value, nameof(Dimension8ForCustomer));
            }
        }

        /// <summary>
        /// Dimension1ForSupplier is group 1, so its order is 8 + 8 + 1 = 17. That is one past
        /// Dimension8ForCustomer at 16, which keeps the sequence continuous.
        /// </summary>
        [DataMember(Order = 17)]
        [Column("Dimension1AplicaProveedores")]
        public bool Dimension1ForSupplier
        {
            get
            {
                return dimension1ForSupplier;
            }
            set
            {
                SetProperty(ref dimension1ForSupplier, value, nameof(Dimension1ForSupplier));
            }
        }

        [DataMember(Order = 18)]
        [Column("Dimension2AplicaProveedores")]
        public bool Dimension2ForSupplier
        {
            get
            {
                return dimension2ForSupplier;
            }
            set
            {
                SetProperty(ref dimension2ForSupplier, value, nameof(Dimension2ForSupplier));
            }
        }

        [DataMember(Order = 19)]
        [Column("Dimension3AplicaProveedores")]
        public bool Dimension3ForSupplier
        {
            get
            {
                return dimension3ForSupplier;
            }
            set
            {
                SetProperty(ref dimension3ForSupplier, value, nameof(Dimension3ForSupplier));
            }
        }

        [DataMember(Order = 20)]
        [Column("Dimension4AplicaProveedores")]
        public bool Dimension4ForSupplier
        {
            get
            {
                return dimension4ForSupplier;
            }
            set
            {
                SetProperty(ref dimension4ForSupplier, value, nameof(Dimension4ForSupplier));
            }
        }

        [DataMember(Order = 21)]
        [Column("Dimension5AplicaProveedores")]
        public bool Dimension5ForSupplier
        {
            get
            {
                return dimension5ForSupplier;
            }
            set
            {
                SetProperty(ref dimension5ForSupplier, value, nameof(Dimension5ForSupplier));
            }
        }

        /// <summary>
        /// Dimension6ForSupplier is 8 + 8 + 6 = 22. Each supplier flag sits exactly eight orders
        /// after the customer flag for the same dimension.
        /// </summary>
        [DataMember(Order = 22)]
        [Column("Dimension6AplicaProveedores")]
        public bool Dimension6ForSupplier
        {
            get
            {
                return dimension6ForSupplier;
            }
            set
            {
                SetProperty(ref dimension6ForSupplier, value, nameof(Dimension6ForSupplier));
            }
        }

        [DataMember(Order = 23)]
        [Column("Dimension7AplicaProveedores")]
        public bool Dimension7ForSupplier
        {
            get
            {
                return dimension7ForSupplier;
            }
            set
            {
                SetProperty(ref dimension7ForSupplier, value, nameof(Dimension7ForSupplier));
            }
        }

        [DataMember(Order = 24)]
        [Column("Dimension8AplicaProveedores")]
        public bool Dimension8ForSupplier
        {
            get
            {
                return dimension8ForSupplier;
            }
            set
            {
                SetProperty(ref dimension8ForSupplier, value, nameof(Dimension8ForSupplier));
            }
        }

        /// <summary>
        /// Dimension1ForProduct is group 2, giving 8 + 16 + 1 = 25.
        /// </summary>
        [DataMember(Order = 25)]
        [Column("Dimension1AplicaArticulos")]
        public bool Dimension1ForProduct
        {
            get
            {
                return dimension1ForProduct;
            }
            set
            {
                SetProperty(ref dimension1ForProduct, value, nameof(Dimension1ForProduct));
            }
        }

        [DataMember(Order = 26)]
        [Column("Dimension2AplicaArticulos")]
        public bool Dimension2ForProduct
        {
            get
            {
                return dimension2ForProduct;
            }
            set
            {
                SetProperty(ref dimension2ForProduct, value, nameof(Dimension2ForProduct));
            }
        }

        [DataMember(Order = 27)]
        [Column("Dimension3AplicaArticulos")]
        public bool Dimension3ForProduct
        {
            get
            {
                return dimension3ForProduct;
            }
            set
            {
                SetProperty(ref dimension3ForProduct, value, nameof(Dimension3ForProduct));
            }
        }

        [DataMember(Order = 28)]
        [Column("Dimension4AplicaArticulos")]
        public bool Dimension4ForProduct
        {
            get
            {
                return dimension4ForProduct;
            }
            set
            {
                SetProperty(ref dimension4ForProduct, value, nameof(Dimension4ForProduct));
            }
        }

        [DataMember(Order = 29)]
        [Column("Dimension5AplicaArticulos")]
        public bool Dimension5ForProduct
        {
            get
            {
                return dimension5ForProduct;
            }
            set
            {
                SetProperty(ref dimension5ForProduct, value, nameof(Dimension5ForProduct));
            }
        }

        /// <summary>
        /// Dimension6ForProduct is 8 + 16 + 6 = 30.
        /// </summary>
        [DataMember(Order = 30)]
        [Column("Dimension6AplicaArticulos")]
        public bool Dimension6ForProduct
        {
            get
            {
                return dimension6ForProduct;
            }
            set
            {
                SetProperty(ref dimension6ForProduct, value, nameof(Dimension6ForProduct));
            }
        }

        [DataMember(Order = 31)]
        [Column("Dimension7AplicaArticulos")]
        public bool Dimension7ForProduct
        {
            get
            {
                return dimension7ForProduct;
            }
            set
            {
                SetProperty(ref dimension7ForProduct, value, nameof(Dimension7ForProduct));
            }
        }

        [DataMember(Order = 32)]
        [Column("Dimension8AplicaArticulos")]
        public bool Dimension8ForProduct
        {
            get
            {
                return dimension8ForProduct;
            }
            set
            {
                SetProperty(ref dimension8ForProduct, value, nameof(Dimension8ForProduct));
            }
        }

        /// <summary>
        /// Dimension1ForAccount is group 3, giving 8 + 24 + 1 = 33.
        /// </summary>
        [DataMember(Order = 33)]
        [Column("Dimension1AplicaCuentas")]
        public bool Dimension1ForAccount
        {
            get
            {
                return dimension1ForAccount;
            }
            set
            {
                SetProperty(ref dimension1ForAccount, value, nameof(Dimension1ForAccount));
            }
        }

        [DataMember(Order = 34)]
        [Column("Dimension2AplicaCuentas")]
        public bool Dimension2ForAccount
        {
            get
            {
                return dimension2ForAccount;
            }
            set
            {
                SetProperty(ref dimension2ForAccount, value, nameof(Dimension2ForAccount));
            }
        }

        [DataMember(Order = 35)]
        [Column("Dimension3AplicaCuentas")]
        public bool Dimension3ForAccount
        {
            get
            {
                return dimension3ForAccount;
            }
            set
            {
                SetProperty(ref dimension3ForAccount, value, nameof(Dimension3ForAccount));
            }
        }

        [DataMember(Order = 36)]
        [Column("Dimension4AplicaCuentas")]
        public bool Dimension4ForAccount
        {
            get
            {
                return dimension4ForAccount;
            }
            set
            {
                SetProperty(ref dimension4ForAccount, value, nameof(Dimension4ForAccount));
            }
        }

        [DataMember(Order = 37)]
        [Column("Dimension5AplicaCuentas")]
        public bool Dimension5ForAccount
        {
            get
            {
                return dimension5ForAccount;
            }
            set
            {
                SetProperty(ref dimension5ForAccount, value, nameof(Dimension5ForAccount));
            }
        }

        [DataMember(Order = 38)]
        [Column("Dimension6AplicaCuentas")]
        public bool Dimension6ForAccount
        {
            get
            {
                return dimension6ForAccount;
            }
            set
            {
                SetProperty(ref dimension6ForAccount, value, nameof(Dimension6ForAccount));
            }
        }

        /// <summary>
        /// Dimension7ForAccount is 8 + 24 + 7 = 39.
        /// </summary>
        [DataMember(Order = 39)]
        [Column("Dimension7AplicaCuentas")]
        public bool Dimension7ForAccount
        {
            get
            {
                return dimension7ForAccount;
            }
            set
            {
                SetProperty(ref dimension7ForAccount, value, nameof(Dimension7ForAccount));
            }
        }

        [DataMember(Order = 40)]
        [Column("Dimension8AplicaCuentas")]
        public bool Dimension8ForAccount
        {
            get
            {
                return dimension8ForAccount;
            }
            set
            {
                SetProperty(ref dimension8ForAccount, value, nameof(Dimension8ForAccount));
            }
        }

        /// <summary>
        /// Dimension1ForFixedAsset is group 4, giving 8 + 32 + 1 = 41.
        /// </summary>
        [DataMember(Order = 41)]
        [Column("Dimension1AplicaActivosFijos")]
        public bool Dimension1ForFixedAsset
        {
            get
            {
                return dimension1ForFixedAsset;
            }
            set
            {
                SetProperty(ref dimension1ForFixedAsset, value, nameof(Dimension1ForFixedAsset));
            }
        }

        [DataMember(Order = 42)]
        [Column("Dimension2AplicaActivosFijos")]
        public bool Dimension2ForFixedAsset
        {
            get
            {
                return dimension2ForFixedAsset;
            }
            set
            {
                SetProperty(ref dimension2ForFixedAsset, value, nameof(Dimension2ForFixedAsset));
            }
        }

        [DataMember(Order = 43)]
        [Column("Dimension3AplicaActivosFijos")]
        public bool Dimension3ForFixedAsset
        {
            get
            {
                return dimension3ForFixedAsset;
            }
            set
            {
                SetProperty(ref dimension3ForFixedAsset, value, nameof(Dimension3ForFixedAsset));
            }
        }

        [DataMember(Order = 44)]
        [Column("Dimension4AplicaActivosFijos")]
        public bool Dimension4ForFixedAsset
        {
            get
            {
                return dimension4ForFixedAsset;
            }
            set
            {
                SetProperty(ref dimension4ForFixedAsset, value, nameof(Dimension4ForFixedAsset));
            }
        }

        [DataMember(Order = 45)]
        [Column("Dimension5AplicaActivosFijos")]
        public bool Dimension5ForFixedAsset
        {
            get
            {
                return dimension5ForFixedAsset;
            }
            set
            {
                SetProperty(ref dimension5ForFixedAsset, value, nameof(Dimension5ForFixedAsset));
            }
        }

        [DataMember(Order = 46)]
        [Column("Dimension6AplicaActivosFijos")]
        public bool Dimension6ForFixedAsset
        {
            get
            {
                return dimension6ForFixedAsset;
            }
            set
            {
                SetProperty(ref dimension6ForFixedAsset, value, nameof(Dimension6ForFixedAsset));
            }
        }

        [DataMember(Order = 47)]
        [Column("Dimension7AplicaActivosFijos")]
        public bool Dimension7ForFixedAsset
        {
            get
            {
                return dimension7ForFixedAsset;
            }
            set
            {
                SetProperty(ref dimension7ForFixedAsset, value, nameof(Dimension7ForFixedAsset));
            }
        }

        /// <summary>
        /// Dimension8ForFixedAsset is 8 + 32 + 8 = 48, the highest order in the class and the end
        /// of the sequence.
        /// </summary>
        [DataMember(Order = 48)]
        [Column("Dimension8AplicaActivosFijos")]
        public bool Dimension8ForFixedAsset
        {
            get
            {
                return dimension8ForFixedAsset;
            }
            set
            {
                // Assigning the same bool again still calls SetProperty. Whether that counts as a
                // change is decided there, not here.
                SetProperty(ref dimension8ForFixedAsset, value, nameof(Dimension8ForFixedAsset));
            }
        }

        #endregion
    }
}
