// A local database with a table of people, rows added by SQL, and the records that FindLike and
// FindRegEx find among them.
using System;
using V4NET;

unsafe
{
	VDatabase db = new VDatabase();
	IVTable people = db.CreateTable("People");
	IVField name = people.CreateStringField("Name", 40);
	people.CreateVarCharField("City", 40);
	foreach (string[] row in new[] { new[] { "Anna", "Berlin" }, new[] { "Jan", "Hamburg" }, new[] { "Johanna", "Bremen" }, new[] { "Peter", "Munich" } })
		db.SqlExecute("INSERT INTO People (Name, City) VALUES (:1, :2)", row);

	foreach ((string search, IVBitSet found) in new[] { ("FindLike '%an%'", name.FindLike("%an%")), ("FindRegEx '^J.*n$'", name.FindRegEx("^J.*n$")) }) {
		Console.WriteLine(search + ":");
		foreach (uint id in found.__getInternalPointer()->ToArray()) {
			VCursor person = (VCursor)db.SqlSelect("SELECT Name, City FROM People WHERE RecID = :1", EVCursorLocation.kClientSide, EVLockType.kReadOnly, EVCursorDirection.kForwardOnly, new object[] { id });
			Console.WriteLine($"  record {id}: {person.__getInternalPointer()->Value(0, "Name")} from {person.__getInternalPointer()->Value(0, "City")}");
			person.Dispose();
		}
	}
	db.Dispose();
}
