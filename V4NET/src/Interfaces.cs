/*
 * Public contracts for the wrapper's fields, record sets, SQL access, databases, tables, links,
 * reports and projects. Many methods come as overload ladders in which each shorter form leaves
 * off trailing options. Sets, tables, databases and links expose their raw kernel pointer, which
 * the wrapper classes unwrap when one object is passed into another's kernel call.
 */
namespace V4NET
{
	public interface IVIndexStyle { }
	public interface IVServer { }
	public interface IVCursor { }
	public interface IVQueryResult { }

	/// <summary>
	/// A column of a table; its searches return a bit set of matching record IDs, which callers
	/// read through the set's kernel pointer.
	/// </summary>
	public interface IVField
	{
		int ID { get; }
		string Name { get; set; }
		/// <summary>
		/// % matches any run of characters and _ one character; with no escape given the tests
		/// expect a backslash to escape them, so 100\% finds only the code 100%.
		/// </summary>
		IVBitSet FindLike(string inValue);
		IVBitSet FindLike(string inValue, char inEscape);
		/// <summary>
		/// A non-null selection narrows the search to the records it holds; a null one reaches the
		/// kernel as a null pointer.
		/// </summary>
		IVBitSet FindLike(string inValue, char inEscape, IVBitSet inSelection);
		IVBitSet FindLike(string inValue, char inEscape, IVBitSet inSelection, EVSearch inSearch);
		/// <summary>
		/// Matches the values against a regular expression; the tests expect ^[0-9]+$ to pick 1000
		/// and 200 out of 100%, 1000, 10_0 and 200.
		/// </summary>
		IVBitSet FindRegEx(string inValue);
		IVBitSet FindRegEx(string inValue, IVBitSet inSelection);
		IVBitSet FindRegEx(string inValue, IVBitSet inSelection, EVSearch inSearch);
	}

	public interface IVBinaryLink : IVField { }
	public interface IVBLOB : IVField { }
	public interface IVText : IVBLOB { }
	public interface IVString : IVField { }
	public interface IVDate : IVField { }
	public interface IVDateTime : IVField { }
	public interface IVTime : IVField { }
	/// <summary>
	/// Per the tests, the result is biClrUsed when that is nonzero, else 256 for 8 bits, and 0 for
	/// 24 bits or a null header.
	/// </summary>
	public unsafe interface IVPicture : IVBLOB { uint GetColorsInPalette(tagBITMAPINFOHEADER *lpBI); }

	/// <summary>
	/// A set of record IDs; Clone gives a copy whose kernel set stays readable after the original
	/// is disposed.
	/// </summary>
	public unsafe interface IVSet
	{
		IVSet Clone();
		fbl.Set *__getInternalPointer();
	}

	public interface IVArraySet : IVSet { }
	public interface IVBitSet : IVSet { }

	/// <summary>
	/// SQL entry points of databases and connections; inBinds fills the placeholders :1, :2 and so
	/// on in order, and kernel errors arrive as VException.
	/// </summary>
	public interface IVSql
	{
		IVCursor SqlSelect(string inQuery);
		IVCursor SqlSelect(string inQuery, EVCursorLocation inCursorLocation);
		IVCursor SqlSelect(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType);
		IVCursor SqlSelect(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection);
		IVCursor SqlSelect(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection, object[] inBinds);
		uint SqlExecute(string inQuery);
		uint SqlExecute(string inQuery, object[] inBinds);
		/// <summary>
		/// Unlike SqlSelect, the result carries a cursor and an affected count; the tests expect a
		/// DELETE to give a null cursor and its row count.
		/// </summary>
		IVQueryResult SqlQuery(string inQuery);
		IVQueryResult SqlQuery(string inQuery, EVCursorLocation inCursorLocation);
		IVQueryResult SqlQuery(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType);
		IVQueryResult SqlQuery(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection);
		IVQueryResult SqlQuery(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection, object[] inBinds);
	}

	public interface IVConnection : IVSql { }

	public unsafe interface IVDatabase : IVSql
	{
		IVTable CreateTable(string inName);
		IVTable CreateTable(string inName, EVTableKind inTableKind);
		IVTable CreateTable(string inName, EVTableKind inTableKind, EVStorageType inStorageType);
		fbl.I_Database *__getInternalPointer();
	}

	/// <summary>
	/// Creates columns: string and varchar fields come back as VString, text as VText, BLOB as
	/// VBLOB, picture as VPicture, and an ObjectPtr field also creates a link to inTarget.
	/// </summary>
	public unsafe interface IVTable
	{
		IVField CreateStringField(string inName, int inMaxLength);
		IVField CreateStringField(string inName, int inMaxLength, EVFlag inFlags);
		IVField CreateStringField(string inName, int inMaxLength, EVFlag inFlags, string inMethod);
		IVField CreateVarCharField(string inName, int inMaxLength);
		IVField CreateVarCharField(string inName, int inMaxLength, EVFlag inFlags);
		IVField CreateVarCharField(string inName, int inMaxLength, EVFlag inFlags, string inMethod);
		IVField CreateTextField(string inName, uint inSegmentSize);
		IVField CreateTextField(string inName, uint inSegmentSize, EVFlag inFlags);
		IVField CreateTextField(string inName, uint inSegmentSize, EVFlag inFlags, string inMethod);
		IVField CreateBLOBField(string inName, uint inSegmentSize);
		IVField CreateBLOBField(string inName, uint inSegmentSize, bool inCompressed);
		IVField CreatePictureField(string inName, uint inSegmentSize);
		IVField CreatePictureField(string inName, uint inSegmentSize, bool inCompressed);
		IVField CreateObjectPtrField(string inName, string inLinkName, IVTable inTarget);
		IVField CreateObjectPtrField(string inName, string inLinkName, IVTable inTarget, EVOnDelete inOnDeletion);
		IVField CreateObjectPtrField(string inName, string inLinkName, IVTable inTarget, EVOnDelete inOnDeletion, EVFlag inFlags);
		IVField CreateObjectPtrField(string inName, IVTable inTarget);
		IVField CreateObjectPtrField(string inName, IVTable inTarget, EVOnDelete inOnDeletion);
		IVField CreateObjectPtrField(string inName, IVTable inTarget, EVOnDelete inOnDeletion, EVFlag inFlags);
		fbl.I_Table *__getInternalPointer();
	}

	/// <summary>
	/// A relation between records; searches take a record or set in inTableA and yield the linked
	/// records, the direction choosing the way on a table linked to itself.
	/// </summary>
	public unsafe interface IVLink
	{
		int ID { get; }
		bool IsTemporary { get; }
		ushort BranchCount { get; }
		string Name { get; set; }
		EVOnDelete OnDelete { get; set; }
		EVOnUpdate OnUpdate { get; set; }
		IVTable Owner { get; set; }
		EVLinkKind Kind { get; }
		void Flush(bool inFlushTables);
		bool IsBetween(IVTable inTableA, IVTable inTableB);
		IVTable Table(uint inIndex);
		/// <summary>
		/// inKeys needs at least two elements, left first; for the tests' pointer from phones to
		/// persons, left is the person and right the phone.
		/// </summary>
		bool IsLinked(uint[] inKeys);
		uint CountLinked(uint inRecID, IVTable inTableA, IVTable inTableB);
		uint CountLinked(uint inRecID, IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection);
		IVArraySet FindLinked(uint inRecID, IVTable inTableA, IVTable inTableB);
		IVArraySet FindLinked(uint inRecID, IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection);
		/// <summary>
		/// Maps a set of inTableA records to the records linked to any of them; in the tests phones
		/// 1 and 2 map to person 1.
		/// </summary>
		IVBitSet FindLinkedAsBitSet(IVSet inSet, IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection);
		/// <summary>
		/// Yields linked records with no other link back to inTableA: phone 3 gives person 2, whose
		/// only phone it is, while phone 1 gives nothing, as person 1 also owns phone 2.
		/// </summary>
		IVArraySet FindExclusivelyLinked(uint inRecID, IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection);
		IVBitSet FindAllLinked(IVTable inTableA, IVTable inTableB);
		IVBitSet FindAllLinked(IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection);
		void LinkRecords(uint inLeft, uint inRight);
		void LinkRecords(uint[] inKeys);
		void UnlinkRecords(uint inLeft, uint inRight);
		void UnlinkRecords(uint inRecID, IVTable inTableA, EVRecursionDirection inRecursionDirection);
		void UnlinkRecords(uint[] inKeys);
		void DeleteLinkedRecords(uint inRecID, IVTable inTableA, EVRecursionDirection inRecursionDirection);
		void DeleteAllLinkedRecords(IVTable inTableA, EVRecursionDirection inRecursionDirection);
		fbl.I_Link *__getInternalPointer_Link();
	}

	public interface IVLink2 : IVLink
	{
		EVLinkType LeftType { get; }
		EVLinkType RightType { get; }
		void CopyLinksFrom(IVLink2 inSourceLink1);
		void CopyLinksFrom(IVLink2 inSourceLink1, IVLink2 inSourceLink2);
		void CopyLinksTo(IVLink2 inDestinationLink1, IVLink2 inDestinationLink2);
	}

	public interface IVObjectPtr : IVField, IVLink2
	{
		void Flush();
		IVBitSet FindLinkedAsBitSet(IVSet inSet, IVTable inTableA, IVTable inTableB);
		IVArraySet FindExclusivelyLinked(uint inRecID, IVTable inTableA, IVTable inTableB);
		void UnlinkRecords(uint inRecID, IVTable inTableA);
		void DeleteLinkedRecords(uint inRecID, IVTable inTableA);
		void DeleteAllLinkedRecords(IVTable inTableA);
	}

	public interface IVReport
	{
		string PrintToBuffer(EVReportPrintType inPrintType);
		string PrintToBuffer(EVReportPrintType inPrintType, uint inStartPageIndex);
		string PrintToBuffer(EVReportPrintType inPrintType, uint inStartPageIndex, uint inEndPageIndex);
		void PrintToDisk(string inPath, EVReportPrintType inPrintType);
		void PrintToDisk(string inPath, EVReportPrintType inPrintType, uint inStartPageIndex);
		void PrintToDisk(string inPath, EVReportPrintType inPrintType, uint inStartPageIndex, uint inEndPageIndex);
	}

	public interface IVProject
	{
		IVReport MakeNewReport(string inReportName, IVDatabase inDataSource, string inQuery);
		IVReport MakeNewReport(string inReportName, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation);
		IVReport MakeNewReport(string inReportName, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType);
		IVReport MakeNewReport(string inReportName, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection);
		IVReport MakeNewReport(string inReportName, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection, object[] inBinds);
		IVReport MakeNewReport(uint inReportIndex, IVDatabase inDataSource, string inQuery);
		IVReport MakeNewReport(uint inReportIndex, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation);
		IVReport MakeNewReport(uint inReportIndex, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType);
		IVReport MakeNewReport(uint inReportIndex, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection);
		IVReport MakeNewReport(uint inReportIndex, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection, object[] inBinds);
	}
}
