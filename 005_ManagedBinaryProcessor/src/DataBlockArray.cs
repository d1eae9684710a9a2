/*
 * DataBlockArray keeps a list of int offsets in a native vector that it creates as an empty
 * 16-byte block. StoreOffsets appends values from another vector, and GetSize and GetOffset read
 * them back. Both readers compute the element count from the pointers at offsets 4 and 8 and
 * return 0 for a missing or empty vector.
 */
using System;

namespace ManagedBinaryProcessor
{
	public partial class DataBlockArray
	{
		private unsafe std.Vector* m_pOffsetArray;

		public unsafe DataBlockArray()
		{
			std.Vector* ptr = (std.Vector*)NativeMethods.OperatorNew(16u);
			bool flag = false;
			std.Vector* ptr2;
			try
			{
				if (ptr != null)
				{
					*(int*)((byte*)ptr + 4) = 0;
					*(int*)((byte*)ptr + 8) = 0;
					*(int*)((byte*)ptr + 12) = 0;
					ptr2 = ptr;
				}
				else
				{
					ptr2 = null;
				}
				flag = true;
			}
			finally
			{
				if (!flag)
				{
					NativeMethods.OperatorDelete(ptr);
				}
			}
			m_pOffsetArray = ptr2;
		}

		public unsafe int GetSize()
		{
			uint num;
			std.Vector* pOffsetArray = m_pOffsetArray;
			if (pOffsetArray != null)
			{
				std.Vector* ptr = pOffsetArray;
				num = (uint)(*(int*)((byte*)ptr + 4));
				int result;
				if (0u == num)
				{
					result = 0;
				}
				else
				{
					// The count is (end - begin) >> 2, the number of 4-byte ints. For example,
					// begin 1000 and end 1012 give 12 >> 2 = 3.
					result = *(int*)((byte*)ptr + 8) - (int)num >> 2;
				}
				return result;
			}
			return 0;
		}

		public unsafe int GetOffset(int position)
		{
			std.Vector* pOffsetArray = m_pOffsetArray;
			if (pOffsetArray != null && position >= 0)
			{
				uint num;
				std.Vector* ptr = pOffsetArray;
				num = (uint)(*(int*)((byte*)ptr + 4));
				if (0u != num)
				{
					int num2 = *(int*)((byte*)ptr + 8) - (int)num >> 2;
					// The unsigned comparison rejects positions past the end, and the earlier
					// check already rejected negative ones. Out-of-range positions return 0, just
					// as a stored 0 would.
					if ((uint)position < (uint)num2)
					{
						return *std.Vector.ElementAt(pOffsetArray, (uint)position);
					}
				}
			}
			return 0;
		}

		protected internal unsafe void StoreOffsets(std.Vector* offsetArray)
		{
			uint num = 0u;
			// Values are appended to whatever is already stored, and the array is not cleared
			// first, so calling this twice duplicates entries.
			if (0u < std.Vector.Size(offsetArray))
			{
				do
				{
					bool inRange = false;
					uint num2 = (uint)(*(int*)((byte*)offsetArray + 4));
					if (0u != num2)
					{
						int num3 = *(int*)((byte*)offsetArray + 8) - (int)num2 >> 2;
						inRange = num < (uint)num3;
					}
					if (!inRange)
					{
						// The range check runs again on each pass, and an index outside the source
						// vector reaches the invalid-parameter handler before the push.
						NativeMethods._invalid_parameter_noinfo();
					}
					// The element address is begin + num ints, and the pointed-to value is pushed
					// onto this array's vector.
					std.Vector.PushBack(m_pOffsetArray, *(int**)((byte*)offsetArray + 4) + num);
					num += 1u;
				}
				while (num < std.Vector.Size(offsetArray));
			}
		}

		public void Dispose()
		{
			System.GC.SuppressFinalize(this);
			Finalize();
		}
	}
}
