/*
 * xUnit tests that pin down how the EntityFramework helpers behave. They cover comparing database
 * rows with model objects by mapped key columns, picking a value from XML conditions on an object
 * graph, and building a parameter map from text. They also cover stamping workorder statuses and
 * setting the SQL Server types assembly name. Each test builds its own inputs from the nested
 * classes and asserts only on what the call returns or changes. The last test alters a static
 * setting on SqlProviderServices that stays in place for the rest of the test process.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity.SqlServer;
using System.IO;
using System.Linq;
using Xunit;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework.Comparing;
using ZalsaLio.EntityFramework.Mapping;
using ZalsaLio.EntityFramework.SqlServerTypes;

namespace ZalsaLio.EntityFramework.Tests
{
    public class EntityFrameworkTests
    {
        /// <summary>
        /// The tests treat MapTo's true flag as marking a key column. With true only on No, rows
        /// pair on str_no, so a differing str_name counts as a change rather than as an add plus a
        /// remove.
        /// </summary>
        public class Model
        {
            [MapTo("str_no", true)] public string No { get; set; }
            [MapTo("str_name")] public string Name { get; set; }
        }

        [Fact]
        public void CompareListSortsRowsIntoAddedChangedAndRemoved()
        {
            // Worked case: database keys 1 and 2 against model keys 1 and 3. Key 3 is only in the
            // model, so it is added; key 2 is only in the database, so it is removed; key 1 is in
            // both with its name changed from a to a2.
            var db = new[] { new ImportedArticle { str_no = "1", str_name = "a" }, new ImportedArticle { str_no = "2", str_name = "b" } };
            var r = Comparer.CompareList(db, new[] { new Model { No = "1", Name = "a2" }, new Model { No = "3", Name = "c" } });
            Assert.Equal("3", r.Added.Single().No);
            Assert.Equal("2", r.Removed.Single().str_no);
            Assert.Equal("a2", r.Changes.Single().Model.Name);
        }

        /// <summary>
        /// Both properties are keys here, so a row matches only when str_no and str_name both
        /// match.
        /// </summary>
        public class NumberAndNameKey
        {
            [MapTo("str_no", true)] public string No { get; set; }
            [MapTo("str_name", true)] public string Name { get; set; }
        }

        [Fact]
        public void CompareListKeepsApartKeysWhoseValuesJoinToTheSameText()
        {
            // The pairs (1, 23) and (12, 3) both join to the text 123. The test expects two
            // distinct keys, one removed and one added, and no change pairing them.
            var db = new[] { new ImportedArticle { str_no = "1", str_name = "23" } };
            var r = Comparer.CompareList(db, new[] { new NumberAndNameKey { No = "12", Name = "3" } });
            Assert.Equal("12", r.Added.Single().No);
            Assert.Equal("1", r.Removed.Single().str_no);
            Assert.Empty(r.Changes);
        }

        public class Order
        {
            public Customer Customer { get; set; }
        }

        public class Customer
        {
            public Address Address { get; set; }
        }

        public class Address
        {
            public string City { get; set; }
        }

        [Fact]
        public void CustomValueMapMatchesAConditionKeyOfThreeSegments()
        {
            // The condition names the path Customer.Address.City, three property steps down from
            // the Order, and the value Oslo. The order's city is Oslo, so FindValue returns the
            // mapping's Value, 7.
            var mappings = new List<CustomValueMap.ValueMapping> { new CustomValueMap.ValueMapping { XML = "<mapping><upsales property=\"Customer.Address.City\" value=\"Oslo\"/></mapping>", Value = 7 } };
            var order = new Order { Customer = new Customer { Address = new Address { City = "Oslo" } } };
            Assert.Equal(7, new CustomValueMap().FindValue("upsales", mappings, order));
        }

        [Fact]
        public void SyncParameterMapTakesLiteralsAndObjectProperties()
        {
            var w = Workorder.Create(1, x => x.ExternalReference = "R1");
            // Each text line is NAME=source. A quoted source is taken as a literal without its
            // quotes. A workorder.property source is read from the object, and the lowercase
            // externalreference still finds ExternalReference. The test expects the C line to add
            // no entry at all.
            var map = SyncParameterMap.GetMappedData("A=\"x\"" + Environment.NewLine + "B=workorder.externalreference" + Environment.NewLine + "C=workorder.Postcode", w);
            Assert.Equal("x", map["A"]);
            Assert.Equal("R1", map["B"]);
            Assert.False(map.ContainsKey("C"));
        }

        [Fact]
        public void SetStatusStampsTheNewStatusOnly()
        {
            // SetStatus records the new status and sets only the stamp for that status, leaving
            // Status0 null. A value outside the enum throws ArgumentOutOfRangeException.
            var w = Workorder.Create(1);
            w.SetStatus(WorkorderStatus.Started);
            Assert.Equal(WorkorderStatus.Started, w.Status);
            Assert.NotNull(w.Status1);
            Assert.Null(w.Status0);
            Assert.Throws<ArgumentOutOfRangeException>(() => w.SetStatus((WorkorderStatus)12345));
        }

        [Fact]
        public void StartGoesOnWithoutNativeSqlServerTypes()
        {
            // Passes the temp directory path. The test expects the call to finish without throwing
            // and to leave a full assembly name, the simple name followed by a comma, in the
            // static SqlProviderServices.SqlServerTypesAssemblyName.
            SqlProviderServicesUtility.SetSqlServerTypesAssemblyName(Path.GetTempPath());
            Assert.StartsWith("Microsoft.SqlServer.Types,", SqlProviderServices.SqlServerTypesAssemblyName);
        }
    }
}
