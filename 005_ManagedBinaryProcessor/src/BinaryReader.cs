/*
 * Defines the abstract reader contract and EvenByteDeltaReader, which passes each call on to a
 * native EBDReader and a native EBDDataRow. The constructor allocates both objects with
 * NativeMethods.OperatorNew. Every later method checks that the pointers it needs are non-null; if
 * one is null, it returns a default (code 101, count 0 or false). Read passes the row object to
 * EBDReader.Read, so the native reader fills the shared row. The status queries do not call native
 * code: each reads a single byte at a fixed offset inside the reader object.
 */
using System;
using System.Runtime.InteropServices;

namespace ManagedBinaryProcessor
{
	public abstract partial class BinaryReader
	{
		public abstract ManagedErrorCodes Open(string strWorkingFolder, string strConnectionInfo);

		public abstract void Close();

		public abstract ManagedErrorCodes Read();

		public abstract short GetDefinitionCount();

		/// <summary>
		/// Results come back through the ref parameters, and the return value carries only the
		/// status code.
		/// </summary>
		public abstract ManagedErrorCodes GetColumnID(short nPosition, ref string strColumnID);

		public abstract ManagedErrorCodes GetColumn(string rColumnID, ref ColumnValue pColumnValue);

		public abstract ManagedErrorCodes GetColumn(short nPosition, ref ColumnValue pColumnValue);

		public abstract ManagedErrorCodes GetOriginalValue(short nPosition, ref ColumnValue pOriginalValue);

		public abstract ManagedErrorCodes GetEncodedValue(short nPosition, ref ColumnValue pEncodedValue);

		public abstract ManagedErrorCodes GetBaseValue(short nPosition, ref ColumnValue pBaseValue);

		public abstract ManagedErrorCodes GetColumnDefinition(short nPosition, ref ColumnDefinition pColumnDef);

		public abstract void GetVersionInfo(ref short rMajor, ref short rMinor);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool IsOpen();

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool IsOpenWithProblems();

		public abstract ManagedErrorCodes GetHeader(ref string strHeader);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool IsLoggingOn();

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool IsRedefinition();

		public abstract void DetermineAllDataBlocks(ref DataBlockArray dataBlockArray);

		public BinaryReader()
		{
		}

		/// <summary>
		/// GC.SuppressFinalize runs first, so the explicit Finalize call is not repeated later by
		/// the garbage collector.
		/// </summary>
		public void Dispose()
		{
			System.GC.SuppressFinalize(this);
			Finalize();
		}
	}

	public partial class EvenByteDeltaReader : BinaryReader
	{
		/// <summary>
		/// This field is null if the native allocation returned null, and each method below treats
		/// that case as "not available".
		/// </summary>
		private unsafe EBDReader* m_pEBDReader;

		/// <summary>
		/// This is the single row buffer that every Read call fills.
		/// </summary>
		private unsafe EBDDataRow* m_pEBDDataRow;

		public unsafe EvenByteDeltaReader()
		{
			bool flag = false;
			try
			{
				// flag2 is set only after EBDReader.Create returns, so if Create throws, the
				// finally block frees the raw 288-byte block instead of leaking it.
				EBDReader* ptr2 = (EBDReader*)NativeMethods.OperatorNew(288u);
				bool flag2 = false;
				EBDReader* pEBDReader;
				try
				{
					if (ptr2 != null)
					{
						pEBDReader = EBDReader.Create(ptr2);
					}
					else
					{
						pEBDReader = null;
					}
					flag2 = true;
				}
				finally
				{
					if (!flag2)
					{
						NativeMethods.OperatorDelete(ptr2);
					}
				}
				m_pEBDReader = pEBDReader;
				// The data row is created only after m_pEBDReader is stored, so a failure here
				// still leaves the reader pointer set for Dispose.
				EBDDataRow* ptr = (EBDDataRow*)NativeMethods.OperatorNew(68u);
				bool flag3 = false;
				EBDDataRow* pEBDDataRow;
				try
				{
					if (ptr != null)
					{
						pEBDDataRow = EBDDataRow.Create(ptr);
					}
					else
					{
						pEBDDataRow = null;
					}
					flag3 = true;
				}
				finally
				{
					if (!flag3)
					{
						NativeMethods.OperatorDelete(ptr);
					}
				}
				m_pEBDDataRow = pEBDDataRow;
				flag = true;
			}
			finally
			{
				// If any step threw before flag was set, Dispose runs so the object is finalized
				// even though the constructor did not finish.
				if (!flag)
				{
					Dispose();
				}
			}
		}

		public override unsafe void Close()
		{
			// Close does nothing when the reader was never created, and it returns no status.
			EBDReader* pEBDReader = m_pEBDReader;
			if (pEBDReader != null)
			{
				EBDReader.Close(pEBDReader);
			}
		}

		public override unsafe ManagedErrorCodes Read()
		{
			// 101 is MEC_INVALID_REQUEST, which is returned when either native object is missing.
			// Otherwise the native status code is cast straight to ManagedErrorCodes.
			int num = 101;
			EBDReader* pEBDReader = m_pEBDReader;
			if (pEBDReader != null)
			{
				EBDDataRow* pEBDDataRow = m_pEBDDataRow;
				if (pEBDDataRow != null)
				{
					num = EBDReader.Read(pEBDReader, pEBDDataRow);
				}
			}
			return (ManagedErrorCodes)num;
		}

		public override unsafe short GetDefinitionCount()
		{
			EBDReader* pEBDReader = m_pEBDReader;
			short result = 0;
			if (pEBDReader != null)
			{
				return EBDReader.GetDefinitionCount(pEBDReader);
			}
			return result;
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public override unsafe bool IsOpen()
		{
			int result;
			EBDReader* pEBDReader = m_pEBDReader;
			// A nonzero byte at offset 284 of the native reader counts as open. A null reader
			// reports closed.
			if (pEBDReader != null && *((byte*)pEBDReader + 284) != 0)
			{
				result = 1;
			}
			else
			{
				result = 0;
			}
			return (byte)result != 0;
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public override unsafe bool IsOpenWithProblems()
		{
			int result = 0;
			EBDReader* pEBDReader = m_pEBDReader;
			if (pEBDReader != null)
			{
				EBDReader* ptr = pEBDReader;
				// Both byte 284 and byte 285 must be nonzero, so this can be true only when IsOpen
				// is also true.
				if (*((byte*)ptr + 284) != 0 && *((byte*)ptr + 285) != 0)
				{
					result = 1;
				}
			}
			return (byte)result != 0;
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public override unsafe bool IsLoggingOn()
		{
			EBDReader* pEBDReader = m_pEBDReader;
			bool result = false;
			if (pEBDReader != null)
			{
				// Byte 55 of the native reader holds this flag. The writer uses the same offset
				// for its logging flag.
				result = (*((byte*)pEBDReader + 55) != 0);
			}
			return result;
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public virtual unsafe bool IsExternalLoggingOn()
		{
			EBDReader* pEBDReader = m_pEBDReader;
			bool result = false;
			if (pEBDReader != null)
			{
				// Byte 54 holds the external-logging flag.
				result = (*((byte*)pEBDReader + 54) != 0);
			}
			return result;
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public override unsafe bool IsRedefinition()
		{
			EBDReader* pEBDReader = m_pEBDReader;
			bool result = false;
			if (pEBDReader != null)
			{
				// Byte 286 is nonzero for a redefinition. A null reader reports false.
				result = (*((byte*)pEBDReader + 286) != 0);
			}
			return result;
		}

		/// <summary>
		/// This has the same body as the base Dispose, under a separate name.
		/// </summary>
		public void Dispose4()
		{
			System.GC.SuppressFinalize(this);
			Finalize();
		}
	}
}
