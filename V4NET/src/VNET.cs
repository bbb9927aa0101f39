/*
 * Wraps native database objects, reached through fbl pointers, in managed classes behind the
 * public IV interfaces: fields, sets, links, tables, databases, cursors, connections, servers,
 * query results, reports and projects. The wrappers hold raw pointers to their native objects and
 * hand them out through __getInternalPointer-style accessors, so one wrapper can reach another's
 * native side. Most of them clear those pointers in Dispose. VCursor, VServer and VSetIterator
 * also release their native reference through fbl.Ref.Release. Most public overloads only fill in
 * default arguments and forward to a fuller overload, so the defaults are visible here. VObjectPtr
 * joins a field wrapper with a VLink2 that it owns and forwards every link member to that link.
 */
namespace V4NET
{
	using System;

	/// <summary>
	/// Members 0 through 7 name eight collation attributes. kAttributeCount is 8, which equals
	/// their number and is not an attribute itself, so it can size an array or bound a loop indexed
	/// by the other members.
	/// </summary>
	public enum EVColAttribute : int
	{
		kAttributeCount = 8,
		kNumericCollation = 7,
		kHiraganaQuaternaryMode = 6,
		kStrength = 5,
		kNormalizationMode = 4,
		kCaseLevel = 3,
		kCaseFirst = 2,
		kAlternateHandling = 1,
		kFrenchCollation = 0
	}

	/// <summary>
	/// Carries a numeric error code alongside the message by storing it in Exception.HResult.
	/// ErrorCode and ErrorNumber both read that same value, so they can never differ.
	/// </summary>
	public class VException : Exception
	{
		public VException(int inErrorCode, string inMessage) : base(inMessage) { HResult = inErrorCode; }

		public int ErrorCode
			{ get { return HResult; } }
		public int ErrorNumber
			{ get { return HResult; } }
	}

	public partial class VIndexStyle : IVIndexStyle, IDisposable
	{	
		/// <summary>
		/// Disposal passes null to __setInternalPointer, the same path that installs a pointer,
		/// rather than assigning mpIndexStyle directly.
		/// </summary>
		public virtual unsafe void Dispose() { __setInternalPointer(null); }

		public virtual unsafe fbl.I_IndexStyle* __getInternalPointer_FBL_IndexStyle()
		{
			return mpIndexStyle;
		}

		/// <summary>
		/// Raw native index-style pointer. Within this class only
		/// __getInternalPointer_FBL_IndexStyle reads it.
		/// </summary>
		private unsafe fbl.I_IndexStyle* mpIndexStyle;
	}


	public partial class VField : IVField, IDisposable
	{
		/// <summary>
		/// Starts unbound with mpField null. The parameterless constructors of the field subclasses
		/// chain here through base().
		/// </summary>
		public unsafe VField()
		{
			mpField = null;
		}

		public virtual unsafe void Dispose() { __setInternalPointer(null); }
		/// <summary>
		/// The FindLike overloads fill in defaults one at a time: a backslash as the escape
		/// character, then a null selection, then EVSearch.kPreferIndexed. For example,
		/// FindLike("abc") becomes FindLike("abc", '\\', null, kPreferIndexed).
		/// </summary>
		public virtual IVBitSet FindLike(string inValue) { return FindLike(inValue, '\\'); }
		/// <summary>
		/// MarshalAs U2 makes the char cross interop as a two-byte unsigned value.
		/// </summary>
		public virtual IVBitSet FindLike(string inValue, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U2)] char inEscape) 
			{ return FindLike(inValue, inEscape, null); }
		public virtual IVBitSet FindLike(string inValue, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U2)] char inEscape, IVBitSet inSelection) 
			{ return FindLike(inValue, inEscape, inSelection, EVSearch.kPreferIndexed); }

		/// <summary>
		/// Same chaining as FindLike: a missing selection becomes null, then a missing search
		/// preference becomes kPreferIndexed.
		/// </summary>
		public virtual IVBitSet FindRegEx(string inValue) { return FindRegEx(inValue, null); }
		public virtual IVBitSet FindRegEx(string inValue, IVBitSet inSelection) { return FindRegEx(inValue, inSelection, EVSearch.kPreferIndexed); }

		/// <summary>
		/// Returns the raw native field pointer unchanged. It is null for a field built with the
		/// parameterless constructor until a pointer is installed.
		/// </summary>
		public virtual unsafe fbl.I_Field *__getInternalPointer()
		{
			return mpField;
		}

		/// <summary>
		/// Protected so subclasses can read it. VBLOB, VString and VText also keep differently
		/// typed pointers, cast from the same pField they pass to the base constructor.
		/// </summary>
		protected unsafe fbl.I_Field *mpField;
	}

	/// <summary>
	/// Adds no state to VField. Both constructors and Dispose only forward to the base, so a
	/// VBinaryLink behaves exactly as a VField typed as IVBinaryLink.
	/// </summary>
	public class VBinaryLink :
	VField,
	IVBinaryLink
	{
		public unsafe VBinaryLink(fbl.I_Field *pField) :
		base(pField) { }
		public VBinaryLink()
		: base() {}

		public override void Dispose() { base.Dispose(); }
	}

	public class VBLOB :
	VField,
	IVBLOB
	{
		/// <summary>
		/// The same native pointer goes to the base as an I_Field and is kept here as an I_FldBlob,
		/// so both views address one object. The cast relies on pField really pointing to a BLOB
		/// field.
		/// </summary>
		public unsafe VBLOB(fbl.I_Field *pField)
		: base(pField) { mpBlob = (fbl.I_FldBlob *)pField; }

		public unsafe VBLOB()
		{
			bool vInitialised = false;
			// The flag becomes true only after the field has been initialised. Dispose therefore
			// runs only if the failure came first, and the bare throw rethrows the original
			// exception with its stack trace. The same pattern appears in the other constructors
			// that use vInitialised.
			try {
				mpBlob = null;
				vInitialised = true;
			}
			catch {
				if (!vInitialised) {
						Dispose();
				}
				throw;
			}
		}

		/// <summary>
		/// VField's disposal runs first, then the typed BLOB view is cleared. VPicture and VText
		/// reach this method through their own overrides.
		/// </summary>
		public override unsafe void Dispose()
		{
			base.Dispose();
			if (mpBlob != null) {
				mpBlob = null;
			}
		}

		/// <summary>
		/// Typed BLOB view of the field. It is null after the parameterless constructor and after
		/// Dispose.
		/// </summary>
		protected unsafe fbl.I_FldBlob *mpBlob;
	}


	/// <summary>
	/// Holds a reference to a native iterator. Dispose gives it back through fbl.Ref.Release and
	/// then nulls the field, so __getInternalPointerIterator returns null afterwards.
	/// </summary>
	public class VSetIterator : IDisposable
	{
		public virtual unsafe void Dispose()
		{
			fbl.Ref.Release(mpIter);
			mpIter = null;
		}

		public unsafe fbl.SetIterator *__getInternalPointerIterator()
		{
			return mpIter;
		}

		protected unsafe fbl.SetIterator *mpIter;
	}
	public abstract partial class VSet : IVSet, IDisposable
	{
		/// <summary>
		/// Each concrete set returns a new wrapper of its own type around a native copy, as
		/// VArraySet and VBitSet do below.
		/// </summary>
		public abstract IVSet Clone();

		public unsafe VSet()
		{
			mpSet = null;
		}

		public virtual unsafe fbl.Set *__getInternalPointer()
		{
			return mpSet;
		}

		/// <summary>
		/// Lets subclasses install a native set after construction through __setInternalPointer
		/// instead of assigning mpSet.
		/// </summary>
		protected unsafe void InitWithSet(fbl.Set *inSet)
		{
			__setInternalPointer(inSet);
		}

		/// <summary>
		/// Base-class view of the native set. The subclasses' Clone methods call through this
		/// pointer, not through their typed pointer.
		/// </summary>
		protected unsafe fbl.Set *mpSet;
	}

	public class VArraySet :
	VSet,
	IVArraySet,
	IDisposable
	{
		/// <summary>
		/// The base receives the pointer cast to fbl.Set, while mpArraySet keeps the array-set
		/// type, so both fields address the same native object. The vInitialised guard follows the
		/// pattern described in VBLOB.
		/// </summary>
		public unsafe VArraySet(fbl.ArraySet *pArraySet)
		: base((fbl.Set *)pArraySet) {
			bool vInitialised = false;
			try {
				mpArraySet = pArraySet;
				vInitialised = true;
			}
			catch {
				if (!vInitialised) {
						Dispose();
				}
				throw;
			}
		}

		/// <summary>
		/// VSet's disposal runs first, then the array-set view is cleared.
		/// </summary>
		public override unsafe void Dispose()
		{
			base.Dispose();
			if (mpArraySet != null) {
				mpArraySet = null;
			}
		}

		/// <summary>
		/// Clones through the base mpSet pointer, casts the native copy to ArraySet and wraps it in
		/// a new VArraySet that is independent of this one. The cast relies on the native clone of
		/// an array set being an array set.
		/// </summary>
		public override unsafe IVSet Clone() { return new VArraySet((fbl.ArraySet *)mpSet->Clone()); }

		public virtual unsafe fbl.ArraySet *__getInternalPointer_VArraySet()
		{
			return mpArraySet;
		}

		private unsafe fbl.ArraySet *mpArraySet;
	}

	/// <summary>
	/// The pointer constructor stores pCursor as given, without adding a reference. Dispose calls
	/// fbl.Ref.Release on it, so passing a pointer in hands this wrapper one reference that Dispose
	/// gives back.
	/// </summary>
	public class VCursor : IVCursor, IDisposable
	{
		public unsafe VCursor()
		{
			mpCursor = null;
		}

		public unsafe VCursor(fbl.vsql.I_Cursor *pCursor)
		{
			mpCursor = pCursor;
		}

		public virtual unsafe void Dispose()
		{
			fbl.Ref.Release(mpCursor);
			mpCursor = null;
		}

		public virtual unsafe fbl.vsql.I_Cursor *__getInternalPointer()
		{
			return mpCursor;
		}

		private unsafe fbl.vsql.I_Cursor *mpCursor;
	}

	public partial class VQueryResult : IVQueryResult, IDisposable
	{
		/// <summary>
		/// Installs the pointer through __setInternalPointer, whereas the parameterless constructor
		/// assigns the field directly.
		/// </summary>
		public unsafe VQueryResult(fbl.vsql.QueryResult *pQueryResult)
		{
			__setInternalPointer(pQueryResult);
		}

		public unsafe VQueryResult()
		{
			mpQueryResult = null;
		}

		public unsafe fbl.vsql.QueryResult *__getInternalPointer()
		{
			return mpQueryResult;
		}

		private unsafe fbl.vsql.QueryResult *mpQueryResult;
	}

	public partial class VConnection : IVConnection, IDisposable
	{
		/// <summary>
		/// Wraps an existing native connection by installing it through __setInternalPointer.
		/// </summary>
		public unsafe VConnection(fbl.I_Connection *inConnection)
		{
			__setInternalPointer(inConnection);
		}

		/// <summary>
		/// Builds the connection through InitSelf. Module1.log_return runs only after InitSelf
		/// returns, so if InitSelf throws, that call is skipped and the exception reaches the
		/// caller.
		/// </summary>
		public VConnection(string inHost, string inUserName, string inUserPassword, ushort inPort, ushort inTimeout, string inOptions)
		{
			InitSelf(inHost, inUserName, inUserPassword, inPort, inTimeout, inOptions);
			Module1.log_return();
		}

		public virtual unsafe void Dispose() { __setInternalPointer(null); }
		/// <summary>
		/// The SqlSelect overloads default, in order, to a client-side cursor, read-only locking,
		/// forward-only direction and null for the last argument, filling only what the caller left
		/// out. For example, SqlSelect(q, loc) keeps loc and adds kReadOnly, kForwardOnly and null.
		/// </summary>
		public virtual IVCursor SqlSelect(string inQuery) { return SqlSelect(inQuery, EVCursorLocation.kClientSide, EVLockType.kReadOnly, EVCursorDirection.kForwardOnly, null); }
		public virtual IVCursor SqlSelect(string inQuery, EVCursorLocation inCursorLocation) { return SqlSelect(inQuery, inCursorLocation, EVLockType.kReadOnly, EVCursorDirection.kForwardOnly, null); }
		public virtual IVCursor SqlSelect(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType) { return SqlSelect(inQuery, inCursorLocation, inLockType, EVCursorDirection.kForwardOnly, null); }
		public virtual IVCursor SqlSelect(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection) { return SqlSelect(inQuery, inCursorLocation, inLockType, inDirection, null); }

		/// <summary>
		/// Forwards with null for the second argument.
		/// </summary>
		public virtual uint SqlExecute(string inQuery) { return SqlExecute(inQuery, null); }
		/// <summary>
		/// Uses the same defaults as SqlSelect, but the result is an IVQueryResult instead of a
		/// cursor.
		/// </summary>
		public virtual IVQueryResult SqlQuery(string inQuery) { return SqlQuery(inQuery, EVCursorLocation.kClientSide, EVLockType.kReadOnly, EVCursorDirection.kForwardOnly, null); }
		public virtual IVQueryResult SqlQuery(string inQuery, EVCursorLocation inCursorLocation) { return SqlQuery(inQuery, inCursorLocation, EVLockType.kReadOnly, EVCursorDirection.kForwardOnly, null); }
		public virtual IVQueryResult SqlQuery(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType) { return SqlQuery(inQuery, inCursorLocation, inLockType, EVCursorDirection.kForwardOnly, null); }
		public virtual IVQueryResult SqlQuery(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection) { return SqlQuery(inQuery, inCursorLocation, inLockType, inDirection, null); }

		public virtual unsafe fbl.I_Connection *__getInternalPointer()
		{
			return mpConnection;
		}

		private unsafe fbl.I_Connection *mpConnection;
	}

	public class VServer : IVServer, IDisposable
	{
		/// <summary>
		/// Same release-then-null pattern as VCursor: the native server reference is released, and
		/// the accessor returns null afterwards.
		/// </summary>
		public virtual unsafe void Dispose()
		{
			fbl.Ref.Release(mpServer);
			mpServer = null;
		}

		public virtual unsafe fbl.vsql.I_Server *__getInternalPointer_Server()
		{
			return mpServer;
		}

		private unsafe fbl.vsql.I_Server *mpServer;
	}

	public class VBitSet :
	VSet,
	IVBitSet,
	IDisposable
	{
		/// <summary>
		/// Same construction as VArraySet: the base gets the fbl.Set view and mpBitSet keeps the
		/// BitSet view of one native object.
		/// </summary>
		public unsafe VBitSet(fbl.BitSet *pBitSet)
		: base((fbl.Set *)pBitSet) {
			bool vInitialised = false;
			try {
				mpBitSet = pBitSet;
				vInitialised = true;
			}
			catch {
				if (!vInitialised) {
						Dispose();
				}
				throw;
			}
		}

		public override unsafe void Dispose()
		{
			base.Dispose();
			if (mpBitSet != null) {
				mpBitSet = null;
			}
		}

		/// <summary>
		/// Clones through mpSet and casts the copy to BitSet. This relies on the native clone of a
		/// bit set being a bit set.
		/// </summary>
		public override unsafe IVSet Clone() { return new VBitSet((fbl.BitSet *)mpSet->Clone()); }

		public virtual unsafe fbl.BitSet *__getInternalPointer_VBitSet()
		{
			return mpBitSet;
		}

		private unsafe fbl.BitSet *mpBitSet;
	}

	public partial class VLink : IDisposable, IVLink
	{
		public unsafe VLink()
		{
			mpLink = null;
		}

		/// <summary>
		/// Clears the link through __setInternalPointer_Link with inBeRegistered set to true.
		/// VObjectPtr forwards this same setter to its inner link.
		/// </summary>
		public virtual unsafe void Dispose() { __setInternalPointer_Link(null, true); }

		public virtual unsafe fbl.I_Link *__getInternalPointer_Link()
		{
			return mpLink;
		}

		protected unsafe fbl.I_Link *mpLink;
	}

	public partial class VTable : IVTable, IDisposable
	{
		public unsafe VTable()
		{
			mpTable = null;
		}

		public virtual unsafe void Dispose() { __setInternalPointer(null); }
		/// <summary>
		/// The string and varchar creators default to EVFlag.fNone and null for the missing
		/// trailing arguments.
		/// </summary>
		public virtual IVField CreateStringField(string inName, int inMaxLength) { return CreateStringField(inName, inMaxLength, EVFlag.fNone, null); }
		public virtual IVField CreateStringField(string inName, int inMaxLength, EVFlag inFlags) { return CreateStringField(inName, inMaxLength, inFlags, null); }
		public virtual IVField CreateVarCharField(string inName, int inMaxLength) { return CreateVarCharField(inName, inMaxLength, EVFlag.fNone, null); }
		public virtual IVField CreateVarCharField(string inName, int inMaxLength, EVFlag inFlags) { return CreateVarCharField(inName, inMaxLength, inFlags, null); }
		/// <summary>
		/// The BLOB and picture creators pass false as the missing third argument.
		/// </summary>
		public virtual IVField CreateBLOBField(string inName, uint inSegmentSize) { return CreateBLOBField(inName, inSegmentSize, false); }
		public virtual IVField CreatePictureField(string inName, uint inSegmentSize) { return CreatePictureField(inName, inSegmentSize, false); }
		/// <summary>
		/// The text creators default to EVFlag.fNone and null, like the string creators.
		/// </summary>
		public virtual IVField CreateTextField(string inName, uint inSegmentSize) { return CreateTextField(inName, inSegmentSize, EVFlag.fNone, null); }
		public virtual IVField CreateTextField(string inName, uint inSegmentSize, EVFlag inFlags) { return CreateTextField(inName, inSegmentSize, inFlags, null); }
		/// <summary>
		/// The ObjectPtr creators default to EVOnDelete.kCascade and EVFlag.fNone. The overloads
		/// that take inLinkName are not virtual, unlike the others, so subclasses cannot override
		/// them.
		/// </summary>
		public IVField CreateObjectPtrField(string inName, string inLinkName, IVTable inTarget) { return CreateObjectPtrField(inName, inLinkName, inTarget, EVOnDelete.kCascade, EVFlag.fNone); }
		public virtual IVField CreateObjectPtrField(string inName, IVTable inTarget) { return CreateObjectPtrField(inName, inTarget, EVOnDelete.kCascade, EVFlag.fNone); }
		public IVField CreateObjectPtrField(string inName, string inLinkName, IVTable inTarget, EVOnDelete inOnDeletion) { return CreateObjectPtrField(inName, inLinkName, inTarget, inOnDeletion, EVFlag.fNone); }
		public virtual IVField CreateObjectPtrField(string inName, IVTable inTarget, EVOnDelete inOnDeletion) { return CreateObjectPtrField(inName, inTarget, inOnDeletion, EVFlag.fNone); }

		public virtual unsafe fbl.I_Table *__getInternalPointer()
		{
			return mpTable;
		}

		private unsafe fbl.I_Table *mpTable;
	}


	public partial class VDatabase : IVDatabase, IDisposable
	{
		/// <summary>
		/// Both constructors run InitLocal with a storage type and then Module1.log_return. The
		/// parameterless form uses EVStorageType.kDefault.
		/// </summary>
		public VDatabase()
		{
			InitLocal(EVStorageType.kDefault);
			Module1.log_return();
		}

		public VDatabase(EVStorageType inStorageType)
		{
			InitLocal(inStorageType);
			Module1.log_return();
		}

		/// <summary>
		/// The CreateTable overloads default to a permanent table with the default storage type.
		/// </summary>
		public virtual IVTable CreateTable(string inName) { return CreateTable(inName, EVTableKind.kTblPermanent, EVStorageType.kDefault); }
		public virtual IVTable CreateTable(string inName, EVTableKind inTableKind) { return CreateTable(inName, inTableKind, EVStorageType.kDefault); }
		/// <summary>
		/// Same defaults as the VConnection SqlSelect overloads: client side, read-only,
		/// forward-only, then null.
		/// </summary>
		public virtual IVCursor SqlSelect(string inQuery) { return SqlSelect(inQuery, EVCursorLocation.kClientSide, EVLockType.kReadOnly, EVCursorDirection.kForwardOnly, null); }
		public virtual IVCursor SqlSelect(string inQuery, EVCursorLocation inCursorLocation) { return SqlSelect(inQuery, inCursorLocation, EVLockType.kReadOnly, EVCursorDirection.kForwardOnly, null); }
		public virtual IVCursor SqlSelect(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType) { return SqlSelect(inQuery, inCursorLocation, inLockType, EVCursorDirection.kForwardOnly, null); }
		public virtual IVCursor SqlSelect(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection) { return SqlSelect(inQuery, inCursorLocation, inLockType, inDirection, null); }

		/// <summary>
		/// SqlExecute forwards null as the second argument, and SqlQuery uses the same defaults as
		/// SqlSelect.
		/// </summary>
		public virtual uint SqlExecute(string inQuery) { return SqlExecute(inQuery, null); }
		public virtual IVQueryResult SqlQuery(string inQuery) { return SqlQuery(inQuery, EVCursorLocation.kClientSide, EVLockType.kReadOnly, EVCursorDirection.kForwardOnly, null); }
		public virtual IVQueryResult SqlQuery(string inQuery, EVCursorLocation inCursorLocation) { return SqlQuery(inQuery, inCursorLocation, EVLockType.kReadOnly, EVCursorDirection.kForwardOnly, null); }
		public virtual IVQueryResult SqlQuery(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType) { return SqlQuery(inQuery, inCursorLocation, inLockType, EVCursorDirection.kForwardOnly, null); }
		public virtual IVQueryResult SqlQuery(string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection) { return SqlQuery(inQuery, inCursorLocation, inLockType, inDirection, null); }

		/// <summary>
		/// Returns the FBL-level pointer, not mpSqlDatabase.
		/// </summary>
		public virtual unsafe fbl.I_Database *__getInternalPointer()
		{
			return mpFblDatabase;
		}

		private unsafe fbl.vsql.I_SqlDatabase *mpSqlDatabase;
		private unsafe fbl.I_Database *mpFblDatabase;
		private  bool mLocal;
	}

	/// <summary>
	/// Like VBinaryLink, this adds no state; everything forwards to VField.
	/// </summary>
	public class VDate :
	VField,
	IVDate
	{
		public unsafe VDate(fbl.I_Field *pField)
		: base(pField) { }
		public VDate()
		: base() {}

		public override void Dispose() { base.Dispose(); }
	}

	/// <summary>
	/// Adds no state; constructors and Dispose forward to VField.
	/// </summary>
	public class VDateTime :
	VField,
	IVDateTime
	{
		public unsafe VDateTime(fbl.I_Field *pField)
		: base(pField) { }
		public VDateTime()
		: base() {}

		public override void Dispose() { base.Dispose(); }
	}

	public partial class VLink2 :
	VLink,
	IVLink2
	{
		/// <summary>
		/// Passes pLink and inBeRegistered to VLink's two-argument constructor. MarshalAs U1 makes
		/// the bool cross interop as a single byte.
		/// </summary>
		public unsafe VLink2(fbl.I_Link *pLink, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool inBeRegistered)
		: base(pLink, inBeRegistered) { }
		public VLink2()
		: base() {}

		public override void Dispose() { base.Dispose(); }
		/// <summary>
		/// Forwards with null as the second source link.
		/// </summary>
		public virtual void CopyLinksFrom(IVLink2 inSourceLink1) { CopyLinksFrom(inSourceLink1, null); }
	}

	/// <summary>
	/// Presents one object both as a field, through VField, and as a link, through IVLink and
	/// IVLink2, by forwarding every link member to mpVNETLink.
	/// </summary>
	public class VObjectPtr :
	VField,
	IVLink,
	IVLink2,
	IVObjectPtr
	{
		public VObjectPtr()
		{
			bool vInitialised = false;
			try {
				// The link starts out detached. It must be set before any forwarding member runs.
				mpVNETLink = null;
				vInitialised = true;
			}
			catch {
				if (!vInitialised) {
						Dispose();
				}
				throw;
			}
		}

		/// <summary>
		/// The field of an ObjectPtr and the link it stands for.
		/// </summary>
		internal unsafe VObjectPtr(fbl.I_Field *pField, VLink2 inLink)
		: base(pField) { mpVNETLink = inLink; }

		/// <summary>
		/// Disposes the field side first and then the owned link. The null-conditional call lets a
		/// detached VObjectPtr, built with the parameterless constructor, dispose without throwing.
		/// </summary>
		public override void Dispose()
		{
			base.Dispose();
			mpVNETLink?.Dispose();
		}

		/// <summary>
		/// ID and Name override VField's members, so reading the ID or renaming the ObjectPtr goes
		/// to the link, not to the field.
		/// </summary>
		public override int ID { get { return mpVNETLink.ID; } }
		public virtual  bool IsTemporary { [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] get { return mpVNETLink.IsTemporary; } }
		public virtual  ushort BranchCount { get { return mpVNETLink.BranchCount; } }
		public override string Name { get { return mpVNETLink.Name; } set { mpVNETLink.Name = value; } }
		public virtual EVOnDelete OnDelete { get { return mpVNETLink.OnDelete; } set { mpVNETLink.OnDelete = value; } }
		public virtual EVOnUpdate OnUpdate { get { return mpVNETLink.OnUpdate; } set { mpVNETLink.OnUpdate = value; } }
		public virtual  IVTable Owner { get { return mpVNETLink.Owner; } set { mpVNETLink.Owner = value; } }
		public virtual  EVLinkKind Kind { get { return mpVNETLink.Kind; } }
		/// <summary>
		/// The parameterless Flush passes true for inFlushTables.
		/// </summary>
		public virtual void Flush() { mpVNETLink.Flush(true); }
		public virtual void Flush([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool inFlushTables) { mpVNETLink.Flush(inFlushTables); }
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
		public virtual  bool IsBetween(IVTable inTableA, IVTable inTableB) { return mpVNETLink.IsBetween(inTableA, inTableB); }
		public virtual  IVTable Table(uint inIndex) { return mpVNETLink.Table(inIndex); }
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
		public virtual  bool IsLinked(uint[] inKeys) { return mpVNETLink.IsLinked(inKeys); }
		/// <summary>
		/// The three-argument CountLinked and FindLinked forward to the link's own three-argument
		/// overloads, so the link picks their direction. FindLinkedAsBitSet and
		/// FindExclusivelyLinked instead fix kFromParentToChild here.
		/// </summary>
		public virtual  uint CountLinked(uint inRecID, IVTable inTableA, IVTable inTableB) { return mpVNETLink.CountLinked(inRecID, inTableA, inTableB); }
		public virtual  uint CountLinked(uint inRecID, IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection) { return mpVNETLink.CountLinked(inRecID, inTableA, inTableB, inRecursionDirection); }
		public virtual  IVArraySet FindLinked(uint inRecID, IVTable inTableA, IVTable inTableB) { return mpVNETLink.FindLinked(inRecID, inTableA, inTableB); }
		public virtual  IVArraySet FindLinked(uint inRecID, IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection) { return mpVNETLink.FindLinked(inRecID, inTableA, inTableB, inRecursionDirection); }
		public virtual  IVBitSet FindLinkedAsBitSet(IVSet inSet, IVTable inTableA, IVTable inTableB) { return mpVNETLink.FindLinkedAsBitSet(inSet, inTableA, inTableB, EVRecursionDirection.kFromParentToChild); }
		public virtual  IVBitSet FindLinkedAsBitSet(IVSet inSet, IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection) { return mpVNETLink.FindLinkedAsBitSet(inSet, inTableA, inTableB, inRecursionDirection); }
		public virtual  IVArraySet FindExclusivelyLinked(uint inRecID, IVTable inTableA, IVTable inTableB) { return mpVNETLink.FindExclusivelyLinked(inRecID, inTableA, inTableB, EVRecursionDirection.kFromParentToChild); }
		public virtual  IVArraySet FindExclusivelyLinked(uint inRecID, IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection) { return mpVNETLink.FindExclusivelyLinked(inRecID, inTableA, inTableB, inRecursionDirection); }
		public virtual  IVBitSet FindAllLinked(IVTable inTableA, IVTable inTableB) { return mpVNETLink.FindAllLinked(inTableA, inTableB); }
		public virtual  IVBitSet FindAllLinked(IVTable inTableA, IVTable inTableB, EVRecursionDirection inRecursionDirection) { return mpVNETLink.FindAllLinked(inTableA, inTableB, inRecursionDirection); }
		public virtual void LinkRecords(uint inLeft, uint inRight) { mpVNETLink.LinkRecords(inLeft, inRight); }
		/// <summary>
		/// When mpVNETLink is null, the call silently does nothing instead of throwing, unlike the
		/// overloads that call mpVNETLink directly.
		/// </summary>
		public virtual void LinkRecords(uint[] inKeys) { mpVNETLink?.LinkRecords(inKeys); }
		public virtual void UnlinkRecords(uint inLeft, uint inRight) { mpVNETLink.UnlinkRecords(inLeft, inRight); }
		/// <summary>
		/// Defaults to kFromParentToChild. Like the other UnlinkRecords overloads except the
		/// two-uint form, it does nothing when no link is attached.
		/// </summary>
		public virtual void UnlinkRecords(uint inRecID, IVTable inTableA) { mpVNETLink?.UnlinkRecords(inRecID, inTableA, EVRecursionDirection.kFromParentToChild); }
		public virtual void UnlinkRecords(uint inRecID, IVTable inTableA, EVRecursionDirection inRecursionDirection) { mpVNETLink?.UnlinkRecords(inRecID, inTableA, inRecursionDirection); }
		public virtual void UnlinkRecords(uint[] inKeys) { mpVNETLink?.UnlinkRecords(inKeys); }
		/// <summary>
		/// The DeleteLinkedRecords and DeleteAllLinkedRecords overloads default to
		/// kFromParentToChild and call mpVNETLink directly.
		/// </summary>
		public virtual void DeleteLinkedRecords(uint inRecID, IVTable inTableA) { mpVNETLink.DeleteLinkedRecords(inRecID, inTableA, EVRecursionDirection.kFromParentToChild); }
		public virtual void DeleteLinkedRecords(uint inRecID, IVTable inTableA, EVRecursionDirection inRecursionDirection) { mpVNETLink.DeleteLinkedRecords(inRecID, inTableA, inRecursionDirection); }
		public virtual void DeleteAllLinkedRecords(IVTable inTableA) { mpVNETLink.DeleteAllLinkedRecords(inTableA, EVRecursionDirection.kFromParentToChild); }
		public virtual void DeleteAllLinkedRecords(IVTable inTableA, EVRecursionDirection inRecursionDirection) { mpVNETLink.DeleteAllLinkedRecords(inTableA, inRecursionDirection); }
		/// <summary>
		/// Both raw-link accessors go to the inner VLink2, so the pointer returned or installed
		/// belongs to that link, not to the field side.
		/// </summary>
		public virtual unsafe fbl.I_Link *__getInternalPointer_Link() { return mpVNETLink.__getInternalPointer_Link(); }
		public virtual unsafe void __setInternalPointer_Link(fbl.I_Link *inLink, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool inBeRegistered) { mpVNETLink.__setInternalPointer_Link(inLink, inBeRegistered); }

		public virtual  EVLinkType LeftType { get { return mpVNETLink.LeftType; } }
		public virtual  EVLinkType RightType { get { return mpVNETLink.RightType; } }
		/// <summary>
		/// Forwards with null as the second source link.
		/// </summary>
		public virtual void CopyLinksFrom(IVLink2 inSourceLink1) { mpVNETLink.CopyLinksFrom(inSourceLink1, null); }
		public virtual void CopyLinksFrom(IVLink2 inSourceLink1, IVLink2 inSourceLink2) { mpVNETLink.CopyLinksFrom(inSourceLink1, inSourceLink2); }
		public virtual void CopyLinksTo(IVLink2 inDestinationLink1, IVLink2 inDestinationLink2) { mpVNETLink.CopyLinksTo(inDestinationLink1, inDestinationLink2); }

		/// <summary>
		/// The link that every link member forwards to. Dispose disposes it, and within this class
		/// only the internal constructor gives it a non-null value.
		/// </summary>
		protected VLink2 mpVNETLink;
	}

	public class VPicture :
	VBLOB,
	IVPicture
	{
		/// <summary>
		/// Chains to VBLOB, so this field is also kept there as an I_FldBlob.
		/// </summary>
		public unsafe VPicture(fbl.I_Field *pField)
		: base(pField) { }
		public VPicture()
		: base() {}

		public override void Dispose() { base.Dispose(); }

		/// <summary>
		/// Returns how many palette entries a bitmap info header describes, or 0 when the header
		/// cannot be read or the format has no palette. IsBadReadPtr checks the 40 bytes of a
		/// BITMAPINFOHEADER before any field is read, and a non-zero result means the memory is not
		/// readable.
		/// </summary>
		public unsafe uint GetColorsInPalette(tagBITMAPINFOHEADER *lpBI)
		{
			if (Module1.IsBadReadPtr(lpBI, 40)!=0) {
				return 0;
			}
			uint dwClrUsed;
			ushort wBitCount;
			// A non-zero biClrUsed is the exact palette size and takes priority over the bit count.
			dwClrUsed = lpBI->biClrUsed;
			if (dwClrUsed!=0) {
				return dwClrUsed;
			}
			// biBitCount is used only when biClrUsed is 0.
			wBitCount = lpBI->biBitCount;
			// Below 16 bits the palette has 2 to the power of the bit count entries: 1 bit gives
			// 2, 4 give 16, 8 give 256, and 0 gives 1. Bit counts of 16, 24 and 32 reach the final
			// return and give 0.
			if (wBitCount<16) {
				return (uint)(1<<wBitCount);
			}
			return 0;
		}
	}

	public class VString :
	VField,
	IVString
	{
		/// <summary>
		/// The base keeps the pointer as an I_Field and this class keeps it as an I_FldString, so
		/// both address one native string field.
		/// </summary>
		public unsafe VString(fbl.I_Field *pField)
		: base(pField) { mpStringField = (fbl.I_FldString *)pField; }

		public unsafe VString()
		{
			bool vInitialised = false;
			try {
				mpStringField = null;
				vInitialised = true;
			}
			catch {
				if (!vInitialised) {
						Dispose();
				}
				throw;
			}
		}

		/// <summary>
		/// VField's disposal runs first, then the string view is cleared.
		/// </summary>
		public override unsafe void Dispose()
		{
			base.Dispose();
			if (mpStringField != null) {
				mpStringField = null;
			}
		}

		protected unsafe fbl.I_FldString *mpStringField;
	}

	public class VText :
	VBLOB,
	IVText
	{
		/// <summary>
		/// VBLOB keeps this pointer as an I_FldBlob and this class also keeps it as an I_FldString,
		/// so one native text field is reachable as a field, a BLOB and a string.
		/// </summary>
		public unsafe VText(fbl.I_Field *pField)
		: base(pField) { mpStringField = (fbl.I_FldString *)pField; }

		/// <summary>
		/// The implicit call to VBLOB's parameterless constructor runs first and sets mpBlob to
		/// null before mpStringField is cleared here.
		/// </summary>
		public unsafe VText()
		{
			bool vInitialised = false;
			try {
				mpStringField = null;
				vInitialised = true;
			}
			catch {
				if (!vInitialised) {
						Dispose();
				}
				throw;
			}
		}

		/// <summary>
		/// VBLOB's disposal, which itself runs VField's, happens before the string view is cleared.
		/// </summary>
		public override unsafe void Dispose()
		{
			base.Dispose();
			if (mpStringField != null) {
				mpStringField = null;
			}
		}

		/// <summary>
		/// Separate from VString's field of the same name, because VText derives from VBLOB, not
		/// from VString.
		/// </summary>
		protected unsafe fbl.I_FldString *mpStringField;
	}

	public class VTime :
	VField,
	IVTime
	{
		/// <summary>
		/// Adds no state; constructors and Dispose forward to VField.
		/// </summary>
		public unsafe VTime(fbl.I_Field *pField)
		: base(pField) { }
		public VTime()
		: base() {}

		public override void Dispose() { base.Dispose(); }
	}

	public partial class Valentina
	{
		/// <summary>
		/// Forwards the fixed value 10485760 to the one-argument InitClient.
		/// </summary>
		public static void InitClient()
		{
			InitClient(10485760);
		}

		/// <summary>
		/// Writes the message, then two line terminators, so each entry is followed by a blank
		/// line: "abc" yields "abc", a line break and an empty line. The writer is flushed only
		/// when Module1.gV4NET_FlushLog is set. Otherwise the text can stay in the StreamWriter's
		/// buffer until a later flush or close.
		/// </summary>
		public static void WriteToLog(string inMsg)
		{
			System.IO.StreamWriter vLogFile = GetLogFile();
			vLogFile.Write(inMsg);
			vLogFile.WriteLine();
			vLogFile.WriteLine();
			if (Module1.gV4NET_FlushLog) {
				vLogFile.Flush();
			}
		}

		/// <summary>
		/// Static, so one field serves every caller in the process, and it starts out null.
		/// </summary>
		protected static System.IO.StreamWriter mpLogFile = null;
	}
	public partial class VReport : IVReport, IDisposable
	{
		/// <summary>
		/// Installs the native report through __setInternalPointer rather than assigning mpReport.
		/// </summary>
		public unsafe VReport(fbl.vsql.I_VReport *pReport)
		{
			__setInternalPointer(pReport);
		}

		/// <summary>
		/// Missing page arguments default to 0: PrintToBuffer(t) becomes PrintToBuffer(t, 0, 0),
		/// and PrintToBuffer(t, 3) becomes PrintToBuffer(t, 3, 0).
		/// </summary>
		public string PrintToBuffer(EVReportPrintType inPrintType, uint inStartPageIndex) { return PrintToBuffer(inPrintType, inStartPageIndex, 0); }
		public string PrintToBuffer(EVReportPrintType inPrintType) { return PrintToBuffer(inPrintType, 0, 0); }
		/// <summary>
		/// PrintToDisk uses the same defaults. Only its three-argument form is virtual.
		/// </summary>
		public virtual void PrintToDisk(string inPath, EVReportPrintType inPrintType, uint inStartPageIndex) { PrintToDisk(inPath, inPrintType, inStartPageIndex, 0); }
		public void PrintToDisk(string inPath, EVReportPrintType inPrintType) { PrintToDisk(inPath, inPrintType, 0, 0); }

		private unsafe fbl.vsql.I_VReport *mpReport;
	}

	public partial class VProject : IVProject, IDisposable
	{
		/// <summary>
		/// Reports can be made by name or by index. Either way, the missing arguments default to a
		/// client-side, read-only, forward-only cursor and null, as in SqlSelect.
		/// </summary>
		public virtual IVReport MakeNewReport(string inReportName, IVDatabase inDataSource, string inQuery) { return MakeNewReport(inReportName, inDataSource, inQuery, EVCursorLocation.kClientSide, EVLockType.kReadOnly, EVCursorDirection.kForwardOnly, null); }
		public virtual IVReport MakeNewReport(string inReportName, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation) { return MakeNewReport(inReportName, inDataSource, inQuery, inCursorLocation, EVLockType.kReadOnly, EVCursorDirection.kForwardOnly, null); }
		public virtual IVReport MakeNewReport(string inReportName, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType) { return MakeNewReport(inReportName, inDataSource, inQuery, inCursorLocation, inLockType, EVCursorDirection.kForwardOnly, null); }
		public virtual IVReport MakeNewReport(string inReportName, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection) { return MakeNewReport(inReportName, inDataSource, inQuery, inCursorLocation, inLockType, inDirection, null); }
		public virtual IVReport MakeNewReport(uint inReportIndex, IVDatabase inDataSource, string inQuery) { return MakeNewReport(inReportIndex, inDataSource, inQuery, EVCursorLocation.kClientSide, EVLockType.kReadOnly, EVCursorDirection.kForwardOnly, null); }
		public virtual IVReport MakeNewReport(uint inReportIndex, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation) { return MakeNewReport(inReportIndex, inDataSource, inQuery, inCursorLocation, EVLockType.kReadOnly, EVCursorDirection.kForwardOnly, null); }
		public virtual IVReport MakeNewReport(uint inReportIndex, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType) { return MakeNewReport(inReportIndex, inDataSource, inQuery, inCursorLocation, inLockType, EVCursorDirection.kForwardOnly, null); }
		public virtual IVReport MakeNewReport(uint inReportIndex, IVDatabase inDataSource, string inQuery, EVCursorLocation inCursorLocation, EVLockType inLockType, EVCursorDirection inDirection) { return MakeNewReport(inReportIndex, inDataSource, inQuery, inCursorLocation, inLockType, inDirection, null); }

		private unsafe fbl.vsql.I_VProject *mpProject;
	}
}
