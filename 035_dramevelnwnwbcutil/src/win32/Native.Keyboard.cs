/*
 * Types keys into whatever window has the focus by calling user32 SendInput. Each public call
 * builds one key-down and one key-up record, either for a virtual key or for a Unicode character,
 * and submits both in a single call.
 */
namespace dramevel.nw.nwbc.util.win32
{
    using System;
    using System.Runtime.InteropServices;

    // Keyboard input sent to the window that has the focus (user32 SendInput).
    public static partial class Native
    {
        private const uint INPUT_KEYBOARD = 1;
        private const uint KEYEVENTF_KEYUP = 0x2;
        private const uint KEYEVENTF_UNICODE = 0x4;

        [StructLayout(LayoutKind.Sequential)]
        private struct KEYBDINPUT
        {
            public ushort wVk;
            public ushort wScan;
            public uint dwFlags;
            public uint time;
            public IntPtr dwExtraInfo;
        }

        /// <summary>
        /// The size handed to SendInput is Marshal.SizeOf of this struct, so any field change
        /// alters the size the system checks.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct INPUT
        {
            public uint type;
            public KEYBDINPUT ki;
            // The union of INPUT is as large as its mouse member.
            private readonly long _padding;
        }

        [DllImport("user32.dll", SetLastError = true)]
        private static extern uint SendInput(uint count, INPUT[] inputs, int size);

        /// <summary>Types keys into the window that has the focus.</summary>
        public class KeyboardInputs
        {
            public void SendVirtualKey(VK key)
            {
                Send((ushort)key, 0, 0);
            }

            /// <summary>
            /// The character goes in wScan with wVk 0 and KEYEVENTF_UNICODE, so it is typed as that
            /// character whatever the keyboard layout.
            /// </summary>
            public void SendChar(char ch)
            {
                Send(0, ch, KEYEVENTF_UNICODE);
            }

            private static void Send(ushort vk, ushort scan, uint flags)
            {
                // Down then up in one array keeps the pair from being interleaved with other
                // input.
                var inputs = new[]
                {
                    new INPUT { type = INPUT_KEYBOARD, ki = new KEYBDINPUT { wVk = vk, wScan = scan, dwFlags = flags } },
                    new INPUT { type = INPUT_KEYBOARD, ki = new KEYBDINPUT { wVk = vk, wScan = scan, dwFlags = flags | KEYEVENTF_KEYUP } }
                };
                SendInput((uint)inputs.Length, inputs, Marshal.SizeOf(typeof(INPUT)));
            }
        }
    }
}
