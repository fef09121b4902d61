/*
 * Lists the handles open across the system. GetHandles reads the extended handle table with
 * NtQuerySystemInformation, duplicates each handle into this process through a handle to its
 * owner, and reads the object type, plus the object name for sections, through QueryObjectString.
 * Handles whose owner can't be opened, or which can't be duplicated, are skipped. The buffer and
 * every process handle are released before the list returns, and each duplicate is closed once it
 * has been read.
 */
namespace valvivex.Integra.Connector.Utility
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Tipo di oggetto kernel di un handle (nome del tipo restituito da NtQueryObject).
    /// </summary>
    public enum HandleType
    {
        /// <summary>
        /// Unknown is member 0, the value that a failed Enum.TryParse leaves.
        /// </summary>
        Unknown,
        Section,
    }

    public class HandleInfo
    {
        public int ProcessId { get; set; }

        public HandleType Type { get; set; }

        public string Name { get; set; }
    }

    /// <summary>
    /// Elenco degli handle aperti nel sistema (tabella degli handle di Windows): per ogni handle il
    /// processo proprietario, il tipo e, per le sezioni, il nome dell'oggetto.
    /// </summary>
    public static class HandleUtil
    {
        private const int SystemExtendedHandleInformation = 64;
        private const int ObjectNameInformation = 1;
        private const int ObjectTypeInformation = 2;
        /// <summary>
        /// Status returned while the buffer is too small; length then holds the size needed.
        /// </summary>
        private const uint STATUS_INFO_LENGTH_MISMATCH = 0xC0000004;
        private const int PROCESS_DUP_HANDLE = 0x40;
        private const int DUPLICATE_SAME_ACCESS = 0x2;

        [DllImport("ntdll.dll")]
        private static extern uint NtQuerySystemInformation(int infoClass, IntPtr info, int size, out int length);

        [DllImport("ntdll.dll")]
        private static extern uint NtQueryObject(IntPtr handle, int infoClass, IntPtr info, int size, out int length);

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern IntPtr OpenProcess(int access, bool inherit, int processId);

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern bool DuplicateHandle(IntPtr sourceProcess, IntPtr sourceHandle, IntPtr targetProcess, out IntPtr targetHandle, int access, bool inherit, int options);

        [DllImport("kernel32.dll")]
        private static extern IntPtr GetCurrentProcess();

        [DllImport("kernel32.dll")]
        private static extern bool CloseHandle(IntPtr handle);

        public static List<HandleInfo> GetHandles()
        {
            var handles = new List<HandleInfo>();
            // The first attempt uses 64 KB, and the loop below grows it.
            var size = 0x10000;
            var buffer = Marshal.AllocHGlobal(size);
            var processes = new Dictionary<int, IntPtr>();
            try
            {
                int length;
                while (NtQuerySystemInformation(SystemExtendedHandleInformation, buffer, size, out length) == STATUS_INFO_LENGTH_MISMATCH)
                {
                    // Takes the larger of double the size and the reported length: from 65536 with
                    // length 200000 the next try uses 200000, and with length 70000 it uses
                    // 131072. The table can grow between calls, hence the loop.
                    size = Math.Max(size * 2, length);
                    // ReAllocHGlobal can move the block, so buffer is reassigned and the finally
                    // frees the current pointer.
                    buffer = Marshal.ReAllocHGlobal(buffer, (IntPtr)size);
                }

                // SYSTEM_HANDLE_INFORMATION_EX: count, reserved, then one entry per handle
                // (Object, UniqueProcessId, HandleValue, GrantedAccess, indices, attributes, reserved).
                var count = (long)Marshal.ReadIntPtr(buffer);
                // Three pointer-sized fields plus 16 bytes: 40 bytes per entry on 64-bit, 28 on
                // 32-bit.
                var entrySize = IntPtr.Size * 3 + 16;
                // Pseudo handle of this process, used as the target of each duplicate; it is never
                // closed.
                var current = GetCurrentProcess();
                for (long i = 0; i < count; i++)
                {
                    // Entries start after the count and reserved fields: on 64-bit, entry i sits
                    // at 16 + 40 * i.
                    var entry = IntPtr.Add(buffer, IntPtr.Size * 2 + (int)(i * entrySize));
                    var processId = (int)(long)Marshal.ReadIntPtr(entry, IntPtr.Size);
                    var handle = Marshal.ReadIntPtr(entry, IntPtr.Size * 2);

                    IntPtr process;
                    // One handle per owner process is cached, even when the open fails. A zero
                    // handle stays in the cache and makes every later handle of that process skip.
                    if (!processes.TryGetValue(processId, out process))
                    {
                        process = OpenProcess(PROCESS_DUP_HANDLE, false, processId);
                        processes.Add(processId, process);
                    }
                    IntPtr duplicate;
                    // With DUPLICATE_SAME_ACCESS the access argument 0 is ignored.
                    if (process == IntPtr.Zero || !DuplicateHandle(process, handle, current, out duplicate, 0, false, DUPLICATE_SAME_ACCESS))
                    {
                        continue;
                    }
                    try
                    {
                        HandleType type;
                        // A type name that matches no member, or null, leaves Unknown, so only the
                        // "Section" name gives Section.
                        Enum.TryParse(QueryObjectString(duplicate, ObjectTypeInformation), out type);
                        // Only sections are asked for their name: asking a pipe handle can block.
                        handles.Add(new HandleInfo
                        {
                            ProcessId = processId,
                            Type = type,
                            Name = type == HandleType.Section ? QueryObjectString(duplicate, ObjectNameInformation) : null
                        });
                    }
                    finally
                    {
                        // Only the copy in this process is closed; the owner's handle is not
                        // touched.
                        CloseHandle(duplicate);
                    }
                }
            }
            finally
            {
                foreach (var process in processes.Values)
                {
                    // Zero entries, from owners that couldn't be opened, are left alone.
                    if (process != IntPtr.Zero) CloseHandle(process);
                }
                Marshal.FreeHGlobal(buffer);
            }
            return handles;
        }

        /// <summary>
        /// Both answers start with a UNICODE_STRING (length in bytes, maximum length, buffer).
        /// </summary>
        private static string QueryObjectString(IntPtr handle, int infoClass)
        {
            // Fixed 4 KB buffer: any non-zero status, a too-small buffer included, makes the
            // method return null.
            var buffer = Marshal.AllocHGlobal(0x1000);
            try
            {
                int length;
                if (NtQueryObject(handle, infoClass, buffer, 0x1000, out length) != 0)
                {
                    return null;
                }
                // The length is in bytes, so it is halved: 24 bytes give 12 characters.
                var chars = Marshal.ReadInt16(buffer) / 2;
                // The Buffer pointer follows the two 16-bit lengths at pointer alignment, so it
                // sits at offset 8 on 64-bit and 4 on 32-bit.
                var text = Marshal.ReadIntPtr(buffer, IntPtr.Size);
                // PtrToStringUni copies the characters before the finally frees the buffer.
                return text == IntPtr.Zero ? null : Marshal.PtrToStringUni(text, chars);
            }
            finally
            {
                Marshal.FreeHGlobal(buffer);
            }
        }
    }
}
