/*
 * Serializable drawer name and byte ID; ToString returns the name, so lists show it.
 */
using System;

namespace Sellaro.Common
{
	[Serializable]
	public class CashDrawer
	{
		private string _name;

		private byte _id;

		public string Name
		{
			get { return _name; }
			set { _name = value; }
		}

		public byte ID
		{
			get { return _id; }
			set { _id = value; }
		}

		public override string ToString()
		{
			return Name;
		}

	}
}
