using System;
using CalraVia.GalviVex.Localization;

namespace CalraVia.GalviVex.Model
{
	/// <summary>
	/// Classe usata da <see cref="CalraVia.GalviVex.Model.RangeContent"/>
	/// per usare la tipizzazione dei parametri in oggetti specializzati
	/// </summary>
	class Range
	{
		public Range()
		{
			this.Min = 0;
			this.Max = 0;
		}

		public Range(object min, object max)
		{
			this.Min = min;
			this.Max = max;
		}

		private const string _toStringFormat = "{0} - {1}";

		public object Min { get; set; }

		public object Max { get; set; }


		private static string GetObjToString(object obj)
		{
			if (obj != null)
				return obj.ToString();
			return "null";
		}

		public override string ToString()
		{
			return string.Format(_toStringFormat, GetObjToString(Min), GetObjToString(Max));
		}
	}
}
