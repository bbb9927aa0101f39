// Stand-in for the native database kernel (fbl, fbl.vsql) that V4NET wraps, not the kernel itself.
// Each kernel type is an unmanaged struct, handed out by pointer, that leads to a managed object of
// this stand-in. A local database is an in-memory SQLite database whose record IDs are row ids, a
// connection hands SQL on to a MariaDB server, and the report renderer only lays a query's rows out
// in pages of plain text or HTML. Enumerations travel as V4NET's values.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using MySqlConnector;

namespace fbl
{
	/// <summary>A kernel error; HResult is the code of the engine that raised it.</summary>
	public class Error : Exception
	{
		public Error(int inCode, string inMessage) : base(inMessage) { HResult = inCode; }
	}

	public static unsafe class Ref
	{
		internal static T* New<T>(object inObject) where T : unmanaged
		{
			IntPtr* p = (IntPtr*)Marshal.AllocHGlobal(IntPtr.Size);
			*p = GCHandle.ToIntPtr(GCHandle.Alloc(inObject));
			return (T*)p;
		}

		internal static T Get<T>(IntPtr inHandle) { return (T)GCHandle.FromIntPtr(inHandle).Target; }

		/// <summary>Lets go of one pointer; a database or connection behind it is closed.</summary>
		public static void Release(void* inPointer)
		{
			if (inPointer == null) return;
			GCHandle h = GCHandle.FromIntPtr(*(IntPtr*)inPointer);
			(h.Target as IDisposable)?.Dispose();
			h.Free();
			Marshal.FreeHGlobal((IntPtr)inPointer);
		}
	}

	/// <summary>The rows and column names a statement returned, and how many rows it changed.</summary>
	internal class Rows : List<object[]>
	{
		internal string[] Names;
		internal uint Affected;
	}

	/// <summary>SQL on a local database or on a server connection.</summary>
	internal class Sql : IDisposable
	{
		internal DbConnection C;
		internal int Links;

		public void Dispose() { C.Dispose(); }

		internal Sql Open()
		{
			try { C.Open(); }
			catch (DbException e) { throw Fail(e); }
			if (C is SqliteConnection) Run("PRAGMA recursive_triggers = ON");
			return this;
		}

		internal static string Q(string inName) { return "\"" + inName.Replace("\"", "\"\"") + "\""; }

		internal static Error Fail(DbException e) { return new Error(e is SqliteException s ? s.SqliteErrorCode : ((MySqlException)e).Number, e.Message); }

		/// <summary>Binds are :1, :2 ... on SQLite and ? on the server.</summary>
		internal Rows Run(string inQuery, params object[] inBinds)
		{
			try {
				using DbCommand cmd = C.CreateCommand();
				cmd.CommandText = inQuery;
				for (int i = 0; inBinds != null && i < inBinds.Length; i++) {
					DbParameter p = cmd.CreateParameter();
					p.ParameterName = C is SqliteConnection ? ":" + (i + 1) : "";
					p.Value = inBinds[i] ?? DBNull.Value;
					cmd.Parameters.Add(p);
				}
				using DbDataReader r = cmd.ExecuteReader();
				Rows rows = new Rows { Names = Enumerable.Range(0, r.FieldCount).Select(r.GetName).ToArray() };
				while (r.Read()) {
					object[] row = new object[r.FieldCount];
					r.GetValues(row);
					rows.Add(row);
				}
				r.Close();
				rows.Affected = (uint)Math.Max(r.RecordsAffected, 0);
				return rows;
			}
			catch (DbException e) { throw Fail(e); }
		}

		internal uint[] Ids(string inQuery, params object[] inBinds)
		{
			return Run(inQuery, inBinds).Where(r => r[0] is not DBNull).Select(r => Convert.ToUInt32(r[0])).ToArray();
		}
	}

	internal class Tbl
	{
		internal Sql Db;
		internal string Name;
		internal int Fields;
		internal string Q { get { return Sql.Q(Name); } }

		internal Fld Add(Fld inField, string inName, string inType)
		{
			Db.Run($"ALTER TABLE {Q} ADD COLUMN {Sql.Q(inName)} {inType}");
			inField.T = this;
			inField.Name = inName;
			inField.ID = ++Fields;
			return inField;
		}
	}

	internal class Fld
	{
		internal Tbl T;
		internal string Name;
		internal int ID;
	}

	/// <summary>
	/// An ObjectPtr field and its link: each record of the table T holding the field points to at
	/// most one record of Target. Left is Target (one), right is T (many).
	/// </summary>
	internal class Lnk : Fld
	{
		internal Tbl Target, Owner;
		internal string LinkName;
		internal int LinkID, OnDelete, OnUpdate;
		string C { get { return Sql.Q(Name); } }

		/// <summary>From a target record down to the records pointing at it; on a table linked to itself
		/// only kFromParentToChild (0) goes down.</summary>
		bool Down(Tbl inA, int inDirection) { return inA == Target && (inA != T || inDirection == 0); }

		internal Tbl Other(Tbl inA) { return inA == Target ? T : Target; }

		internal uint[] Find(uint inRecID, Tbl inA, int inDirection)
		{
			return Down(inA, inDirection)
				? T.Db.Ids($"SELECT RecID FROM {T.Q} WHERE {C} = :1", inRecID)
				: T.Db.Ids($"SELECT {C} FROM {T.Q} WHERE RecID = :1", inRecID);
		}

		internal uint[] FindAll(Tbl inA, int inDirection)
		{
			return T.Db.Ids($"SELECT RecID FROM {inA.Q}").SelectMany(r => Find(r, inA, inDirection)).Distinct().ToArray();
		}

		internal uint[] FindExclusively(uint inRecID, Tbl inA, int inDirection)
		{
			return Find(inRecID, inA, inDirection).Where(b => Find(b, Other(inA), 1 - inDirection).All(a => a == inRecID)).ToArray();
		}

		internal bool IsLinked(uint inLeft, uint inRight) { return T.Db.Ids($"SELECT RecID FROM {T.Q} WHERE {C} = :1 AND RecID = :2", inLeft, inRight).Length > 0; }

		internal void Link(uint inLeft, uint inRight) { T.Db.Run($"UPDATE {T.Q} SET {C} = :1 WHERE RecID = :2", inLeft, inRight); }

		internal void Unlink(uint inLeft, uint inRight) { T.Db.Run($"UPDATE {T.Q} SET {C} = NULL WHERE {C} = :1 AND RecID = :2", inLeft, inRight); }

		internal void Unlink(uint inRecID, Tbl inA, int inDirection)
		{
			T.Db.Run($"UPDATE {T.Q} SET {C} = NULL WHERE " + (Down(inA, inDirection) ? C : "RecID") + " = :1", inRecID);
		}

		internal void Delete(Tbl inB, IEnumerable<uint> inRecIDs)
		{
			foreach (uint r in inRecIDs) T.Db.Run($"DELETE FROM {inB.Q} WHERE RecID = :1", r);
		}

		/// <summary>kCascade (1) deletes the records pointing to a deleted target record; else they point to none.</summary>
		internal void SetOnDelete(int inOnDelete)
		{
			OnDelete = inOnDelete;
			T.Db.Run($"DROP TRIGGER IF EXISTS link{LinkID}; CREATE TRIGGER link{LinkID} AFTER DELETE ON {Target.Q} BEGIN "
				+ (inOnDelete == 1 ? $"DELETE FROM {T.Q}" : $"UPDATE {T.Q} SET {C} = NULL") + $" WHERE {C} = OLD.RecID; END");
		}

		internal void CopyFrom(Lnk inSource)
		{
			foreach (object[] pair in inSource.T.Db.Run($"SELECT {inSource.C}, RecID FROM {inSource.T.Q} WHERE {inSource.C} IS NOT NULL")) {
				uint left = Convert.ToUInt32(pair[0]), right = Convert.ToUInt32(pair[1]);
				if (inSource.Target == Target) Link(left, right); else Link(right, left);
			}
		}
	}

	internal class Report
	{
		internal const int PageRows = 10;
		internal string Name;
		internal Rows Rows;
	}

	public struct I_IndexStyle { internal IntPtr h; }
	public struct I_FldBlob { internal IntPtr h; }
	public struct I_FldString { internal IntPtr h; }
	public struct SetIterator { internal IntPtr h; }
	public struct ArraySet { internal IntPtr h; }
	public struct BitSet { internal IntPtr h; }

	/// <summary>A set of record IDs; ArraySet and BitSet are views of it.</summary>
	public unsafe struct Set
	{
		internal IntPtr h;
		internal static Set* Of(IEnumerable<uint> inIDs) { return Ref.New<Set>(new SortedSet<uint>(inIDs)); }
		internal static SortedSet<uint> IDs(Set* inSet) { return Ref.Get<SortedSet<uint>>(inSet->h); }
		public uint[] ToArray() { return Ref.Get<SortedSet<uint>>(h).ToArray(); }
		public Set* Clone() { return Of(Ref.Get<SortedSet<uint>>(h)); }
	}

	public unsafe struct I_Field
	{
		internal IntPtr h;
		Fld F { get { return Ref.Get<Fld>(h); } }
		public int ID { get { return F.ID; } }
		public string Name
		{
			get { return F.Name; }
			set { Fld f = F; f.T.Db.Run($"ALTER TABLE {f.T.Q} RENAME COLUMN {Sql.Q(f.Name)} TO {Sql.Q(value)}"); f.Name = value; }
		}

		/// <summary>SQL LIKE with the escape character, narrowed to the selection when one is given.</summary>
		public BitSet* FindLike(string inValue, char inEscape, Set* inSelection)
		{
			Fld f = F;
			return Found(f.T.Db.Ids($"SELECT RecID FROM {f.T.Q} WHERE {Sql.Q(f.Name)} LIKE :1 ESCAPE :2", inValue, inEscape.ToString()), inSelection);
		}

		public BitSet* FindRegEx(string inValue, Set* inSelection)
		{
			Fld f = F;
			Regex re = new Regex(inValue);
			return Found(f.T.Db.Run($"SELECT RecID, {Sql.Q(f.Name)} FROM {f.T.Q}").Where(r => r[1] is string s && re.IsMatch(s)).Select(r => Convert.ToUInt32(r[0])), inSelection);
		}

		static BitSet* Found(IEnumerable<uint> inIDs, Set* inSelection)
		{
			return (BitSet*)Set.Of(inSelection == null ? inIDs : inIDs.Intersect(Set.IDs(inSelection)));
		}

		/// <summary>The link of an ObjectPtr field.</summary>
		public I_Link* Link() { return Ref.New<I_Link>((Lnk)F); }
	}

	public unsafe struct I_Table
	{
		internal IntPtr h;
		internal Tbl T { get { return Ref.Get<Tbl>(h); } }

		/// <summary>A column of the given SQL type; with a method it is computed from that expression.</summary>
		public I_Field* CreateField(string inName, string inType, string inMethod)
		{
			return Ref.New<I_Field>(T.Add(new Fld(), inName, inType + (inMethod == null ? "" : $" AS ({inMethod})")));
		}

		public I_Field* CreateObjectPtrField(string inName, string inLinkName, I_Table* inTarget, int inOnDelete)
		{
			Tbl t = T;
			Lnk l = new Lnk { Target = inTarget->T, Owner = t, LinkName = inLinkName, LinkID = ++t.Db.Links };
			t.Add(l, inName, "INTEGER");
			l.SetOnDelete(inOnDelete);
			return Ref.New<I_Field>(l);
		}
	}

	public unsafe struct I_Link
	{
		internal IntPtr h;
		Lnk L { get { return Ref.Get<Lnk>(h); } }
		public int ID { get { return L.LinkID; } }
		public bool IsTemporary { get { return false; } }
		public ushort BranchCount { get { return 2; } }
		public string Name { get { return L.LinkName; } set { L.LinkName = value; } }
		public int OnDelete { get { return L.OnDelete; } set { L.SetOnDelete(value); } }
		public int OnUpdate { get { return L.OnUpdate; } set { L.OnUpdate = value; } }
		public I_Table* Owner { get { return Ref.New<I_Table>(L.Owner); } set { L.Owner = value->T; } }
		/// <summary>kObjectPtr (0).</summary>
		public int Kind { get { return 0; } }
		/// <summary>kOne (0) on the left, kMany (1) on the right.</summary>
		public int LeftType { get { return 0; } }
		public int RightType { get { return 1; } }
		/// <summary>Nothing is held back: every change is in the database at once.</summary>
		public void Flush(bool inFlushTables) { }
		public bool IsBetween(I_Table* inA, I_Table* inB)
		{
			Lnk l = L;
			Tbl a = inA->T, b = inB->T;
			return (a == l.Target && b == l.T) || (a == l.T && b == l.Target);
		}
		public I_Table* Table(uint inIndex) { return Ref.New<I_Table>(inIndex == 0 ? L.Target : L.T); }
		public bool IsLinked(uint inLeft, uint inRight) { return L.IsLinked(inLeft, inRight); }
		public uint CountLinked(uint inRecID, I_Table* inA, int inDirection) { return (uint)L.Find(inRecID, inA->T, inDirection).Length; }
		public ArraySet* FindLinked(uint inRecID, I_Table* inA, int inDirection) { return (ArraySet*)Set.Of(L.Find(inRecID, inA->T, inDirection)); }
		public BitSet* FindLinkedAsBitSet(Set* inSet, I_Table* inA, int inDirection)
		{
			Lnk l = L;
			Tbl a = inA->T;
			return (BitSet*)Set.Of(Set.IDs(inSet).SelectMany(r => l.Find(r, a, inDirection)));
		}
		public ArraySet* FindExclusivelyLinked(uint inRecID, I_Table* inA, int inDirection) { return (ArraySet*)Set.Of(L.FindExclusively(inRecID, inA->T, inDirection)); }
		public BitSet* FindAllLinked(I_Table* inA, int inDirection) { return (BitSet*)Set.Of(L.FindAll(inA->T, inDirection)); }
		public void LinkRecords(uint inLeft, uint inRight) { L.Link(inLeft, inRight); }
		public void UnlinkRecords(uint inLeft, uint inRight) { L.Unlink(inLeft, inRight); }
		public void UnlinkRecords(uint inRecID, I_Table* inA, int inDirection) { L.Unlink(inRecID, inA->T, inDirection); }
		public void DeleteLinkedRecords(uint inRecID, I_Table* inA, int inDirection) { Lnk l = L; l.Delete(l.Other(inA->T), l.Find(inRecID, inA->T, inDirection)); }
		public void DeleteAllLinkedRecords(I_Table* inA, int inDirection) { Lnk l = L; l.Delete(l.Other(inA->T), l.FindAll(inA->T, inDirection)); }
		public void CopyLinksFrom(I_Link* inSource) { L.CopyFrom(inSource->L); }
	}

	public unsafe struct I_Database
	{
		internal IntPtr h;
		public static I_Database* CreateLocal() { return Ref.New<I_Database>(new Sql { C = new SqliteConnection("Data Source=:memory:") }.Open()); }
		public I_Table* CreateTable(string inName)
		{
			Sql db = Ref.Get<Sql>(h);
			db.Run($"CREATE TABLE {Sql.Q(inName)} (RecID INTEGER PRIMARY KEY)");
			return Ref.New<I_Table>(new Tbl { Db = db, Name = inName });
		}
	}

	/// <summary>A connection to a MariaDB server.</summary>
	public unsafe struct I_Connection
	{
		internal IntPtr h;
		static int sCacheSize;
		public static void InitClient(int inCacheSize) { sCacheSize = inCacheSize; }

		/// <summary>inOptions, where not empty, are settings of the connection string.</summary>
		public static I_Connection* Open(string inHost, string inUserName, string inUserPassword, ushort inPort, ushort inTimeout, string inOptions)
		{
			MySqlConnectionStringBuilder settings = new MySqlConnectionStringBuilder(inOptions ?? "") {
				Server = inHost, UserID = inUserName, Password = inUserPassword, Port = inPort, ConnectionTimeout = inTimeout };
			return Ref.New<I_Connection>(new Sql { C = new MySqlConnection(settings.ConnectionString) }.Open());
		}

		public vsql.I_Cursor* SqlSelect(string inQuery, object[] inBinds) { return vsql.I_Cursor.Of(Ref.Get<Sql>(h).Run(inQuery, inBinds)); }
		public uint SqlExecute(string inQuery, object[] inBinds) { return Ref.Get<Sql>(h).Run(inQuery, inBinds).Affected; }
		public vsql.QueryResult* SqlQuery(string inQuery, object[] inBinds) { return Ref.New<vsql.QueryResult>(Ref.Get<Sql>(h).Run(inQuery, inBinds)); }
	}
}

namespace fbl.vsql
{
	public struct I_Server { internal IntPtr h; }

	/// <summary>The rows a query returned.</summary>
	public unsafe struct I_Cursor
	{
		internal IntPtr h;
		internal static I_Cursor* Of(Rows inRows) { return Ref.New<I_Cursor>(inRows); }
		public int RecordCount { get { return Ref.Get<Rows>(h).Count; } }
		public object Value(int inRecord, string inField) { Rows r = Ref.Get<Rows>(h); return r[inRecord][Array.IndexOf(r.Names, inField)]; }
	}

	/// <summary>A cursor when the statement returned rows, else the count of rows it changed.</summary>
	public unsafe struct QueryResult
	{
		internal IntPtr h;
		public I_Cursor* Cursor { get { Rows r = Ref.Get<Rows>(h); return r.Names.Length > 0 ? I_Cursor.Of(r) : null; } }
		public uint Affected { get { return Ref.Get<Rows>(h).Affected; } }
	}

	public unsafe struct I_SqlDatabase
	{
		internal IntPtr h;
		internal Rows Run(string inQuery, object[] inBinds) { return Ref.Get<Sql>(h).Run(inQuery, inBinds); }
		public I_Cursor* SqlSelect(string inQuery, object[] inBinds) { return I_Cursor.Of(Run(inQuery, inBinds)); }
		public uint SqlExecute(string inQuery, object[] inBinds) { return Run(inQuery, inBinds).Affected; }
		public QueryResult* SqlQuery(string inQuery, object[] inBinds) { return Ref.New<QueryResult>(Run(inQuery, inBinds)); }
	}

	/// <summary>A report project: a text file naming its reports, one a line.</summary>
	public unsafe struct I_VProject
	{
		internal IntPtr h;
		public static I_VProject* Open(string inPath) { return Ref.New<I_VProject>(File.ReadAllLines(inPath).Where(l => l.Trim() != "").ToList()); }

		public I_VReport* MakeNewReport(string inReportName, I_SqlDatabase* inDataSource, string inQuery, object[] inBinds)
		{
			if (!Ref.Get<List<string>>(h).Contains(inReportName)) throw new Error(1, $"The project has no report {inReportName}.");
			return Ref.New<I_VReport>(new Report { Name = inReportName, Rows = inDataSource->Run(inQuery, inBinds) });
		}

		public I_VReport* MakeNewReport(uint inReportIndex, I_SqlDatabase* inDataSource, string inQuery, object[] inBinds)
		{
			return MakeNewReport(Ref.Get<List<string>>(h).ElementAtOrDefault((int)inReportIndex) ?? "#" + inReportIndex, inDataSource, inQuery, inBinds);
		}
	}

	/// <summary>The renderer's stand-in: pages of Report.PageRows rows under the report's name, as
	/// plain text (0) or HTML (1). Pages count from 1; 0 as first or last means from the first or to the last.</summary>
	public unsafe struct I_VReport
	{
		internal IntPtr h;
		public string Print(int inPrintType, uint inStartPage, uint inEndPage)
		{
			Report r = Ref.Get<Report>(h);
			bool html = inPrintType == 1;
			int pages = Math.Max(1, (r.Rows.Count + Report.PageRows - 1) / Report.PageRows);
			StringBuilder sb = new StringBuilder();
			for (int p = Math.Max((int)inStartPage, 1); p <= (inEndPage == 0 ? pages : Math.Min((int)inEndPage, pages)); p++) {
				sb.Append(html ? $"<h1>{WebUtility.HtmlEncode(r.Name)}, page {p}</h1>\n<table>\n" : $"{r.Name}, page {p}\n");
				foreach (object[] row in r.Rows.Skip((p - 1) * Report.PageRows).Take(Report.PageRows).Prepend(r.Rows.Names))
					sb.Append(html ? "<tr><td>" + string.Join("</td><td>", row.Select(v => WebUtility.HtmlEncode(Convert.ToString(v)))) + "</td></tr>\n" : string.Join("\t", row) + "\n");
				if (html) sb.Append("</table>\n");
			}
			return sb.ToString();
		}

		public void PrintToDisk(string inPath, int inPrintType, uint inStartPage, uint inEndPage) { File.WriteAllText(inPath, Print(inPrintType, inStartPage, inEndPage)); }
	}
}
