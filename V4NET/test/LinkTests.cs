/*
 * xUnit tests of ObjectPtr links, each on a fresh database with two Persons, three Phones and an
 * Owner pointer from Phones to Persons. The constructor links person 1 to phones 1 and 2 and,
 * through the array form, person 2 to phone 3, and the tests check searches, unlinking, cascading
 * deletes, self-links, copying and disposal against that layout.
 */
using V4NET;
using Xunit;

public class LinkTests
{
	readonly VDatabase mDb = new VDatabase();
	readonly IVTable mPersons, mPhones;
	readonly VObjectPtr mOwner;

	public LinkTests()
	{
		mPersons = mDb.CreateTable("Persons");
		mPhones = mDb.CreateTable("Phones");
		mOwner = (VObjectPtr)mPhones.CreateObjectPtrField("Owner", mPersons);
		mDb.SqlExecute("INSERT INTO Persons DEFAULT VALUES; INSERT INTO Persons DEFAULT VALUES");
		mDb.SqlExecute("INSERT INTO Phones DEFAULT VALUES; INSERT INTO Phones DEFAULT VALUES; INSERT INTO Phones DEFAULT VALUES");
		mOwner.LinkRecords(1, 1);
		mOwner.LinkRecords(1, 2);
		// The array holds left then right, here person 2 and phone 3.
		mOwner.LinkRecords(new uint[] { 2, 3 });
	}

	static uint[] IDs(IVSet inSet) { return DatabaseTests.IDs(inSet); }

	[Fact]
	public void RecordsLinkedThroughAnObjectPtrAreFoundBothWays()
	{
		Assert.Equal("Owner", mOwner.Name);
		Assert.Equal(EVLinkType.kMany, mOwner.RightType);
		Assert.True(mOwner.IsBetween(mPhones, mPersons));
		Assert.True(mOwner.IsLinked(new uint[] { 1, 2 }));
		Assert.Equal(new uint[] { 1, 2 }, IDs(mOwner.FindLinked(1, mPersons, mPhones)));
		Assert.Equal(2u, mOwner.CountLinked(1, mPersons, mPhones));
		Assert.Equal(new uint[] { 2 }, IDs(mOwner.FindLinked(3, mPhones, mPersons)));
		Assert.Equal(new uint[] { 1, 2, 3 }, IDs(mOwner.FindAllLinked(mPersons, mPhones)));
		Assert.Equal(new uint[] { 2 }, IDs(mOwner.FindExclusivelyLinked(3, mPhones, mPersons)));
		// Person 1 also owns phone 2, so phone 1 has no exclusive owner.
		Assert.Empty(IDs(mOwner.FindExclusivelyLinked(1, mPhones, mPersons)));
		Assert.Equal(new uint[] { 1 }, IDs(mOwner.FindLinkedAsBitSet(mOwner.FindLinked(1, mPersons, mPhones), mPhones, mPersons)));
	}

	[Fact]
	public void UnlinkedRecordsAreNoLongerFound()
	{
		mOwner.UnlinkRecords(1, 2);
		Assert.Equal(new uint[] { 1 }, IDs(mOwner.FindLinked(1, mPersons, mPhones)));
		mOwner.UnlinkRecords(new uint[] { 2, 3 });
		// After the two unlinks only phone 1 is still linked, to person 1, and this removes that
		// last link.
		mOwner.UnlinkRecords(1, mPersons);
		Assert.Empty(IDs(mOwner.FindAllLinked(mPersons, mPhones)));
	}

	[Fact]
	public void DeletingAnOwnerCascadesToItsPhones()
	{
		Assert.Equal(EVOnDelete.kCascade, mOwner.OnDelete);
		mOwner.DeleteLinkedRecords(1, mPhones);
		// Deleting the person linked to phone 1, person 1, cascades to phones 1 and 2, so only
		// phone 3 still has an owner.
		Assert.Equal(new uint[] { 3 }, IDs(mOwner.FindLike("%")));
		mOwner.OnDelete = EVOnDelete.kSetNull;
		mOwner.DeleteAllLinkedRecords(mPhones);
		// Under kSetNull, deleting person 2 leaves phone 3 with a null Owner instead of removing
		// it.
		Assert.Equal(1u, mDb.SqlExecute("DELETE FROM Phones WHERE Owner IS NULL"));
	}

	[Fact]
	public void OnATableLinkedToItselfTheDirectionPicksTheWay()
	{
		VObjectPtr parent = (VObjectPtr)mPersons.CreateObjectPtrField("Parent", "Children", mPersons);
		parent.LinkRecords(1, 2);
		// Name reports the link's name, Children, not the field's.
		Assert.Equal("Children", parent.Name);
		Assert.Equal(new uint[] { 2 }, IDs(parent.FindLinked(1, mPersons, mPersons, EVRecursionDirection.kFromParentToChild)));
		Assert.Equal(new uint[] { 1 }, IDs(parent.FindLinked(2, mPersons, mPersons, EVRecursionDirection.kFromChildToParent)));
	}

	[Fact]
	public void LinksAreCopiedBetweenLinksOverTheSameTables()
	{
		VObjectPtr user = (VObjectPtr)mPhones.CreateObjectPtrField("User", mPersons);
		mOwner.CopyLinksTo(user, null);
		Assert.Equal(new uint[] { 1, 2 }, IDs(user.FindLinked(1, mPersons, mPhones)));
	}

	[Fact]
	public unsafe void DisposingTheObjectPtrDisposesItsLink()
	{
		mOwner.Dispose();
		Assert.True(mOwner.__getInternalPointer_Link() == null);
	}

	[Fact]
	public void WithoutALinkTheArrayFormsDoNothing()
	{
		VObjectPtr detached = new VObjectPtr();
		detached.LinkRecords(new uint[] { 1, 2 });
		detached.UnlinkRecords(new uint[] { 1, 2 });
		// The array forms return quietly without a link, while the pair form reaches the null link
		// pointer and throws.
		Assert.Throws<System.NullReferenceException>(() => detached.LinkRecords(1, 2));
		detached.Dispose();
	}
}
