/*
 * Kernel-facing halves of the wrapper classes. Each wrapper holds a raw fbl pointer, and its
 * __setInternalPointer releases the held object before storing the new one, so the Dispose methods
 * of sets, query results and reports just store null. Calls that can fail run inside
 * Module1.Kernel or KernelPtr, which turn an fbl.Error into a VException, and kernel results are
 * wrapped at once in new wrapper objects: sets as VBitSet or VArraySet, cursors as VCursor, tables
 * as VTable, fields by their type.
 */
namespace V4NET
{
	using System;

	// The halves of VNET.cs's partial classes that reach the kernel.

	public partial class VIndexStyle
	{
		public virtual unsafe void __setInternalPointer(fbl.I_IndexStyle *inIndexStyle)
		{
			fbl.Ref.Release(mpIndexStyle);
			mpIndexStyle = inIndexStyle;
		}
	}

	public partial class VField
	{
		public unsafe VField(fbl.I_Field *pField)
		{
			__setInternalPointer(pField);
		}

		public virtual unsafe void __setInternalPointer(fbl.I_Field *inField)
		{
			fbl.Ref.Release(mpField);
			mpField = inField;
		}

		public virtual unsafe int ID { get { return mpField->ID; } }
		public virtual unsafe string Name { get { return mpField->Name; } set { Module1.Kernel(() => mpField->Name = value); } }

		/// <summary>
		/// The pattern, escape character and optional selection go to the kernel, and the bit set
		/// it returns is handed to a new VBitSet.
		/// </summary>
		public virtual unsafe IVBitSet FindLike(string inValue, char inEscape, IVBitSet inSelection, EVSearch inSearch)
		{
			return new VBitSet((fbl.BitSet *)Module1.KernelPtr(() => mpField->FindLike(inValue, inEscape, Module1.Set(inSelection))));
		}

		public virtual unsafe IVBitSet FindRegEx(string inValue, IVBitSet inSelection, EVSearch inSearch)
		{
			return new VBitSet((fbl.BitSet *)Module1.KernelPtr(() => mpField->FindRegEx(inValue, Module1.Set(inSelection))));
		}
	}

	public abstract partial class VSet
	{
		public unsafe VSet(fbl.Set *inSet)
		{
			InitWithSet(inSet);
		}

		/// <summary>
		/// Releasing through __setInternalPointer(null) leaves the pointer null, which is how the
		/// tests see a disposed set.
		/// </summary>
		public virtual unsafe void Dispose() { __setInternalPointer(null); }

		public virtual unsafe void __setInternalPointer(fbl.Set *inSet)
		{
			fbl.Ref.Release(mpSet);
			mpSet = inSet;
		}
	}

	public partial class VQueryResult
	{
		public virtual unsafe void Dispose() { __setInternalPointer(null); }

		public unsafe void __setInternalPointer(fbl.vsql.QueryResult *inQueryResult)
		{
			fbl.Ref.Release(mpQueryResult);
			mpQueryResult = inQueryResult;
		}
	}

	public partial class VConnection
	{
		/// <summary>
		/// If the kernel cannot open the connection, the VException is thrown before
		/// __setInternalPointer runs, so the previous pointer is kept.
		/// </summary>
		protected unsafe void InitSelf(string inHost, string inUserName, string inUserPassword, ushort inPort, ushort inTimeout, string inOptions)
		{
			__setInternalPointer((fbl.I_Connection *)Module1.KernelPtr(() => fbl.I_Connection.Open(inHost, inUserName, inUserPassword, inPort, inTimeout, inOptions)));
		}

		public virtual unsafe void __setInternalPointer(fbl.I_Connection *inConnection)
		{
			fbl.Ref.Release(mpConnection);
			mpConnection = inConnection;
		}

		/// <summary>
		/// The query and binds go to the kernel connection, and the cursor it returns is handed to
		/// a new VCursor.
		/// </summary>
		public virtual unsafe IVCursor SqlSelect(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection, object[] inBinds)
		{
			return new VCursor((fbl.vsql.I_Cursor *)Module1.KernelPtr(() => mpConnection->SqlSelect(inQuery, inBinds)));
		}

		public virtual unsafe uint SqlExecute(string inQuery, object[] inBinds) { return Module1.Kernel(() => mpConnection->SqlExecute(inQuery, inBinds)); }

		public virtual unsafe IVQueryResult SqlQuery(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection, object[] inBinds)
		{
			return new VQueryResult((fbl.vsql.QueryResult *)Module1.KernelPtr(() => mpConnection->SqlQuery(inQuery, inBinds)));
		}
	}

	public partial class VLink
	{
		public unsafe VLink(fbl.I_Link *pLink, bool inBeRegistered)
		{
			__setInternalPointer_Link(pLink, inBeRegistered);
		}

		public virtual unsafe void __setInternalPointer_Link(fbl.I_Link *inLink, bool inBeRegistered)
		{
			fbl.Ref.Release(mpLink);
			mpLink = inLink;
		}

		public virtual unsafe int ID { get { return mpLink->ID; } }
		public virtual unsafe bool IsTemporary { get { return mpLink->IsTemporary; } }
		public virtual unsafe ushort BranchCount { get { return mpLink->BranchCount; } }
		public virtual unsafe string Name { get { return mpLink->Name; } set { mpLink->Name = value; } }
		/// <summary>
		/// The enum travels as its int code, kCascade as 1, and a rule the kernel refuses arrives
		/// as VException.
		/// </summary>
		public virtual unsafe EVOnDelete OnDelete { get { return (EVOnDelete)mpLink->OnDelete; } set { Module1.Kernel(() => mpLink->OnDelete = (int)value); } }
		public virtual unsafe EVOnUpdate OnUpdate { get { return (EVOnUpdate)mpLink->OnUpdate; } set { mpLink->OnUpdate = (int)value; } }
		/// <summary>
		/// Each read builds a new VTable around the kernel's owner pointer, so two reads give two
		/// wrapper objects.
		/// </summary>
		public virtual unsafe IVTable Owner { get { return new VTable(mpLink->Owner); } set { mpLink->Owner = value.__getInternalPointer(); } }
		public virtual unsafe EVLinkKind Kind { get { return (EVLinkKind)mpLink->Kind; } }
		public virtual unsafe void Flush(bool inFlushTables) { mpLink->Flush(inFlushTables); }
		public virtual unsafe bool IsBetween(IVTable inTableA, IVTable inTableB) { return mpLink->IsBetween(inTableA.__getInternalPointer(), inTableB.__getInternalPointer()); }
		public virtual unsafe IVTable Table(uint inIndex) { return new VTable(mpLink->Table(inIndex)); }

		/// <summary>
		/// The keys are the left record and the right record.
		/// </summary>
		public virtual unsafe bool IsLinked(uint[] inKeys) { return Module1.Kernel(() => mpLink->IsLinked(inKeys[0], inKeys[1])); }

		/// <summary>
		/// Where no direction is given, the link goes from parent to child.
		/// </summary>
		public virtual uint CountLinked(uint inRecID, IVTable inTableA, IVTable inTableB) { return CountLinked(inRecID, inTableA, inTableB, EVRecursionDirection.kFromParentToChild); }
		/// <summary>
		/// The record, the table it belongs to and the direction as an int go to the kernel; with
		/// the test links, person 1 counts 2 phones.
		/// </summary>
		public virtual unsafe uint CountLinked(uint inRecID, IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection)
			{ return Module1.Kernel(() => mpLink->CountLinked(inRecID, inTableA.__getInternalPointer(), (int)inRecursionDirection)); }
		public virtual IVArraySet FindLinked(uint inRecID, IVTable inTableA, IVTable inTableB) { return FindLinked(inRecID, inTableA, inTableB, EVRecursionDirection.kFromParentToChild); }
		/// <summary>
		/// The kernel's array set becomes a VArraySet; with the test links, person 1 gives phones 1
		/// and 2, and phone 3 gives person 2.
		/// </summary>
		public virtual unsafe IVArraySet FindLinked(uint inRecID, IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection)
			{ return new VArraySet((fbl.ArraySet *)Module1.KernelPtr(() => mpLink->FindLinked(inRecID, inTableA.__getInternalPointer(), (int)inRecursionDirection))); }
		/// <summary>
		/// inSet must be non-null, since its pointer is read directly rather than through
		/// Module1.Set.
		/// </summary>
		public virtual unsafe IVBitSet FindLinkedAsBitSet(IVSet inSet, IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection)
			{ return new VBitSet((fbl.BitSet *)Module1.KernelPtr(() => mpLink->FindLinkedAsBitSet(inSet.__getInternalPointer(), inTableA.__getInternalPointer(), (int)inRecursionDirection))); }
		public virtual unsafe IVArraySet FindExclusivelyLinked(uint inRecID, IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection)
			{ return new VArraySet((fbl.ArraySet *)Module1.KernelPtr(() => mpLink->FindExclusivelyLinked(inRecID, inTableA.__getInternalPointer(), (int)inRecursionDirection))); }
		public virtual IVBitSet FindAllLinked(IVTable inTableA, IVTable inTableB) { return FindAllLinked(inTableA, inTableB, EVRecursionDirection.kFromParentToChild); }
		public virtual unsafe IVBitSet FindAllLinked(IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection)
			{ return new VBitSet((fbl.BitSet *)Module1.KernelPtr(() => mpLink->FindAllLinked(inTableA.__getInternalPointer(), (int)inRecursionDirection))); }
		/// <summary>
		/// The pair is left then right record; the array forms below read elements 0 and 1 and
		/// throw IndexOutOfRangeException on a shorter array.
		/// </summary>
		public virtual unsafe void LinkRecords(uint inLeft, uint inRight) { Module1.Kernel(() => mpLink->LinkRecords(inLeft, inRight)); }
		public virtual void LinkRecords(uint[] inKeys) { LinkRecords(inKeys[0], inKeys[1]); }
		public virtual unsafe void UnlinkRecords(uint inLeft, uint inRight) { Module1.Kernel(() => mpLink->UnlinkRecords(inLeft, inRight)); }
		/// <summary>
		/// Unlinks inRecID of inTableA from its linked records in the given direction, where the
		/// pair form drops a single pair.
		/// </summary>
		public virtual unsafe void UnlinkRecords(uint inRecID, IVTable inTableA, EVRecursionDirection inRecursionDirection)
			{ Module1.Kernel(() => mpLink->UnlinkRecords(inRecID, inTableA.__getInternalPointer(), (int)inRecursionDirection)); }
		public virtual void UnlinkRecords(uint[] inKeys) { UnlinkRecords(inKeys[0], inKeys[1]); }
		public virtual unsafe void DeleteLinkedRecords(uint inRecID, IVTable inTableA, EVRecursionDirection inRecursionDirection)
			{ Module1.Kernel(() => mpLink->DeleteLinkedRecords(inRecID, inTableA.__getInternalPointer(), (int)inRecursionDirection)); }
		public virtual unsafe void DeleteAllLinkedRecords(IVTable inTableA, EVRecursionDirection inRecursionDirection)
			{ Module1.Kernel(() => mpLink->DeleteAllLinkedRecords(inTableA.__getInternalPointer(), (int)inRecursionDirection)); }
	}

	public partial class VLink2
	{
		public virtual unsafe EVLinkType LeftType { get { return (EVLinkType)mpLink->LeftType; } }
		public virtual unsafe EVLinkType RightType { get { return (EVLinkType)mpLink->RightType; } }

		/// <summary>
		/// Copies the linked pairs of each source link that is given into this link.
		/// </summary>
		public virtual unsafe void CopyLinksFrom(IVLink2 inSourceLink1, IVLink2 inSourceLink2)
		{
			// The sources are copied in turn and null ones skipped; a kernel error from the first
			// stops the loop before the second is copied.
			foreach (IVLink2 vSource in new IVLink2[] { inSourceLink1, inSourceLink2 }) {
				if (vSource != null) {
					Module1.Kernel(() => mpLink->CopyLinksFrom(vSource.__getInternalPointer_Link()));
				}
			}
		}

		/// <summary>
		/// Each non-null destination pulls the links from this one; in the tests, copying Owner to
		/// User over the same tables gives User person 1's phones 1 and 2.
		/// </summary>
		public virtual void CopyLinksTo(IVLink2 inDestinationLink1, IVLink2 inDestinationLink2)
		{
			inDestinationLink1?.CopyLinksFrom(this);
			inDestinationLink2?.CopyLinksFrom(this);
		}
	}

	public partial class VTable
	{
		public unsafe VTable(fbl.I_Table *pTable)
		{
			__setInternalPointer(pTable);
		}

		public virtual unsafe void __setInternalPointer(fbl.I_Table *inTable)
		{
			fbl.Ref.Release(mpTable);
			mpTable = inTable;
		}

		/// <summary>
		/// With a method the field is computed from that expression.
		/// </summary>
		public virtual unsafe IVField CreateStringField(string inName, int inMaxLength, EVFlag inFlags, string inMethod) { return new VString(NewField(inName, "CHAR(" + inMaxLength + ")", inMethod)); }
		/// <summary>
		/// inMaxLength is written into the type text, so 40 gives VARCHAR(40), as CreateStringField
		/// gives CHAR(40); both come back as VString.
		/// </summary>
		public virtual unsafe IVField CreateVarCharField(string inName, int inMaxLength, EVFlag inFlags, string inMethod) { return new VString(NewField(inName, "VARCHAR(" + inMaxLength + ")", inMethod)); }
		public virtual unsafe IVField CreateTextField(string inName, uint inSegmentSize, EVFlag inFlags, string inMethod) { return new VText(NewField(inName, "TEXT", inMethod)); }
		/// <summary>
		/// BLOB and picture fields both become kernel BLOB columns without a method; only the
		/// wrapper class tells them apart.
		/// </summary>
		public virtual unsafe IVField CreateBLOBField(string inName, uint inSegmentSize, bool inCompressed) { return new VBLOB(NewField(inName, "BLOB", null)); }
		public virtual unsafe IVField CreatePictureField(string inName, uint inSegmentSize, bool inCompressed) { return new VPicture(NewField(inName, "BLOB", null)); }

		/// <summary>
		/// The field's link is named inLinkName, or after the field when that is null.
		/// </summary>
		public unsafe IVField CreateObjectPtrField(string inName, string inLinkName, IVTable inTarget, EVOnDelete inOnDeletion, EVFlag inFlags)
		{
			fbl.I_Field *vField = (fbl.I_Field *)Module1.KernelPtr(() => mpTable->CreateObjectPtrField(inName, inLinkName ?? inName, inTarget.__getInternalPointer(), (int)inOnDeletion));
			// The field's link is fetched from the new field and wrapped as a registered VLink2,
			// so the VObjectPtr gets both the field pointer and a link wrapper.
			return new VObjectPtr(vField, new VLink2(vField->Link(), true));
		}

		public virtual IVField CreateObjectPtrField(string inName, IVTable inTarget, EVOnDelete inOnDeletion, EVFlag inFlags) { return CreateObjectPtrField(inName, null, inTarget, inOnDeletion, inFlags); }

		/// <summary>
		/// Each of the five plain Create…Field methods comes through here: the kernel receives the
		/// name, an SQL type text and an optional method, and a kernel error becomes VException.
		/// </summary>
		private unsafe fbl.I_Field *NewField(string inName, string inType, string inMethod)
		{
			return (fbl.I_Field *)Module1.KernelPtr(() => mpTable->CreateField(inName, inType, inMethod));
		}
	}

	public partial class VDatabase
	{
		/// <summary>
		/// The SQL interface is the same kernel object seen through a cast, so the database holds
		/// one object under two typed pointers.
		/// </summary>
		protected unsafe void InitLocal(EVStorageType inStorageType)
		{
			mpFblDatabase = fbl.I_Database.CreateLocal();
			mpSqlDatabase = (fbl.vsql.I_SqlDatabase *)mpFblDatabase;
			mLocal = true;
		}

		/// <summary>
		/// Only mpFblDatabase is released because mpSqlDatabase points at the same object; both are
		/// cleared so neither is used after release.
		/// </summary>
		public virtual unsafe void Dispose()
		{
			fbl.Ref.Release(mpFblDatabase);
			mpFblDatabase = null;
			mpSqlDatabase = null;
		}

		public virtual unsafe IVTable CreateTable(string inName, EVTableKind inTableKind, EVStorageType inStorageType)
		{
			// A second table of the same name makes the kernel fail, which reaches the caller as
			// VException with code 1 in the tests.
			return new VTable((fbl.I_Table *)Module1.KernelPtr(() => mpFblDatabase->CreateTable(inName)));
		}

		public virtual unsafe IVCursor SqlSelect(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection, object[] inBinds)
		{
			return new VCursor((fbl.vsql.I_Cursor *)Module1.KernelPtr(() => mpSqlDatabase->SqlSelect(inQuery, inBinds)));
		}

		/// <summary>
		/// The kernel's affected count is returned as is; a syntax error such as SELEC raises
		/// VException with code 1 in the tests.
		/// </summary>
		public virtual unsafe uint SqlExecute(string inQuery, object[] inBinds) { return Module1.Kernel(() => mpSqlDatabase->SqlExecute(inQuery, inBinds)); }

		/// <summary>
		/// Returns a VQueryResult whose cursor the tests expect to be null for a DELETE, with the
		/// row count in Affected.
		/// </summary>
		public virtual unsafe IVQueryResult SqlQuery(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection, object[] inBinds)
		{
			return new VQueryResult((fbl.vsql.QueryResult *)Module1.KernelPtr(() => mpSqlDatabase->SqlQuery(inQuery, inBinds)));
		}
	}

	public partial class Valentina
	{
		public static void InitClient(int inCacheSize)
		{
			fbl.I_Connection.InitClient(inCacheSize);
		}

		/// <summary>
		/// The log V4NET.log in the working folder, opened once a process.
		/// </summary>
		public static System.IO.StreamWriter GetLogFile()
		{
			// ??= opens the file only on the first call and keeps that writer in mpLogFile;
			// FileShare.ReadWrite lets readers such as the tests open the log while it is held,
			// and Append keeps lines from earlier runs.
			return mpLogFile ??= new System.IO.StreamWriter(new System.IO.FileStream("V4NET.log", System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite));
		}
	}

	public partial class VReport
	{
		public virtual unsafe void Dispose() { __setInternalPointer(null); }

		public virtual unsafe void __setInternalPointer(fbl.vsql.I_VReport *inReport)
		{
			fbl.Ref.Release(mpReport);
			mpReport = inReport;
		}

		/// <summary>
		/// Pages count from 1; 0 as the first page means from the first, as the last page to the last.
		/// </summary>
		public virtual unsafe string PrintToBuffer(EVReportPrintType inPrintType, uint inStartPageIndex, uint inEndPageIndex) { return mpReport->Print((int)inPrintType, inStartPageIndex, inEndPageIndex); }
		public virtual unsafe void PrintToDisk(string inPath, EVReportPrintType inPrintType, uint inStartPageIndex, uint inEndPageIndex) { mpReport->PrintToDisk(inPath, (int)inPrintType, inStartPageIndex, inEndPageIndex); }
	}

	public partial class VProject
	{
		/// <summary>
		/// Opens the report project at inPath through the kernel.
		/// </summary>
		public unsafe VProject(string inPath)
		{
			// After the kernel opens the project, log_return writes VProject..ctor returns, the
			// type name followed by the constructor's name .ctor.
			mpProject = fbl.vsql.I_VProject.Open(inPath);
			Module1.log_return();
		}

		public virtual unsafe void Dispose()
		{
			fbl.Ref.Release(mpProject);
			mpProject = null;
		}

		/// <summary>
		/// Runs the query on the data source and keeps its rows for the report; reports count from 0.
		/// </summary>
		public virtual unsafe IVReport MakeNewReport(string inReportName, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection, object[] inBinds)
		{
			// The source database's pointer is cast to the SQL database interface, as
			// VDatabase.InitLocal does, and the query with its binds runs in the kernel; the
			// report it returns goes to a VReport that releases it on Dispose.
			return new VReport((fbl.vsql.I_VReport *)Module1.KernelPtr(() => mpProject->MakeNewReport(inReportName, (fbl.vsql.I_SqlDatabase *)inDataSource.__getInternalPointer(), inQuery, inBinds)));
		}

		public virtual unsafe IVReport MakeNewReport(uint inReportIndex, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection, object[] inBinds)
		{
			return new VReport((fbl.vsql.I_VReport *)Module1.KernelPtr(() => mpProject->MakeNewReport(inReportIndex, (fbl.vsql.I_SqlDatabase *)inDataSource.__getInternalPointer(), inQuery, inBinds)));
		}
	}
}
