using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Objects;
using System.Data.SqlClient;
using System.Linq;
using Xunit;

namespace SqlServerStandIn.Tests
{
    /// <summary>One fresh database per test class run, made through the stand-in itself.</summary>
    public class Database : IDisposable
    {
        public readonly string Name = "StandIn_" + Guid.NewGuid().ToString("N").Substring(0, 8);
        public static string Server => Environment.GetEnvironmentVariable("MDT_SQLSERVER") ?? "127.0.0.1,14330";
        public string ConnectionString => $"Data Source={Server};Initial Catalog={Name};User id=sa;password=x";

        public Database()
        {
            using (var c = new SqlConnection($"Data Source={Server};Initial Catalog=master;User id=sa;password=x"))
            {
                c.Open();
                new SqlCommand($"CREATE DATABASE [{Name}]", c).ExecuteNonQuery();
            }
        }

        public SqlConnection Open() { var c = new SqlConnection(ConnectionString); c.Open(); return c; }

        public void Dispose()
        {
            SqlConnection.ClearAllPools();
            using (var c = new SqlConnection($"Data Source={Server};Initial Catalog=master;User id=sa;password=x"))
            {
                c.Open();
                new SqlCommand($"DROP DATABASE [{Name}]", c).ExecuteNonQuery();
            }
        }
    }

    public class StandInTests : IClassFixture<Database>
    {
        readonly Database db;
        public StandInTests(Database db) { this.db = db; }

        static int Exec(SqlConnection c, string sql, SqlTransaction tx = null) => new SqlCommand(sql, c, tx).ExecuteNonQuery();

        [Fact]
        public void ColumnTypesComeBackAsSqlServerTypes()
        {
            using (var c = db.Open())
            {
                Exec(c, "CREATE TABLE [dbo].[Typed]([ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [Big] [bigint] NULL, [Small] [smallint] NULL, [Tiny] [tinyint] NULL, " +
                    "[Flag] [bit] NOT NULL, [Name] [nvarchar](50) NULL, [Notes] [nvarchar](max) NULL, [Code] varchar(10) NULL, [At] [datetime] NULL, [At2] datetime2(7) NULL, " +
                    "[G] [uniqueidentifier] NULL, [Amount] [decimal](10, 2) NULL, [F] [float] NULL)");
                var g = Guid.NewGuid(); var at = new DateTime(2012, 3, 4, 5, 6, 7);
                var ins = new SqlCommand("INSERT INTO dbo.Typed (Big, Small, Tiny, Flag, Name, Notes, Code, At, At2, G, Amount, F) VALUES (@b, @s, @t, @f, @n, @no, @c, @a, @a2, @g, @m, @x)", c);
                ins.Parameters.AddWithValue("@b", 1L << 40); ins.Parameters.AddWithValue("@s", (short)-3); ins.Parameters.AddWithValue("@t", (byte)200);
                ins.Parameters.AddWithValue("@f", true); ins.Parameters.AddWithValue("@n", "Zoë"); ins.Parameters.AddWithValue("@no", new string('x', 6000));
                ins.Parameters.AddWithValue("@c", "abc"); ins.Parameters.AddWithValue("@a", at); ins.Parameters.Add("@a2", SqlDbType.DateTime2).Value = at.AddTicks(1234560);
                ins.Parameters.AddWithValue("@g", g); ins.Parameters.AddWithValue("@m", 12.345m); ins.Parameters.AddWithValue("@x", 0.25);
                Assert.Equal(1, ins.ExecuteNonQuery());
                using (var r = new SqlCommand("SELECT TOP (1) ID, Big, Small, Tiny, Flag, Name, Notes, Code, At, At2, G, Amount, F FROM [dbo].[Typed] WHERE Flag = 1", c).ExecuteReader())
                {
                    Assert.True(r.Read());
                    Assert.Equal(1, r.GetInt32(0)); Assert.Equal(1L << 40, r.GetInt64(1)); Assert.Equal((short)-3, r.GetInt16(2)); Assert.Equal((byte)200, r.GetByte(3));
                    Assert.True(r.GetBoolean(4)); Assert.Equal("Zoë", r.GetString(5)); Assert.Equal(6000, r.GetString(6).Length); Assert.Equal("abc", r.GetString(7));
                    Assert.Equal(at, r.GetDateTime(8)); Assert.Equal(at.AddTicks(1234560), r.GetDateTime(9)); Assert.Equal(g, r.GetGuid(10));
                    Assert.Equal(12.35m, r.GetDecimal(11)); Assert.Equal(0.25, r.GetDouble(12));
                    Assert.False(r.Read());
                }
                Assert.Equal(1, new SqlCommand("SELECT COUNT(*) FROM dbo.Typed WHERE Name LIKE N'zo%'", c).ExecuteScalar());
            }
        }

        [Fact]
        public void TinyintKeepsItsTypeThroughUnionCastAndSubquery()
        {
            using (var c = db.Open())
            {
                Exec(c, "CREATE TABLE [dbo].[Masks]([ID] [int] NOT NULL, [Mask] [tinyint] NULL, [Small] [smallint] NULL)");
                Exec(c, "INSERT INTO dbo.Masks VALUES (1, 7, 2)");
                using (var r = new SqlCommand("SELECT u.Mask, u.Small, CAST(u.ID AS tinyint) AS T FROM (SELECT Mask, Small, ID FROM dbo.Masks " +
                    "UNION ALL SELECT CAST(NULL AS tinyint), Small, ID FROM dbo.Masks) AS u ORDER BY u.Mask", c).ExecuteReader())
                {
                    Assert.Equal(new[] { typeof(byte), typeof(short), typeof(byte) }, new[] { r.GetFieldType(0), r.GetFieldType(1), r.GetFieldType(2) });
                    Assert.True(r.Read() && r.IsDBNull(0) && r.Read());
                    Assert.Equal((byte)7, r.GetByte(0)); Assert.Equal((short)2, r.GetInt16(1)); Assert.Equal((byte)1, r.GetByte(2));
                }
            }
        }

        [Fact]
        public void RowCountsAreTrueAndErrorsBecomeSqlExceptions()
        {
            using (var c = db.Open())
            {
                Exec(c, "CREATE TABLE [dbo].[Counted]([ID] [int] NOT NULL, [Name] [nvarchar](50) NULL, CONSTRAINT [PK_Counted] PRIMARY KEY CLUSTERED ([ID] ASC)) ON [PRIMARY]");
                Assert.Equal(3, Exec(c, "INSERT INTO dbo.Counted (ID, Name) VALUES (1, 'a'), (2, 'b'), (3, 'c')"));
                Assert.Equal(2, Exec(c, "UPDATE dbo.Counted SET Name = Name + '!' WHERE ID > 1"));
                Assert.Equal(0, Exec(c, "DELETE dbo.Counted WHERE ID = 99"));
                Assert.Equal(2, new SqlCommand("UPDATE dbo.Counted SET Name = 'x' WHERE ID < 3 SELECT @@ROWCOUNT", c).ExecuteScalar());
                Assert.Equal(3, new SqlCommand("SELECT ID FROM dbo.Counted WHERE Name = N'C!'", c).ExecuteScalar());
                var missing = Assert.Throws<SqlException>(() => Exec(c, "SELECT * FROM dbo.NoSuchTable"));
                Assert.Equal(208, missing.Number);
                Assert.Contains("NoSuchTable", missing.Message);
                Assert.Equal(2627, Assert.Throws<SqlException>(() => Exec(c, "INSERT INTO dbo.Counted (ID) VALUES (1)")).Number);
                using (var tx = c.BeginTransaction())
                {
                    Exec(c, "DELETE FROM dbo.Counted", tx);
                    tx.Rollback();
                }
                Assert.Equal(3, new SqlCommand("SELECT COUNT(*) FROM dbo.Counted", c).ExecuteScalar());
            }
        }

        [Fact]
        public void StoredProcedureRunsItsTextWithParameters()
        {
            using (var c = db.Open())
            {
                Exec(c, "CREATE TABLE [dbo].[Proc]([ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [Name] [nvarchar](50) NULL)");
                Exec(c, "CREATE PROCEDURE [dbo].[AddProc] @Name nvarchar(50), @Suffix nvarchar(10) = N'-x', @NewID int OUTPUT\r\nAS\r\nBEGIN\r\n" +
                    "  SET NOCOUNT ON\r\n  IF EXISTS (SELECT 1 FROM dbo.Proc WHERE Name = @Name + @Suffix) RETURN -1\r\n" +
                    "  INSERT INTO dbo.Proc (Name) VALUES (@Name + @Suffix)\r\n  SET @NewID = SCOPE_IDENTITY()\r\n" +
                    "  SELECT ID, Name FROM dbo.Proc WHERE ID = @NewID\r\n  RETURN 0\r\nEND");
                Func<SqlCommand> call = () =>
                {
                    var p = new SqlCommand("AddProc", c) { CommandType = CommandType.StoredProcedure };
                    p.Parameters.AddWithValue("@Name", "pc");
                    p.Parameters.Add("@NewID", SqlDbType.Int).Direction = ParameterDirection.Output;
                    p.Parameters.Add("@RETURN_VALUE", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
                    return p;
                };
                var first = call();
                using (var r = first.ExecuteReader()) { Assert.True(r.Read()); Assert.Equal("pc-x", r.GetString(1)); }
                Assert.Equal(1, first.Parameters["@NewID"].Value);
                Assert.Equal(0, first.Parameters["@RETURN_VALUE"].Value);
                var again = call(); again.ExecuteNonQuery();
                Assert.Equal(-1, again.Parameters["@RETURN_VALUE"].Value);
                var tsql = new SqlCommand("DECLARE @id int EXEC dbo.AddProc 'other', DEFAULT, @id OUTPUT SELECT @id", c);
                Assert.Equal(2, tsql.ExecuteScalar());
                Assert.Equal(2812, Assert.Throws<SqlException>(() => new SqlCommand("EXEC dbo.NoSuchProc", c).ExecuteNonQuery()).Number);
            }
        }

        [Fact]
        public void DatabasesAreListedCreatedAndSelected()
        {
            using (var c = db.Open())
            {
                Assert.Contains(db.Name, c.GetSchema("Databases").Rows.Cast<DataRow>().Select(r => (string)r["database_name"]));
                var sp = new SqlCommand("sp_databases", c) { CommandType = CommandType.StoredProcedure };
                var names = new List<string>();
                using (var r = sp.ExecuteReader()) while (r.Read()) names.Add(r.GetString(0));
                Assert.Contains(db.Name, names);
                Exec(c, "CREATE TABLE [dbo].[ComputerIdentity]([ID] [int] NOT NULL)");
                Assert.Contains("ComputerIdentity", c.GetSchema("Tables").Rows.Cast<DataRow>().Select(r => (string)r[2]));
                Exec(c, "USE master");
                Assert.Equal("master", c.Database);
            }
        }

        [Fact]
        public void AddedSettingsColumnReachesTheViewAfterRefresh()
        {
            // Settings_Repository.Create: the column is added by dynamic SQL, then the views are refreshed.
            using (var c = db.Open())
            {
                Exec(c, "CREATE TABLE [dbo].[Settings]([Type] [nvarchar](50) NOT NULL, [ID] [int] NOT NULL, [OSInstall] [nvarchar](50) NULL)");
                Exec(c, "CREATE VIEW [dbo].[ComputerSettings] AS SELECT * FROM [dbo].[Settings] WHERE [Type] = 'C'");
                Exec(c, "INSERT INTO [dbo].[Settings] VALUES ('C', 1, 'YES')");
                Exec(c, "IF NOT EXISTS (SELECT * FROM information_schema.COLUMNS WHERE column_name='Extra' AND table_name = 'Settings') BEGIN DECLARE @SQL nvarchar(500) " +
                    "SET @SQL = 'ALTER TABLE [dbo].[Settings] ADD [Extra] [nvarchar] (255) NULL DEFAULT('''')' EXEC(@SQL) " +
                    "SET @SQL = 'UPDATE [dbo].[Settings] SET [Extra] = '''' WHERE [Extra] IS NULL'EXEC(@SQL) End");
                Exec(c, "EXECUTE sp_refreshview N'ComputerSettings';");
                Assert.Equal("", new SqlCommand("SELECT Extra FROM dbo.ComputerSettings WHERE ID = 1", c).ExecuteScalar());
            }
        }
    }

    public class Location { public int ID { get; set; } public string Name { get; set; } public virtual ICollection<Computer> Computers { get; set; } }
    public class Computer
    {
        public int ID { get; set; } public string Name { get; set; } public int LocationID { get; set; } public bool Active { get; set; }
        public DateTime? Created { get; set; } public virtual Location Location { get; set; }
    }
    public class TestEntities : ObjectContext
    {
        public TestEntities(string cs) : base(cs, "TestEntities") { }
        public ObjectSet<Location> Locations => CreateObjectSet<Location>();
        public ObjectSet<Computer> Computers => CreateObjectSet<Computer>();
    }

    public class ObjectContextTests : IClassFixture<Database>
    {
        readonly Database db;
        public ObjectContextTests(Database db) { this.db = db; EntityResources.EntityResourceSupplier.Install(); }

        [Fact]
        public void ObjectContextQueriesPagesIncludesAndSaves()
        {
            using (var c = db.Open())
            {
                new SqlCommand("CREATE TABLE [dbo].[Location]([ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [Name] [nvarchar](50) NULL)", c).ExecuteNonQuery();
                new SqlCommand("CREATE TABLE [dbo].[Computer]([ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [Name] [nvarchar](50) NULL, " +
                    "[LocationID] [int] NOT NULL REFERENCES [dbo].[Location]([ID]), [Active] [bit] NOT NULL, [Created] [datetime] NULL)", c).ExecuteNonQuery();
            }
            // As the program connects: MultipleActiveResultSets, so related rows load while a query is read.
            var cs = "metadata=res://*/Model.csdl|res://*/Model.ssdl|res://*/Model.msl;provider=System.Data.SqlClient;provider connection string=\"" + db.ConnectionString + ";MultipleActiveResultSets=True\"";
            using (var ctx = new TestEntities(cs))
            {
                var l = new Location { Name = "Berlin", Computers = new List<Computer>() };
                for (int i = 0; i < 5; i++) l.Computers.Add(new Computer { Name = "PC" + i, Active = i % 2 == 0, Created = new DateTime(2021, 5, i + 1) });
                ctx.Locations.AddObject(l);
                Assert.Equal(6, ctx.SaveChanges());
                Assert.True(l.ID > 0);
            }
            using (var ctx = new TestEntities(cs))
            {
                var pc3 = ctx.Computers.Where(x => x.Name == "PC3").FirstOrDefault();
                Assert.Equal(new DateTime(2021, 5, 4), pc3.Created);
                Assert.Equal(new[] { "PC1", "PC2" }, ctx.Computers.OrderBy(x => x.Name).Skip(1).Take(2).Select(x => x.Name).ToArray());
                Assert.Equal(5, ctx.Locations.Include("Computers").Single(x => x.Name.StartsWith("Ber")).Computers.Count);
                Assert.Equal(3, ctx.Computers.Count(x => x.Active));
                Assert.Equal("PC0", ctx.Locations.Select(x => new { First = x.Computers.OrderBy(p => p.ID).FirstOrDefault() }).First().First.Name);
                foreach (var l in ctx.Locations) { ctx.LoadProperty(l, x => x.Computers); Assert.Equal(5, l.Computers.Count); }
                pc3.Name = "PC3x";
                ctx.DeleteObject(ctx.Computers.First(x => x.Name == "PC4"));
                Assert.Equal(2, ctx.SaveChanges());
            }
            using (var ctx = new TestEntities(cs))
                Assert.Equal(new[] { "PC0", "PC1", "PC2", "PC3x" }, ctx.Computers.OrderBy(x => x.ID).Select(x => x.Name).ToArray());
        }
    }
}
