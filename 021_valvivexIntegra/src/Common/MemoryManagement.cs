using System;

namespace valvivex.Integra.Common
{
    public static class MemoryManagement
    {
        /// <summary>
        /// Libera la memoria non più referenziata (dopo un OutOfMemoryException).
        /// </summary>
        public static void FlushMemory()
        {
            GC.Collect();
            GC.WaitForPendingFinalizers();
            GC.Collect();
        }
    }
}
