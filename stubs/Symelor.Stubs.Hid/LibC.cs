// Stand-in (stubs/Symelor.Stubs.Hid): libc calls for the pseudo-terminal link of the stand-in USB HID devices.
using System;
using System.Runtime.InteropServices;

namespace Symelor.Stubs.Hid
{
    /// <summary>
    /// The few libc calls the pseudo-terminal link needs (Linux).
    /// </summary>
    internal static class LibC
    {
        internal const int O_RDWR = 0x2;
        internal const int O_NOCTTY = 0x100;
        internal const int TCSANOW = 0;
        internal const short POLLIN = 0x1;
        internal const short POLLERR = 0x8;
        internal const short POLLHUP = 0x10;
        internal const short POLLNVAL = 0x20;
        internal const int EINTR = 4;
        internal const int EAGAIN = 11;

        [StructLayout(LayoutKind.Sequential)]
        internal struct PollFd
        {
            public int fd;
            public short events;
            public short revents;
        }

        [DllImport("libc", SetLastError = true)]
        internal static extern int grantpt(int fd);

        [DllImport("libc", SetLastError = true)]
        internal static extern int unlockpt(int fd);

        [DllImport("libc", SetLastError = true)]
        internal static extern int ptsname_r(int fd, byte[] buf, IntPtr buflen);

        [DllImport("libc", SetLastError = true)]
        internal static extern int open([MarshalAs(UnmanagedType.LPStr)] string path, int flags);

        [DllImport("libc", SetLastError = true)]
        internal static extern int close(int fd);

        [DllImport("libc", SetLastError = true)]
        internal static extern IntPtr read(int fd, byte[] buf, IntPtr count);

        [DllImport("libc", SetLastError = true)]
        internal static extern IntPtr write(int fd, byte[] buf, IntPtr count);

        [DllImport("libc", SetLastError = true)]
        internal static extern int poll([In, Out] PollFd[] fds, uint nfds, int timeout);

        [DllImport("libc", SetLastError = true)]
        internal static extern int tcgetattr(int fd, byte[] termios);

        [DllImport("libc", SetLastError = true)]
        internal static extern int tcsetattr(int fd, int optionalActions, byte[] termios);

        [DllImport("libc")]
        internal static extern void cfmakeraw(byte[] termios);
    }
}
