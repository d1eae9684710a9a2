/*
 * ColumnDefinition wraps a native EBDDefinition pointer that is supplied by derived classes
 * through the protected constructor. Derived classes reach it through GetEBDDefinition, and other
 * code reaches it through an implicit conversion. The infrequently-changes flag lives in byte 36
 * of that native object.
 */
using System;
using System.Runtime.InteropServices;

namespace ManagedBinaryProcessor
{
	public abstract partial class ColumnDefinition
	{
		/// <summary>
		/// This pointer is only ever assigned by the protected constructor, and a null value makes
		/// the flag accessors do nothing.
		/// </summary>
		private unsafe EBDDefinition* m_pEBDDefinition;

		public abstract ManagedColumnTypes GetColumnType();

		public unsafe void SetInfrequentlyChangesFlag([MarshalAs(UnmanagedType.U1)] bool bInfrequentlyChanges)
		{
			EBDDefinition* pEBDDefinition = m_pEBDDefinition;
			if (pEBDDefinition != null)
			{
				*(bool*)((byte*)pEBDDefinition + 36) = bInfrequentlyChanges;
			}
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public unsafe bool GetInfrequentlyChangesFlag()
		{
			int result;
			EBDDefinition* pEBDDefinition = m_pEBDDefinition;
			// Returns false when no native definition is attached.
			if (pEBDDefinition != null && *((byte*)pEBDDefinition + 36) != 0)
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
		/// This exposes the raw native pointer, so a ColumnDefinition can be passed wherever an
		/// EBDDefinition* is expected.
		/// </summary>
		public static unsafe implicit operator EBDDefinition*(ColumnDefinition val)
		{
			return val.m_pEBDDefinition;
		}

		/// <summary>
		/// The private parameterless constructor forces every derived class to supply a native
		/// pointer.
		/// </summary>
		private ColumnDefinition()
		{
		}

		protected unsafe ColumnDefinition(EBDDefinition* pEBDDefinition)
		{
			m_pEBDDefinition = pEBDDefinition;
		}

		protected unsafe EBDDefinition* GetEBDDefinition()
		{
			return m_pEBDDefinition;
		}

		public void Dispose()
		{
			System.GC.SuppressFinalize(this);
			Finalize();
		}
	}
}
