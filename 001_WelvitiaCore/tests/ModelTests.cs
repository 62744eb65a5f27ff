/*
 * Checks the model helpers: licence module flags and their localized descriptions, enum reference
 * codes and attribute lookups, and data-annotation validation. It also covers mapping a model to
 * named data fields and back, the case-insensitive parameters dictionary, and the JSON converter
 * for DataSet. NoteRow carries one property per enum value type, so a single mapping round trip
 * covers them all.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data;
using Newtonsoft.Json;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Models;
using Xunit;
using R = Welvitia.Core.Properties.Resources;

namespace Welvitia.Core.Tests
{
    public class ModelTests
    {
        /// <summary>
        /// Phone has no ReferenceName, so the tests use it to show lookups and conversions failing
        /// for a member without one.
        /// </summary>
        public enum Channel
        {
            [ReferenceName("web")] Web = 1,
            [ReferenceName("shop")] Shop = 2,
            Phone = 3
        }

        /// <summary>
        /// Remarks is Required and limited to 3 characters so validation can trip both rules.
        /// Display and ChannelName are NotMapped and must not become data fields.
        /// </summary>
        public class NoteRow
        {
            [Key, Column("Id")] public int Id { get; set; }
            [Column("Estado"), EnumValueType(EnumValueType.ReferenceValue)] public NoteStatus Status { get; set; }
            [Column("Tipo"), EnumValueType(EnumValueType.Value)] public NoteType Type { get; set; }
            [Column("Canal"), EnumValueType(EnumValueType.ReferenceName)] public Channel Channel { get; set; }
            [NotMapped, EnumValueType(EnumValueType.String)] public Channel ChannelName { get; set; }
            [Column("Fecha"), DataType(DataType.Date)] public DateTime? Date { get; set; }
            [Column("Notas"), Required, StringLength(3)] public string Remarks { get; set; }
            [NotMapped] public string Display { get; set; }
        }

        /// <summary>
        /// Has no key or column attributes, and mapping it into data is expected to throw.
        /// </summary>
        public class Unmapped
        {
            public int Value { get; set; }
        }

        [Fact]
        public void LicenceModulesAddRemoveAndDescribe()
        {
            var modules = new ModulesWelvitia();
            modules.Add(LicencyModules.Stores | LicencyModules.Finance);
            Assert.True(modules.CheckModuleAvailable(LicencyModules.Stores | LicencyModules.Finance));
            // Removing Finance together with Basic drops Finance but leaves Basic available.
            modules.Remove(LicencyModules.Finance | LicencyModules.Basic);
            Assert.False(modules.FinanceModuleAvailable);
            Assert.True(modules.StoresModuleAvailable && modules.BasicModuleAvailable);
            Assert.False(modules.CheckModuleAvailable(LicencyModules.Stores | LicencyModules.Finance));

            var licence = LicencyModules.Basic | LicencyModules.Stores | LicencyModules.TPV;
            // The default description leaves Basic out and joins with "; ". Passing null and a
            // separator lists Basic too.
            Assert.Equal(R.Modules_Stores + "; " + R.Modules_TPV, licence.ToDescriptionString());
            Assert.Equal(R.Modules_Basic + ", " + R.Modules_Stores + ", " + R.Modules_TPV, licence.ToDescriptionString(null, ", "));
            // A resource key that does not exist comes back wrapped in double brackets instead of
            // failing.
            Assert.Equal("[[No_Such_Key]]", new LocalizedDescriptionAttribute("No_Such_Key", typeof(R)).Description);
            Assert.Equal(string.Empty, CalendarDayKind.Working.Translate());
        }

        [Fact]
        public void EnumReferencesAndAttributes()
        {
            Assert.Equal("C", NoteType.SalesDeliveryNote.ToReference());
            // OrdenFabricacion has no reference code, so AnyReference is false and ToReference
            // throws.
            Assert.False(NoteType.OrdenFabricacion.AnyReference());
            Assert.Throws<NotImplementedException>(() => NoteType.OrdenFabricacion.ToReference());
            Assert.Equal("shop", Channel.Shop.ToReferenceName());
            // Reference names are matched ignoring case.
            Assert.Equal(Channel.Web, Convert.ReferenceNameToEnum<Channel>("WEB"));
            Assert.False(Convert.ContainsReferenceNameInEnum<Channel>("phone"));
            Assert.Throws<NotImplementedException>(() => Channel.Phone.ToReferenceName());
            // With the String value type, the member name itself is parsed.
            Assert.Equal(Channel.Shop, Convert.PropertyValueFromEnumValueTypeAttribute(typeof(NoteRow).GetProperty("ChannelName"), "Shop"));
            Assert.Equal(PropertyDocumentType.Supplier, PortfolioMovementOrigin.AddSupplierPayment.ToPropertyDocument());
            Assert.Throws<NotImplementedException>(() => PortfolioMovementOrigin.Unknown.ToPropertyDocument());

            // The attribute is found from an instance and from the type alike.
            Assert.Equal("Etiqueta", new ListingGroup().GetAttributeFrom<ColumnAttribute>("Text").Name);
            Assert.NotNull(typeof(ListingGroup).GetAttributeFrom<NotMappedAttribute>("Field"));
            // Alias numbers are one-based and two digits: index 0 gives "01" and index 9 gives
            // "10".
            Assert.Equal(string.Format(R.Alias_Expression, "01"), ListingExpression.GetAlias(0));
            Assert.Equal(string.Format(R.Alias_Expression, "10"), ListingExpression.GetAlias(9));

            var row = new NoteRow { Remarks = "too long" };
            // With false the length error does not throw, but with true it throws a message
            // starting with "- ". A missing Required value throws even with false.
            row.ValidateDataAnnotations(false);
            var ex = Assert.Throws<ModelException>(() => row.ValidateDataAnnotations(true));
            Assert.StartsWith("- ", ex.Message);
            row.Remarks = null;
            Assert.Throws<ModelException>(() => row.ValidateDataAnnotations(false));
        }

        [Fact]
        public void ModelsMapToDataFieldsAndBack()
        {
            var model = new NoteRow { Id = 7, Status = NoteStatus.AcceptedClosed, Type = NoteType.SalesDeliveryNote, Channel = Channel.Shop, Date = new DateTime(2024, 3, 15, 10, 30, 0), Display = "x" };
            var data = new Models.Data { Table = "Notas" };
            // Each enum is stored as its EnumValueType says: reference value "AC", numeric value 2
            // and reference name "shop". The Date data type drops the time of day, and field
            // lookup ignores case, as "tipo" shows.
            data.SetValuesFromModel(model);
            Assert.True(data["Id"].IsKey);
            Assert.Equal("AC", data["Estado"].Value);
            Assert.Equal(2, data["tipo"].Value);
            Assert.Equal("shop", data["Canal"].Value);
            Assert.Equal(new DateTime(2024, 3, 15), data["Fecha"].Value);
            Assert.False(data.Contains("Display"));

            // These values come in forms other than those the mapping writes: a long for the
            // numeric enum, an upper-case reference name and a date string.
            data.Fields.SetFieldValue("Estado", "PF");
            data.Fields.SetFieldValue("Tipo", 5L);
            data.Fields.SetFieldValue("Canal", "WEB");
            data.Fields.SetFieldValue("Fecha", "2024-04-01 18:00:00");
            data.Fields.SetFieldValue("Id", DBNull.Value);
            var back = new NoteRow { Id = 1 };
            // DBNull resets Id to 0 over its earlier 1, and the date string is parsed with its
            // time dropped.
            data.SetValuesToModel(back);
            Assert.Equal(0, back.Id);
            Assert.Equal(NoteStatus.ReadyToInvoice, back.Status);
            Assert.Equal(NoteType.PurchaseDeliveryNote, back.Type);
            Assert.Equal(Channel.Web, back.Channel);
            Assert.Equal(new DateTime(2024, 4, 1), back.Date);

            // With a mapped column missing from the data, reading back into a model throws
            // ModelException.
            data.Fields.Remove(data.Fields.FindField("Notas"));
            Assert.Throws<ModelException>(() => data.SetValuesToModel(new NoteRow()));
            Assert.Throws<ModelException>(() => new Models.Data().SetValuesFromModel(new Unmapped()));
        }

        [Fact]
        public void ParametersDictionaryIgnoresCaseBothWays()
        {
            var parameters = new ParametersDictionary { { "CodCliente", "C1" }, { "Importe", 10m } };
            Assert.Equal("C1", parameters["codcliente"]);
            // The field list keeps insertion order and the original spelling of the names.
            var fields = parameters.ToDataFieldList();
            Assert.Equal(new[] { "CodCliente", "Importe" }, fields.ConvertAll(f => f.Field).ToArray());
            Assert.Equal(10m, fields.GetFieldValue("IMPORTE"));
            Assert.Equal(10m, fields.ToParametersDictionary()["importe"]);
            // A null dictionary gives an empty list rather than throwing.
            Assert.Empty(((ParametersDictionary)null).ToDataFieldList());
            // Two names that differ only in case collide when turned back into a dictionary, which
            // throws ArgumentException.
            fields.Add(new DataField("CODCLIENTE", "C2", false));
            Assert.Throws<ArgumentException>(() => fields.ToParametersDictionary());
        }

        [Fact]
        public void DataSetsRoundTripThroughJsonWithTheirTypes()
        {
            var set = new DataSet("Ventas");
            var table = set.Tables.Add("Notas");
            table.Columns.Add("Id", typeof(int));
            table.Columns.Add("Cliente", typeof(string));
            table.Columns.Add("Fecha", typeof(DateTime));
            table.Columns.Add("Total", typeof(decimal));
            table.Rows.Add(1, "C1", new DateTime(2024, 3, 15, 10, 30, 0), 12.5m);
            table.Rows.Add(2, DBNull.Value, DBNull.Value, 0m);
            table.Rows.Add(3, "gone", DBNull.Value, 1m);
            // AcceptChanges first means the later Delete marks the row as Deleted instead of
            // removing it. The converter must therefore leave deleted rows out itself, and only 2
            // of the 3 rows come back.
            table.AcceptChanges();
            table.Rows[2].Delete();

            var converter = new JsonDataSetConverter();
            var json = JsonConvert.SerializeObject(set, converter);
            var copy = JsonConvert.DeserializeObject<DataSet>(json, converter);

            Assert.Equal("Ventas", copy.DataSetName);
            var notes = copy.Tables["Notas"];
            // Column types survive the round trip, so decimal stays decimal, and exact times and
            // DBNull values are kept.
            Assert.Equal(typeof(decimal), notes.Columns["Total"].DataType);
            Assert.Equal(2, notes.Rows.Count);
            Assert.Equal(new DateTime(2024, 3, 15, 10, 30, 0), notes.Rows[0]["Fecha"]);
            Assert.Equal(12.5m, notes.Rows[0]["Total"]);
            Assert.Equal(DBNull.Value, notes.Rows[1]["Cliente"]);

            // JSON with a name and no tables gives an empty set carrying that name.
            var empty = JsonConvert.DeserializeObject<DataSet>("{\"DataSetName\":\"Solo\"}", converter);
            Assert.Equal("Solo", empty.DataSetName);
            Assert.Empty(empty.Tables);
        }
    }
}
