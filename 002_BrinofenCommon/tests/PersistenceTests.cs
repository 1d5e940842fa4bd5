/*
 * Runs NHibernate mapping, units of work, repositories and the aggregate purge against the test
 * database. One session factory is built by the first test instance and kept in a static field for
 * later ones. Each instance gets its own UnitOfWorkManager and a random section name, so the rows
 * it writes can be found without touching others. The purge test creates its own tables named
 * after that section.
 */
using System;
using System.Data;
using System.Linq;
using Brinofen.Common.Aggregation;
using Brinofen.Common.Data;
using Brinofen.Common.Data.UserConventions;
using Brinofen.Common.Enums;
using Brinofen.Common.Interfaces.Model;
using Brinofen.Common.Map;
using Brinofen.Common.Persistence;
using Brinofen.Common.Persistence.Enums;
using Brinofen.Common.Repository;
using NHibernate;
using RENVATEC.Utilities;
using Xunit;

namespace Brinofen.Common.Tests
{
    /// <summary>NHibernate units of work and repositories, and aggregate purges, through the stand-in.</summary>
    public class PersistenceTests
    {
        private static ISessionFactory _factory;
        private readonly UnitOfWorkManager _manager;
        /// <summary>
        /// "S" plus 10 hex characters, giving an 11-character section unique to this instance.
        /// </summary>
        private readonly string _section = "S" + Guid.NewGuid().ToString("N").Substring(0, 10);

        public PersistenceTests()
        {
            // Must run before the factory is built, so the connection-string setting is in place.
            TestDatabase.UseSettings();
            _factory = _factory ?? new SessionFactoryManager().CreateSessionFactory(new[] { typeof(TablePurgeInfoMap).Assembly });
            _manager = new UnitOfWorkManager(_factory, new UnitOfWorkThreadStaticStorage());
        }

        /// <summary>
        /// An empty subclass gives the tests an instance on which to call
        /// BaseAggregationRepository's Purge.
        /// </summary>
        private class Aggregation : BaseAggregationRepository { }

        /// <summary>
        /// Lets a test request cancellation and read the last status message the purge set.
        /// </summary>
        private class Controller : ITaskController
        {
            public bool Cancel;
            public string Status;
            public bool IsCancelled() { return Cancel; }
            public void SetStatusMsg(string message) { Status = message; }
        }

        /// <summary>
        /// Unknown is the first value, so it is 0.
        /// </summary>
        public enum Colour { Unknown, Red }

        [Fact]
        public void StringEnumType_reads_the_NULL_it_writes_for_Unknown_back_as_Unknown()
        {
            var table = new DataTable();
            table.Columns.Add("C");
            // One row holding DBNull in column "C"; the reader is positioned on it before
            // NullSafeGet.
            table.Rows.Add(DBNull.Value);
            var reader = table.CreateDataReader();
            reader.Read();
            Assert.Equal(Colour.Unknown, new StringEnumType<Colour>().NullSafeGet(reader, new[] { "C" }, null, null));
        }

        [Fact]
        public void UnitsOfWorkSaveReadAndDeleteThroughTheRepositories()
        {
            var info = new TablePurgeInfo { Section = _section, TableName = "tbA", PurgeTableName = "tbAPurge", WeeksToRetain = 4 };
            // A Required unit needs the explicit Commit to store the row.
            using (var uow = _manager.CreateUnitOfWork(UnitOfWorkCommit.Required))
            {
                new Repository<TablePurgeInfo>(_manager).Save(info);
                uow.Commit();
            }
            using (_manager.CreateUnitOfWork(UnitOfWorkCommit.Never))
            {
                var read = new Repository<TablePurgeInfo>(_manager).GetById(info.Id);
                Assert.Equal("tbAPurge", read.PurgeTableName);
                // Opening a Required unit nested inside a Never unit must throw
                // InvalidOperationException.
                Assert.Throws<InvalidOperationException>(() => _manager.CurrentUnitOfWork.CreateNestedUnitOfWork(UnitOfWorkCommit.Required));
            }
            using (var session = _factory.OpenSession())
            {
                var repository = new TablePurgeInfoRepository(session);
                // Results of the Forecasting lookup and a direct query on this instance's section
                // are combined, then the row is picked by id wherever it appears.
                Assert.Equal(4, repository.GetBySection(TablePurgeInfoSection.Forecasting).Concat(
                    session.QueryOver<TablePurgeInfo>().Where(x => x.Section == _section).List()).Single(x => x.Id == info.Id).WeeksToRetain);
                repository.Delete(session.Get<TablePurgeInfo>(info.Id));
            }
            // A count over a separate connection confirms the repository's delete reached the
            // table once the session closed.
            Assert.Equal(0, Convert.ToInt32(TestDatabase.Scalar("SELECT count(*) FROM tbTablePurgeInfo WHERE Section = @p0", _section)));
        }

        [Fact]
        public void PurgeKeepsTheRetainedWeeksAndMonthsOfEachTable()
        {
            var weekly = "tbAggW" + _section;
            var monthly = "tbAggM" + _section;
            foreach (var table in new[] { weekly, monthly, weekly + "P" })
            {
                // Scalar also runs DDL here; its result is ignored.
                TestDatabase.Scalar("CREATE TABLE " + table + " (AggregateDate timestamp, Amount int)");
                // Each table gets a row dated 20 weeks ago with Amount 1 and a current row with
                // Amount 2.
                TestDatabase.Scalar("INSERT INTO " + table + " VALUES (now() - interval '20 weeks', 1), (now(), 2)");
            }
            // The weekly table keeps 8 weeks and names weekly + "P" as its purge table. The
            // monthly table keeps 2 months and has no purge table.
            TestDatabase.Scalar("INSERT INTO tbTablePurgeInfo (Section, TableName, PurgeTableName, WeeksToRetain, MonthsToRetain) VALUES ('Forecasting', @p0, @p1, 8, 0), ('Forecasting', @p2, NULL, 0, 2)", weekly, weekly + "P", monthly);
            try
            {
                var controller = new Controller { Cancel = true };
                using (var session = _factory.OpenSession())
                {
                    // With Cancel set, the first purge is expected to delete nothing, as the next
                    // assertion checks.
                    new Aggregation().Purge(controller, new TablePurgeInfoRepository(session), TablePurgeInfoSection.Forecasting);
                    Assert.Equal(2, Convert.ToInt32(TestDatabase.Scalar("SELECT count(*) FROM " + weekly)));

                    controller.Cancel = false;
                    new Aggregation().Purge(controller, new TablePurgeInfoRepository(session), TablePurgeInfoSection.Forecasting);
                }
                foreach (var table in new[] { weekly, monthly })
                    Assert.Equal(2, Convert.ToInt32(TestDatabase.Scalar("SELECT sum(Amount) FROM " + table)));
                // The weekly table's purge table, which started with two rows of its own, is
                // expected to end empty.
                Assert.Equal(0, Convert.ToInt32(TestDatabase.Scalar("SELECT count(*) FROM " + weekly + "P")));
                Assert.StartsWith("Purging", controller.Status);
            }
            finally
            {
                // Removes this test's purge-info rows so later Forecasting purges do not pick them
                // up.
                TestDatabase.Scalar("DELETE FROM tbTablePurgeInfo WHERE TableName IN (@p0, @p1)", weekly, monthly);
            }
        }
    }
}
