/*
 * DeltaDefinition is a numeric column definition that views its native pointer as an
 * EBDDeltaDefinition and reads or writes doubles at fixed offsets. Reads return default values
 * when no native definition is attached.
 */
using System;

namespace ManagedBinaryProcessor
{
	public partial class DeltaDefinition : ColumnDefinition
	{
		public unsafe void SetMaxDelta(double dMaxDelta)
		{
			EBDDeltaDefinition* pEBDDeltaDefinition = (EBDDeltaDefinition*)GetEBDDefinition();
			if (pEBDDeltaDefinition != null)
			{
				*(double*)((byte*)pEBDDeltaDefinition + 64) = dMaxDelta;
			}
		}

		public unsafe double GetPrecision()
		{
			// 0.1 is returned only when there is no native definition.
			double result = 0.1;
			EBDDeltaDefinition* pEBDDeltaDefinition = (EBDDeltaDefinition*)GetEBDDefinition();
			if (pEBDDeltaDefinition != null)
			{
				// The precision comes from offset 48. This class has no setter for it.
				return *(double*)((byte*)pEBDDeltaDefinition + 48);
			}
			return result;
		}

		public unsafe double GetMaxDelta()
		{
			double result = 0.0;
			EBDDeltaDefinition* pEBDDeltaDefinition = (EBDDeltaDefinition*)GetEBDDefinition();
			if (pEBDDeltaDefinition != null)
			{
				return *(double*)((byte*)pEBDDeltaDefinition + 64);
			}
			return result;
		}

		public override ManagedColumnTypes GetColumnType()
		{
			return ManagedColumnTypes.MCT_NUMERIC;
		}

		protected unsafe EBDDeltaDefinition* GetEBDDeltaDefinition()
		{
			return (EBDDeltaDefinition*)GetEBDDefinition();
		}

		public void Dispose3()
		{
			System.GC.SuppressFinalize(this);
			Finalize();
		}
	}
}
