using System;
using System.IO;

namespace CalraVia.GUIDirector
{
    /// <summary>The program's entry point.</summary>
    internal static class Program
    {
        /// <summary>The product DLL (appParams.xml embedded) taken when no other is named on the command line.</summary>
        internal const string DefaultProductDll = "CalraVia.Product.MultiDevice.dll";

        [STAThread]
        internal static void Main(string[] args)
        {
            string productDll = args.Length > 0
                ? args[0]
                : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DefaultProductDll);
            int logLevel = AppHelper.PrepareApplication(productDll);
            new WPFApplication(true, logLevel, -1);
        }
    }
}
