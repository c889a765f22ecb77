/*
 * Collects attachment paths and then opens the default mail program's compose window through
 * Simple MAPI's MAPISendMail. The nested classes mirror the native message and attachment layouts
 * field for field. SendMailPopup marshals the attachments into one unmanaged block and frees it
 * afterwards.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace Telmevio.Common
{
    /// <summary>A mail with attachments, handed to the default mail program through Simple MAPI.</summary>
    public class MAPI
    {
        /// <summary>
        /// Lets the mail program ask for a logon if none is active.
        /// </summary>
        private const int MAPI_LOGON_UI = 0x1;
        /// <summary>
        /// Shows the compose window instead of sending directly.
        /// </summary>
        private const int MAPI_DIALOG = 0x8;
        private readonly List<string> _attachments = new List<string>();

        /// <summary>
        /// Field order and types must match the native MapiMessage; marshalled as a class, it is
        /// passed by reference.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
        private class MapiMessage
        {
            public int Reserved;
            public string Subject;
            public string NoteText;
            public string MessageType;
            public string DateReceived;
            public string ConversationID;
            public int Flags;
            public IntPtr Originator;
            public int RecipCount;
            public IntPtr Recips;
            public int FileCount;
            public IntPtr Files;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
        private class MapiFileDesc
        {
            public int Reserved;
            public int Flags;
            /// <summary>
            /// -1 tells MAPI not to place the attachment at a position in the body text.
            /// </summary>
            public int Position = -1;
            public string PathName;
            public string FileName;
            public IntPtr FileType;
        }

        [DllImport("MAPI32.DLL", CharSet = CharSet.Ansi)]
        private static extern int MAPISendMail(IntPtr session, IntPtr hwnd, MapiMessage message, int flags, int reserved);

        public void AddAttachment(string path)
        {
            _attachments.Add(path);
        }

        /// <summary>Opens the mail program's window with the subject, body and attachments; returns the MAPI result (0 = success).</summary>
        public int SendMailPopup(string subject, string body)
        {
            int size = Marshal.SizeOf(typeof(MapiFileDesc));
            // At least one slot is allocated, so the pointer is valid even with no attachments.
            IntPtr files = Marshal.AllocHGlobal(size * Math.Max(_attachments.Count, 1));
            try
            {
                for (int i = 0; i < _attachments.Count; i++)
                    Marshal.StructureToPtr(new MapiFileDesc { PathName = _attachments[i], FileName = Path.GetFileName(_attachments[i]) }, files + i * size, false);
                var message = new MapiMessage { Subject = subject, NoteText = body, FileCount = _attachments.Count, Files = files };
                // No session and no parent window; the call returns once the compose window is
                // dealt with.
                return MAPISendMail(IntPtr.Zero, IntPtr.Zero, message, MAPI_LOGON_UI | MAPI_DIALOG, 0);
            }
            finally
            {
                // DestroyStructure frees the strings that StructureToPtr allocated; the finally
                // block runs even if the native call throws.
                for (int i = 0; i < _attachments.Count; i++)
                    Marshal.DestroyStructure(files + i * size, typeof(MapiFileDesc));
                Marshal.FreeHGlobal(files);
            }
        }
    }
}
