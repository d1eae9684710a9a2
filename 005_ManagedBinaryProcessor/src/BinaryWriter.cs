/*
 * Defines the abstract writer contract and EvenByteDeltaWriter, which passes each call on to a
 * native EBDWriter. The constructor allocates that writer and a 28-byte ManagedString for a file
 * name, which it initialises as an empty native string. Close, Commit, Write and LockDefinitions
 * each return code 101 when the writer pointer is null; otherwise they return the native status
 * unchanged. The logging switches write bytes 55 and 54 of the native writer directly, and the
 * matching queries read those same bytes back, so the flags exist only inside the native object.
 */
using System;
using System.Runtime.InteropServices;

namespace ManagedBinaryProcessor
{
	public abstract partial class BinaryWriter
	{
		public abstract ManagedErrorCodes Open(string strConnectionInfo);

		public abstract ManagedErrorCodes Close();

		public abstract ManagedErrorCodes Commit();

		public abstract ManagedErrorCodes Write();

		/// <summary>
		/// The column can be addressed either by its string ID or by its position.
		/// </summary>
		public abstract ManagedErrorCodes SetColumn(string strColumnID, ColumnValue rColumnValue);

		public abstract ManagedErrorCodes SetColumn(short nPosition, ColumnValue rColumnValue);

		/// <summary>
		/// The position assigned to the new column comes back through pPosition.
		/// </summary>
		public abstract ManagedErrorCodes DefineColumn(ref short pPosition, ColumnDefinition rColumnDef);

		public abstract ManagedErrorCodes LockDefinitions();

		public abstract ManagedErrorCodes GetBinaryInfo(ref string pszBuffer);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool IsOpen();

		public abstract ManagedErrorCodes GetHeader(ref string strHeader);

		public abstract void ActivateLogging([MarshalAs(UnmanagedType.U1)] bool bLog);

		public abstract void ActivateExternalLogging([MarshalAs(UnmanagedType.U1)] bool bLog);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool IsLoggingOn();

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool IsExternalLoggingOn();

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool IsRedefinition();

		public abstract short EstimatedRowSize();

		public BinaryWriter()
		{
		}

		public void Dispose()
		{
			System.GC.SuppressFinalize(this);
			Finalize();
		}
	}

	public partial class EvenByteDeltaWriter : BinaryWriter
	{
		private unsafe EBDWriter* m_pWriter;

		private unsafe ManagedString* m_strFileName;

		public unsafe EvenByteDeltaWriter()
		{
			bool flag = false;
			try
			{
				// flag2 becomes true only after EBDWriter.Create returns, so the finally block
				// frees the raw 292-byte block only if Create threw.
				EBDWriter* ptr2 = (EBDWriter*)NativeMethods.OperatorNew(292u);
				bool flag2 = false;
				EBDWriter* ptr3;
				try
				{
					if (ptr2 != null)
					{
						ptr3 = EBDWriter.Create(ptr2);
					}
					else
					{
						ptr3 = null;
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
				m_pWriter = ptr3;
				// The name string gets its own guarded allocation, and it is initialised with
				// std.BasicString.Create rather than an EBD factory.
				ManagedString* ptr = (ManagedString*)NativeMethods.OperatorNew(28u);
				bool flag3 = false;
				ManagedString* ptr4;
				try
				{
					if (ptr != null)
					{
						// The string is created in place inside the raw block, and the same
						// pointer is then used as the ManagedString.
						std.BasicString.Create((std.BasicString*)ptr);
						ptr4 = ptr;
					}
					else
					{
						ptr4 = null;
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
				m_strFileName = ptr4;
				flag = true;
			}
			finally
			{
				// If construction stopped part way, Dispose finalizes the object. Any pointer
				// assigned before the failure is already stored in its field.
				if (!flag)
				{
					Dispose();
				}
			}
		}

		public override unsafe ManagedErrorCodes Close()
		{
			// When there is no native writer, 101 (MEC_INVALID_REQUEST) is returned without
			// calling native code.
			int num = 101;
			EBDWriter* pEBDWriter = m_pWriter;
			if (pEBDWriter != null)
			{
				num = EBDWriter.Close(pEBDWriter);
			}
			return (ManagedErrorCodes)num;
		}

		public override unsafe ManagedErrorCodes Commit()
		{
			int num = 101;
			EBDWriter* pEBDWriter = m_pWriter;
			if (pEBDWriter != null)
			{
				num = EBDWriter.Commit(pEBDWriter);
			}
			return (ManagedErrorCodes)num;
		}

		public override unsafe ManagedErrorCodes Write()
		{
			int num = 101;
			EBDWriter* pEBDWriter = m_pWriter;
			if (pEBDWriter != null)
			{
				num = EBDWriter.Write(pEBDWriter);
			}
			return (ManagedErrorCodes)num;
		}

		public override unsafe ManagedErrorCodes LockDefinitions()
		{
			int num = 101;
			EBDWriter* pEBDWriter = m_pWriter;
			if (pEBDWriter != null)
			{
				num = EBDWriter.LockDefinitions(pEBDWriter);
			}
			return (ManagedErrorCodes)num;
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public override unsafe bool IsOpen()
		{
			int result;
			EBDWriter* pEBDWriter = m_pWriter;
			// As in the reader, a nonzero byte at offset 284 means open.
			if (pEBDWriter != null && *((byte*)pEBDWriter + 284) != 0)
			{
				result = 1;
			}
			else
			{
				result = 0;
			}
			return (byte)result != 0;
		}

		public override unsafe void ActivateLogging([MarshalAs(UnmanagedType.U1)] bool bLog)
		{
			EBDWriter* pEBDWriter = m_pWriter;
			if (pEBDWriter != null)
			{
				*(bool*)((byte*)pEBDWriter + 55) = bLog;
			}
		}

		public override unsafe void ActivateExternalLogging([MarshalAs(UnmanagedType.U1)] bool bLog)
		{
			EBDWriter* pEBDWriter = m_pWriter;
			if (pEBDWriter != null)
			{
				*(bool*)((byte*)pEBDWriter + 54) = bLog;
			}
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public override unsafe bool IsLoggingOn()
		{
			EBDWriter* pEBDWriter = m_pWriter;
			if (pEBDWriter != null)
			{
				return *((byte*)pEBDWriter + 55) != 0;
			}
			return false;
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public override unsafe bool IsExternalLoggingOn()
		{
			EBDWriter* pEBDWriter = m_pWriter;
			if (pEBDWriter != null)
			{
				return *((byte*)pEBDWriter + 54) != 0;
			}
			return false;
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public override bool IsRedefinition()
		{
			// Unlike the reader, the writer reports false here without consulting native state.
			return false;
		}

		public override unsafe short EstimatedRowSize()
		{
			EBDWriter* pEBDWriter = m_pWriter;
			short result = 0;
			if (pEBDWriter != null)
			{
				// Returns 0 when there is no native writer.
				return EBDWriter.EstimatedRowSize(pEBDWriter);
			}
			return result;
		}

		public void Dispose5()
		{
			System.GC.SuppressFinalize(this);
			Finalize();
		}
	}
}
