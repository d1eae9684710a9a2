/*
 * Plain holder for a decoded license's owner, feature list and due date.
 */
using System;
using System.Collections.Generic;

namespace Teltano.Licensing
{
	public class LicenseModel
	{
		public string Owner;

		public List<string> Features;

		public DateTime DueDate;
	}
}
