/*
 * Unpacks an update reply that must be a two-element object array of a table and a boxed double. A
 * wrong shape, a null, or an int in place of the double yields false.
 */
namespace CalraVia.GUI.CurveRendering.Converter
{
	using System.Data;

    internal static class DataConverter
	{
        internal static bool TryGetSpecificParameters(object inputObject, out DataTable dt, out double iNominale)
        {
			dt = null;
			iNominale = 0;

			try
			{
				object[] parametri = inputObject as object[];

				if (parametri == null || parametri.Length != 2)
					return false;

				dt = parametri[0] as DataTable;
				iNominale = (double)parametri[1];

				return true;
			}
			catch
			{
				return false;
			}
		}
	}
}
