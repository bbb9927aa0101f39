/*
 * xUnit tests of the local database wrapper; xUnit builds a new instance per test, so each test
 * gets its own Items table whose Code field holds 100%, 1000, 10_0 and 200 as records 1 to 4, and
 * Dispose releases that database.
 */
using System;
using System.IO;
using V4NET;
using Xunit;

// The log and the kernel's client side are shared by the whole process.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public unsafe class DatabaseTests : IDisposable
{
	readonly VDatabase mDb = new VDatabase();
	readonly IVTable mItems;
	readonly IVField mCode;

	public DatabaseTests()
	{
		mItems = mDb.CreateTable("Items");
		mCode = mItems.CreateStringField("Code", 20);
		foreach (string code in new[] { "100%", "1000", "10_0", "200" })
			mDb.SqlExecute("INSERT INTO Items (Code) VALUES (:1)", new object[] { code });
	}

	public void Dispose() { mDb.Dispose(); }

	/// <summary>
	/// Reads a set's record IDs through its kernel pointer; LinkTests reuses it.
	/// </summary>
	internal static uint[] IDs(IVSet inSet) { return inSet.__getInternalPointer()->ToArray(); }

	[Fact]
	public void LocalDatabaseCreatesFieldsAndRunsSql()
	{
		Assert.IsType<VString>(mItems.CreateVarCharField("Name", 40));
		Assert.IsType<VText>(mItems.CreateTextField("Note", 512));
		Assert.IsType<VBLOB>(mItems.CreateBLOBField("Data", 512));
		Assert.IsType<VPicture>(mItems.CreatePictureField("Photo", 512));
		// Only record 4, code 200, matches, so one row is updated and the following SELECT finds
		// just it.
		Assert.Equal(1u, mDb.SqlExecute("UPDATE Items SET Name = 'tea', Note = 'green' WHERE Code = '200'"));

		fbl.vsql.I_Cursor *rows = ((VCursor)mDb.SqlSelect("SELECT RecID, Name, Note FROM Items WHERE Name IS NOT NULL")).__getInternalPointer();
		Assert.Equal(1, rows->RecordCount);
		Assert.Equal(4L, rows->Value(0, "RecID"));
		Assert.Equal("green", rows->Value(0, "Note"));

		fbl.vsql.QueryResult *select = ((VQueryResult)mDb.SqlQuery("SELECT Code FROM Items")).__getInternalPointer();
		Assert.Equal(4, select->Cursor->RecordCount);
		// 10% matches 100%, 1000 and 10_0, so three rows go, and a DELETE yields no cursor.
		fbl.vsql.QueryResult *delete = ((VQueryResult)mDb.SqlQuery("DELETE FROM Items WHERE Code LIKE '10%'")).__getInternalPointer();
		Assert.True(delete->Cursor == null);
		Assert.Equal(3u, delete->Affected);
	}

	[Fact]
	public void FindLikeEscapesWithBackslashOrTheGivenCharacter()
	{
		Assert.Equal(new uint[] { 1, 2, 3 }, IDs(mCode.FindLike("10%")));
		// The C# literal is 100\%, so the % is literal and only 100% matches; below, ! escapes the
		// _ so only 10_0 matches.
		Assert.Equal(new uint[] { 1 }, IDs(mCode.FindLike("100\\%")));
		Assert.Equal(new uint[] { 3 }, IDs(mCode.FindLike("10!_0", '!')));
	}

	[Fact]
	public void SearchesAreNarrowedToTheSelection()
	{
		IVBitSet zeros = mCode.FindRegEx("^[0-9]+$");
		Assert.Equal(new uint[] { 2, 4 }, IDs(zeros));
		// The selection {2, 4} holds 1000 and 200; 1% keeps 1000 and ^2 keeps 200.
		Assert.Equal(new uint[] { 2 }, IDs(mCode.FindLike("1%", '\\', zeros)));
		Assert.Equal(new uint[] { 4 }, IDs(mCode.FindRegEx("^2", zeros)));
	}

	[Fact]
	public void AClonedSetOutlivesItsOriginal()
	{
		IVBitSet found = mCode.FindLike("1%");
		VBitSet clone = (VBitSet)found.Clone();
		((VBitSet)found).Dispose();
		Assert.True(found.__getInternalPointer() == null);
		Assert.Equal(new uint[] { 1, 2, 3 }, IDs(clone));
		clone.Dispose();
	}

	[Fact]
	public void ARenamedFieldIsFoundUnderItsNewName()
	{
		mCode.Name = "Article";
		// After the rename SQL must use Article; the three codes starting with 10 are updated.
		Assert.Equal(3u, mDb.SqlExecute("UPDATE Items SET Article = 'x' WHERE Article LIKE '10%'"));
	}

	[Fact]
	public void KernelErrorsReachTheCallerAsVException()
	{
		VException e = Assert.Throws<VException>(() => mDb.SqlExecute("SELEC Code FROM Items"));
		Assert.Equal(1, e.ErrorCode);
		Assert.Equal(e.ErrorCode, e.ErrorNumber);
		Assert.Equal(1, Assert.Throws<VException>(() => mDb.CreateTable("Items")).ErrorCode);
	}

	[Fact]
	public void PaletteSizeComesFromColorsUsedThenFromBitCount()
	{
		VPicture picture = new VPicture();
		tagBITMAPINFOHEADER header = new tagBITMAPINFOHEADER { biSize = 40, biBitCount = 8, biClrUsed = 7 };
		Assert.Equal(7u, picture.GetColorsInPalette(&header));
		header.biClrUsed = 0;
		// With biClrUsed 0, 8 bits give 1 << 8 = 256 colors.
		Assert.Equal(256u, picture.GetColorsInPalette(&header));
		header.biBitCount = 24;
		Assert.Equal(0u, picture.GetColorsInPalette(&header));
		Assert.Equal(0u, picture.GetColorsInPalette(null));
	}

	[Fact]
	public void LogIsFlushedOnlyWhileTheFlagIsSet()
	{
		Module1.gV4NET_FlushLog = true;
		Valentina.WriteToLog("flushed");
		string flushed = Log();
		Module1.gV4NET_FlushLog = false;
		Valentina.WriteToLog("held back");
		// With the flag off the message stays buffered, so the file reads as before.
		Assert.Equal(flushed, Log());
		Module1.gV4NET_FlushLog = true;
		new VDatabase().Dispose();
		// Creating a VDatabase logs its constructor's return and, with the flag on, flushes that
		// and the held-back line; each entry ends in two line breaks.
		Assert.EndsWith("held back" + Environment.NewLine + Environment.NewLine + "VDatabase..ctor returns" + Environment.NewLine + Environment.NewLine, Log());
		Module1.gV4NET_FlushLog = false;
	}

	static string Log()
	{
		using StreamReader reader = new StreamReader(new FileStream("V4NET.log", FileMode.Open, FileAccess.Read, FileShare.ReadWrite));
		return reader.ReadToEnd();
	}
}
