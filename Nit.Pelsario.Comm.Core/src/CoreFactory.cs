/*
 * Hands out one Core shared by COM clients and .NET callers: GetCoreObject forwards to GetCore,
 * which creates it lazily.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm.Core;

namespace Nit.Pelsario.Comm.Core
{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("FC097EAD-A763-4840-9D52-2B343976E5F0")]
    public class CoreFactory
    {
		[ComVisible(false)]
        private static Core core=null;

        [DispId(1)]
        public Core GetCoreObject()
        {
            return GetCore();
        }

		[ComVisible(false)]
        public static Core GetCore()
        {
            // Created on the first call; every later call returns this same instance.
            if (core == null)
                core = new Core();
            return core;
        }
    }
}
