using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

/// <summary>
/// The fixed 28-byte size matches the block that EvenByteDeltaWriter allocates for m_strFileName.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 28)]
public struct ManagedString
{
	[SpecialName]
	public static unsafe void CopyFrom(ManagedString* target, ManagedString* source)
	{
		// The target is constructed as a copy of the source in place, so it must be uninitialised
		// storage.
		std.BasicString.Create((std.BasicString*)target, (std.BasicString*)source);
	}

	[SpecialName]
	public static unsafe void Release(ManagedString* target)
	{
		std.BasicString.Destroy((std.BasicString*)target);
	}
}
