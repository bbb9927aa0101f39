/*
 * Exercises the V4NET wrappers end to end: a connection runs SQL on a live MariaDB server, and
 * reports lay a local in-memory table's query rows out in pages. Each ReportTests test gets a
 * fresh database with a 25-row Orders table and a two-line project file, which Dispose releases.
 */
using System;
using System.IO;
using System.Linq;
using V4NET;
using Xunit;

// The server is the MariaDB that test.sh starts, with its user v4net and database v4net.
public unsafe class ConnectionTests
{
	[Fact]
	public void AConnectionCreatesFillsAndReadsBackATable()
	{
		Valentina.InitClient();
		using VConnection server = new VConnection("127.0.0.1", "v4net", "v4net", 3306, 10, "Database=v4net");
		server.SqlExecute("DROP TABLE IF EXISTS Fruit");
		server.SqlExecute("CREATE TABLE Fruit (Name VARCHAR(20), Price INT)");
		// The server binds with ? placeholders, and the returned count is the number of rows
		// inserted.
		Assert.Equal(1u, server.SqlExecute("INSERT INTO Fruit VALUES (?, ?)", new object[] { "apple", 3 }));
		Assert.Equal(2u, server.SqlExecute("INSERT INTO Fruit VALUES ('pear', 4), ('plum', 5)"));
		// Only pear and plum cost more than 3, so ordering by name puts pear first.
		fbl.vsql.I_Cursor *rows = ((VCursor)server.SqlSelect("SELECT Name FROM Fruit WHERE Price > 3 ORDER BY Name")).__getInternalPointer();
		Assert.Equal(2, rows->RecordCount);
		Assert.Equal("pear", rows->Value(0, "Name"));
		Assert.Equal(2u, ((VQueryResult)server.SqlQuery("UPDATE Fruit SET Price = 1 WHERE Price > 3")).__getInternalPointer()->Affected);
	}

	[Fact]
	public void ARefusedLoginReachesTheCallerAsVException()
	{
		Valentina.InitClient();
		// 1045 is the server's access-denied error, carried through as ErrorCode.
		Assert.Equal(1045, Assert.Throws<VException>(() => new VConnection("127.0.0.1", "v4net", "wrong", 3306, 10, "")).ErrorCode);
	}
}

public class ReportTests : IDisposable
{
	readonly VDatabase mDb = new VDatabase();
	readonly string mPath = Path.GetTempFileName();
	readonly VProject mProject;

	public ReportTests()
	{
		mDb.CreateTable("Orders").CreateStringField("Item", 20);
		for (int i = 1; i <= 25; i++)
			mDb.SqlExecute("INSERT INTO Orders (Item) VALUES (:1)", new object[] { "item" + i });
		// Customers is report index 0 and Orders is index 1.
		File.WriteAllText(mPath, "Customers\nOrders\n");
		mProject = new VProject(mPath);
	}

	public void Dispose() { mProject.Dispose(); mDb.Dispose(); }

	[Fact]
	public void AReportPrintsTheRowsOfItsQueryInPages()
	{
		IVReport report = mProject.MakeNewReport("Orders", mDb, "SELECT RecID, Item FROM Orders");
		string text = report.PrintToBuffer(EVReportPrintType.kText);
		Assert.StartsWith("Orders, page 1\nRecID\tItem\n1\titem1\n", text);
		// 25 rows at ten a page make three pages, so page 3 holds rows 21 to 25.
		Assert.EndsWith("Orders, page 3\nRecID\tItem\n21\titem21\n22\titem22\n23\titem23\n24\titem24\n25\titem25\n", text);
		report.PrintToDisk(mPath, EVReportPrintType.kHTML);
		Assert.Contains("<tr><td>25</td><td>item25</td></tr>", File.ReadAllText(mPath));
	}

	[Fact]
	public void AReportByIndexPrintsThePagesAsked()
	{
		// Index 1 names Orders, and printing pages 2 to 2 yields only rows 11 to 20.
		string page2 = mProject.MakeNewReport(1u, mDb, "SELECT Item FROM Orders").PrintToBuffer(EVReportPrintType.kText, 2, 2);
		Assert.Equal("Orders, page 2\nItem\n" + string.Concat(Enumerable.Range(11, 10).Select(i => $"item{i}\n")), page2);
	}

	[Fact]
	public void AnUnknownReportReachesTheCallerAsVException()
	{
		// Invoices is not listed in the project file.
		Assert.Throws<VException>(() => mProject.MakeNewReport("Invoices", mDb, "SELECT Item FROM Orders"));
	}
}
