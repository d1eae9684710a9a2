/*
 * ColumnValue owns a native ColumnVariant that it allocates in 48-byte blocks, either empty or
 * copied from another ColumnValue. Type and null state are read from fixed offsets in that
 * variant, while assignment and comparison go through ColumnVariant functions. Within the
 * assembly, op_Implicit and the protected SetValue let reader and writer code exchange the raw
 * variant pointer.
 */
using System;
using System.Runtime.InteropServices;

namespace ManagedBinaryProcessor
{
	public partial class ColumnValue
	{
		private unsafe ColumnVariant* m_pColumnVariant;

		public unsafe ColumnValue(ColumnValue columnValue)
		{
			ColumnVariant* ptr = (ColumnVariant*)NativeMethods.OperatorNew(48u);
			bool flag = false;
			ColumnVariant* pColumnVariant;
			try
			{
				if (ptr != null)
				{
					// The new variant is built from the source's native variant, so the two
					// ColumnValue objects do not share storage.
					pColumnVariant = ColumnVariant.CreateWithColumnVariant(ptr, columnValue.m_pColumnVariant);
				}
				else
				{
					pColumnVariant = null;
				}
				flag = true;
			}
			finally
			{
				// The block is freed only if the ColumnVariant factory threw, because flag is set
				// just after it returns.
				if (!flag)
				{
					NativeMethods.OperatorDelete(ptr);
				}
			}
			m_pColumnVariant = pColumnVariant;
		}

		public unsafe ColumnValue()
		{
			ColumnVariant* ptr = (ColumnVariant*)NativeMethods.OperatorNew(48u);
			bool flag = false;
			ColumnVariant* pColumnVariant;
			try
			{
				if (ptr != null)
				{
					pColumnVariant = ColumnVariant.CreateColumnVariant(ptr);
				}
				else
				{
					pColumnVariant = null;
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
			m_pColumnVariant = pColumnVariant;
		}

		/// <summary>
		/// The new keyword hides object.GetType. The native type field is read as an int at offset
		/// 12 and cast to ManagedColumnTypes, and the result is 0 (MCT_NUMERIC) when there is no
		/// variant.
		/// </summary>
		public new unsafe ManagedColumnTypes GetType()
		{
			int num = 0;
			ColumnVariant* pColumnVariant = m_pColumnVariant;
			if (pColumnVariant != null)
			{
				num = *(int*)((byte*)pColumnVariant + 12);
			}
			return (ManagedColumnTypes)num;
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public unsafe bool IsNull()
		{
			int result;
			ColumnVariant* pColumnVariant = m_pColumnVariant;
			// A nonzero byte at offset 8 marks a null value. A missing variant counts as not null.
			if (pColumnVariant != null && *((byte*)pColumnVariant + 8) != 0)
			{
				result = 1;
			}
			else
			{
				result = 0;
			}
			return (byte)result != 0;
		}

		/// <summary>
		/// Takes a raw native variant and copies it in through ColumnVariant.Assign.
		/// </summary>
		protected internal unsafe void SetValue(ColumnVariant* ebdData)
		{
			ColumnVariant* pColumnVariant = m_pColumnVariant;
			if (pColumnVariant != null)
			{
				ColumnVariant.Assign(pColumnVariant, ebdData);
			}
		}

		/// <summary>
		/// The managed overload uses ColumnVariant.Set instead, reading from the other object's
		/// native variant.
		/// </summary>
		public unsafe void SetValue(ColumnValue rColumnValue)
		{
			ColumnVariant* pColumnVariant = m_pColumnVariant;
			if (pColumnVariant != null)
			{
				ColumnVariant.Set(pColumnVariant, rColumnValue.m_pColumnVariant);
			}
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public unsafe bool Equals(ColumnValue rValue)
		{
			int result = 0;
			ColumnVariant* pColumnVariant = m_pColumnVariant;
			if (pColumnVariant != null)
			{
				ColumnVariant* pRHS = rValue.m_pColumnVariant;
				// The result is false if either side has no native variant. Otherwise
				// ColumnVariant.Equal decides.
				if (pRHS != null && ColumnVariant.Equal(pColumnVariant, pRHS))
				{
					result = 1;
				}
			}
			return (byte)result != 0;
		}

		/// <summary>
		/// This returns the internal pointer rather than a copy, so the pointer is valid only while
		/// this ColumnValue's variant is.
		/// </summary>
		[System.Runtime.CompilerServices.SpecialName]
		protected internal static unsafe ColumnVariant* op_Implicit(ColumnValue val)
		{
			return val.m_pColumnVariant;
		}

		public void Dispose()
		{
			System.GC.SuppressFinalize(this);
			Finalize();
		}
	}
}
