/*
 * An empty BinaryProcessor whose Dispose suppresses finalization and then calls Finalize directly.
 */
namespace ManagedBinaryProcessor
{
	public partial class BinaryProcessor
	{
		public BinaryProcessor()
		{
		}

		public void Dispose()
		{
			System.GC.SuppressFinalize(this);
			Finalize();
		}
	}
}
