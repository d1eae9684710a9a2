/*
 * ChoiceDefinition is a column definition that treats its inherited native definition pointer as
 * an EBDChoiceDefinition and reports the character column type. Its methods do nothing, or return
 * 0, when that pointer is null.
 */
using System;

namespace ManagedBinaryProcessor
{
	public partial class ChoiceDefinition : ColumnDefinition
	{
		public unsafe short GetChoiceCount()
		{
			// The base pointer is cast to the choice layout on each call, with no type check.
			EBDChoiceDefinition* pEBDChoiceDefinition = (EBDChoiceDefinition*)GetEBDDefinition();
			short result = 0;
			if (pEBDChoiceDefinition != null)
			{
				return EBDChoiceDefinition.GetNumberOfChoices(pEBDChoiceDefinition);
			}
			return result;
		}

		public override unsafe void Reset()
		{
			EBDChoiceDefinition* pEBDChoiceDefinition = (EBDChoiceDefinition*)GetEBDDefinition();
			if (pEBDChoiceDefinition != null)
			{
				EBDChoiceDefinition.Reset(pEBDChoiceDefinition);
			}
		}

		/// <summary>
		/// This returns the constant MCT_CHARACTER, whatever the native state.
		/// </summary>
		public override ManagedColumnTypes GetColumnType()
		{
			return ManagedColumnTypes.MCT_CHARACTER;
		}

		protected unsafe EBDChoiceDefinition* GetEBDChoiceDefinition()
		{
			return (EBDChoiceDefinition*)GetEBDDefinition();
		}

		public void Dispose2()
		{
			System.GC.SuppressFinalize(this);
			Finalize();
		}
	}
}
