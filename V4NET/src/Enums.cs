/*
 * Option codes for the wrapper's calls; OnDelete, recursion direction and report format are cast
 * to int for the kernel, so a value's position fixes its code, kCascade being 1.
 */
namespace V4NET
{
	public enum EVSearch { kPreferIndexed }
	public enum EVFlag { fNone }
	public enum EVOnDelete { kSetNull, kCascade }
	public enum EVOnUpdate { }
	public enum EVLinkKind { kObjectPtr }
	public enum EVLinkType { kOne, kMany }
	public enum EVRecursionDirection { kFromParentToChild, kFromChildToParent }
	public enum EVCursorLocation { kClientSide }
	public enum EVLockType { kReadOnly }
	public enum EVCursorDirection { kForwardOnly }
	public enum EVStorageType { kDefault }
	public enum EVTableKind { kTblPermanent }
	public enum EVReportPrintType { kText, kHTML }
}
