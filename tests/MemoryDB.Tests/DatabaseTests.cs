/*
 * Builds a small in-memory database of accounts and balances with NewDb and checks its fluent
 * query builder: filters, inner and left joins, sums with and without grouping, TOP and DISTINCT,
 * the XML round trip of a result set, and the dropping of indexes when memory use is high. Each
 * test gets its own Database from NewDb. The only state shared between tests is the "DroppedIndex"
 * value that the memory test reads from the AppDomain. Rows turns a result set into arrays of
 * values, so one Assert.Equal compares a whole result, row order included.
 */
using System;
using System.Linq;
using Sage.BI.Data.MemoryDB;
using Sage.BI.Diagnostics;
using Xunit;

namespace MemoryDB.Tests
{
    // One class: Database keeps its "DroppedIndex" flag in the AppDomain, so these run one at a time.
    public class DatabaseTests
    {
        // What 031 will hand over: memory use in percent, here set by the test.
        private class MemInfo : IMemoryInfo
        {
            /// <summary>
            /// Public and mutable so a test can change the reported memory use between queries; the
            /// Database holding this object sees whatever value it has when it asks.
            /// </summary>
            public long Percent;
            public long GetPercentageOfMaxRamUsed() { return Percent; }
        }

        /// <summary>
        /// Four accounts split across companies C1 and C2, and four balances. Account 1000 has two
        /// years and account 4000 has none, which the join, sum and left-join expectations depend
        /// on.
        /// </summary>
        private static Database NewDb(MemInfo mem)
        {
            var db = new Database(mem);
            var acc = db.AddTable("Accounts", new[] { "Acc", "Desc", "Company" }, new[] { typeof(string), typeof(string), typeof(string) });
            acc.AddRow(new object[] { "1000", "Cash", "C1" });
            acc.AddRow(new object[] { "2000", "Bank", "C1" });
            acc.AddRow(new object[] { "3000", "Sales", "C2" });
            acc.AddRow(new object[] { "4000", "Costs", "C2" });
            // Amount is typed double, so the sums come back as doubles such as 15.0 and 42.5.
            var bal = db.AddTable("Balances", new[] { "Acc", "Year", "Amount" }, new[] { typeof(string), typeof(string), typeof(double) });
            bal.AddRow(new object[] { "1000", "2024", 10.0 });
            bal.AddRow(new object[] { "1000", "2023", 5.0 });
            bal.AddRow(new object[] { "2000", "2024", 20.0 });
            bal.AddRow(new object[] { "3000", "2024", 7.5 });
            return db;
        }

        private static object[][] Rows(IResultSet rs)
        {
            // Keeps row order and value order, so Assert.Equal compares results by position.
            return rs.Rows.Select(r => r.Values).ToArray();
        }

        [Fact]
        public void Select_FiltersAndJoins()
        {
            var db = NewDb(new MemInfo());

            // The filter value is lower-case "c2" while the data holds "C2", so the two expected
            // rows show that EQUALSTO matches strings regardless of case.
            var eq = db.SELECT.COLUMN("Desc").FROM("Accounts").WHERE.COLUMN("Company").EQUALSTO("c2").Execute();
            Assert.Equal(new[] { new object[] { "Sales" }, new object[] { "Costs" } }, Rows(eq));

            // IN admits both companies, then AND narrows the result to Desc "Sales", leaving only
            // account 3000.
            var inAnd = db.SELECT.COLUMN("Acc").FROM("Accounts").WHERE.COLUMN("Company").IN(new object[] { "C1", "C2" }).AND.COLUMN("Desc").EQUALSTO("Sales").Execute();
            Assert.Equal(new[] { new object[] { "3000" } }, Rows(inAnd));

            // Only 2024 balances pass the WHERE, so the 2023 row of account 1000 drops out, and
            // account 4000 has no balance to join; three rows remain, in insertion order.
            var inner = db.SELECT.COLUMN("Accounts", "Desc").COLUMN("Balances", "Amount").FROM("Accounts")
                .INNERJOIN("Balances").ON.COLUMN("Accounts", "Acc").EQUALSTO.COLUMN("Balances", "Acc")
                .WHERE.COLUMN("Balances", "Year").EQUALSTO("2024").Execute();
            Assert.Equal(new[] { new object[] { "Cash", 10.0 }, new object[] { "Bank", 20.0 }, new object[] { "Sales", 7.5 } }, Rows(inner));

            // LEFT JOIN keeps the account without balances, with null in the joined column.
            var left = db.SELECT.COLUMN("Accounts", "Acc").COLUMN("Balances", "Amount").FROM("Accounts")
                .LEFTJOIN("Balances").ON.COLUMN("Accounts", "Acc").EQUALSTO.COLUMN("Balances", "Acc").Execute();
            // Account 1000 appears once per balance, 2024 before 2023, following the order the
            // balances were added.
            Assert.Equal(new[] { new object[] { "1000", 10.0 }, new object[] { "1000", 5.0 }, new object[] { "2000", 20.0 },
                new object[] { "3000", 7.5 }, new object[] { "4000", null } }, Rows(left));
        }

        [Fact]
        public void Sum_WithAndWithoutGroupBy()
        {
            var db = NewDb(new MemInfo());

            // Account 1000 has two balances: 10.0 + 5.0 = 15.0. A SUM with no GROUPBY yields a
            // single row.
            var total = db.SELECT.SUM("Amount").FROM("Balances").WHERE.COLUMN("Acc").EQUALSTO("1000").Execute();
            Assert.Equal(15.0, total.Rows.Single().Values[0]);
            // All four balances: 10 + 5 + 20 + 7.5 = 42.5.
            Assert.Equal(42.5, db.SELECT.SUM("Amount").FROM("Balances").Execute().Rows.Single().Values[0]);
            var byAcc = db.SELECT.COLUMN("Acc").SUM("Amount").FROM("Balances").GROUPBY.COLUMN("Acc").Execute();
            Assert.Equal(new[] { new object[] { "1000", 15.0 }, new object[] { "2000", 20.0 }, new object[] { "3000", 7.5 } }, Rows(byAcc));

            // Both years pass, so C1 = 10 + 5 + 20 = 35.0 and C2 = 7.5; account 4000 joins no
            // balance and adds nothing.
            var grouped = db.SELECT.COLUMN("Accounts", "Company").SUM("Balances", "Amount").FROM("Accounts")
                .INNERJOIN("Balances").ON.COLUMN("Accounts", "Acc").EQUALSTO.COLUMN("Balances", "Acc")
                .WHERE.COLUMN("Balances", "Year").IN(new object[] { "2023", "2024" })
                .GROUPBY.COLUMN("Accounts", "Company").Execute();
            // The grouped column keeps its bare name, while the summed column is named
            // SUM(table.column).
            Assert.Equal(new[] { "Company", "SUM(Balances.Amount)" }, grouped.ColumnNames);
            Assert.Equal(new[] { new object[] { "C1", 35.0 }, new object[] { "C2", 7.5 } }, Rows(grouped));

            // As in SQL, a selected column that is neither grouped nor summed is refused.
            var ex = Assert.Throws<Exception>(() => db.SELECT.COLUMN("Accounts", "Company").COLUMN("Accounts", "Desc").FROM("Accounts")
                .INNERJOIN("Balances").ON.COLUMN("Accounts", "Acc").EQUALSTO.COLUMN("Balances", "Acc")
                .WHERE.COLUMN("Balances", "Year").EQUALSTO("2024").GROUPBY.COLUMN("Accounts", "Company").Execute());
            // The error message must name the column that is neither grouped nor summed.
            Assert.Contains("Desc", ex.Message);
        }

        [Fact]
        public void TopAndDistinct()
        {
            var db = NewDb(new MemInfo());

            // DISTINCT keeps values in the order first seen, C1 then C2.
            Assert.Equal(new[] { new object[] { "C1" }, new object[] { "C2" } }, Rows(db.SELECT.DISTINCT.COLUMN("Company").FROM("Accounts").Execute()));
            // TOP(3) over the four balance rows returns three.
            Assert.Equal(3, db.SELECT.TOP(3).COLUMN("Acc").FROM("Balances").Execute().Rows.Count);
            // TOP counts the rows kept after duplicates are dropped.
            Assert.Equal(new[] { new object[] { "1000" }, new object[] { "2000" } }, Rows(db.SELECT.DISTINCT.TOP(2).COLUMN("Acc").FROM("Balances").Execute()));
        }

        [Fact]
        public void Serializer_RoundTripKeepsNulls()
        {
            // Row one has a null in the middle and a double at the end; row two has an empty
            // string and a trailing null, so null is checked in two positions.
            var rs = new Factory().NewResultSet(new[] { "Acc", "Desc", "Amount" });
            rs.AddRow(new object[] { "1000", null, 10.5 });
            rs.AddRow(new object[] { "2000", "", null });

            var back = Serializer.DeserializeXMLToResultSet(Serializer.SerializeResultSetToXML(rs));

            // Column names and their order survive serialization.
            Assert.Equal(rs.ColumnNames, back.ColumnNames);
            // Values come back as text; null and the empty string stay apart.
            Assert.Equal(new[] { new object[] { "1000", null, 10.5.ToString() }, new object[] { "2000", "", null } }, Rows(back));
        }

        [Fact]
        public void Index_IsDroppedWhenMemoryThresholdIsPassed()
        {
            // Memory use starts at 10%, below both thresholds, so the first WHERE queries on new
            // columns build indexes without dropping any.
            var mem = new MemInfo { Percent = 10 };
            var db = NewDb(mem);
            var warnings = 0;
            // Counts the warnings; the later asserts expect exactly one, raised only at 80%.
            db.AboveThresholdWarning += () => warnings++;

            db.SELECT.COLUMN("Acc").FROM("Accounts").WHERE.COLUMN("Company").EQUALSTO("C1").Execute();
            db.SELECT.COLUMN("Acc").FROM("Accounts").WHERE.COLUMN("Desc").EQUALSTO("Cash").Execute();
            // The stored value must be a boxed int for Assert.Equal to accept it as equal to the
            // literal 0.
            Assert.Equal(0, AppDomain.CurrentDomain.GetData("DroppedIndex"));

            // Above the 50% reclaim threshold the next new index first drops an older one.
            mem.Percent = 60;
            // Year of Balances has not been filtered on before, so at 60% this query drops one
            // older index first; 60 is below the maximum, so the counter stays at zero.
            db.SELECT.COLUMN("Acc").FROM("Balances").WHERE.COLUMN("Year").EQUALSTO("2024").Execute();
            Assert.Equal(1, AppDomain.CurrentDomain.GetData("DroppedIndex"));
            Assert.Equal(0, warnings);

            // Above the 70% maximum a new index raises the warning; a dropped index is rebuilt on use.
            mem.Percent = 80;
            // Whichever index was dropped, the query must still find both C2 accounts, and
            // building an index at 80% raises the warning exactly once.
            var rs = db.SELECT.COLUMN("Desc").FROM("Accounts").WHERE.COLUMN("Company").EQUALSTO("C2").Execute();
            Assert.Equal(2, rs.Rows.Count);
            Assert.Equal(1, warnings);
        }
    }
}
