// Stand-in (stubs/Symelor.Stubs.Hid): the link that carries HID reports between the program and a stand-in device.
using Microsoft.Win32.SafeHandles;
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace Symelor.Stubs.Hid
{
    /// <summary>
    /// One USB connection of a stand-in device: a raw-mode pseudo-terminal pair. The program's
    /// side is the master, opened through the runtime's own file layer so that the FileStream
    /// HIDManager.Connect builds on the handle accepts it; the device's side is the slave, read and
    /// written with plain libc calls. Both sides move whole 33-byte HID reports.
    ///
    /// Windows cancels a pending read when the handle is closed; a Unix read blocked on the master
    /// is not woken by close. So a watcher closes the device's side as soon as the program's handle
    /// is closed, and the blocked read ends with an I/O error, as an unplugged device would give.
    /// </summary>
    public sealed class PseudoTerminalLink : IDisposable
    {
        private readonly object _writeLock = new object();
        private readonly FileStream _masterOpener;
        private int _slaveFd;
        private volatile bool _closed;
        private readonly Thread _watcher;

        public PseudoTerminalLink()
        {
            // FileShare.ReadWrite: the runtime keeps its own share table keyed by file, and every
            // open of /dev/ptmx is the same file.
            _masterOpener = new FileStream("/dev/ptmx", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1, false);
            MasterHandle = _masterOpener.SafeFileHandle;
            // The program's FileStream owns the handle from now on; this opener must never close it.
            GC.SuppressFinalize(_masterOpener);

            var masterFd = MasterHandle.DangerousGetHandle().ToInt32();
            if (LibC.grantpt(masterFd) != 0 || LibC.unlockpt(masterFd) != 0)
            {
                throw new IOException("Stand-in HID: could not unlock the pseudo-terminal (errno " + Marshal.GetLastWin32Error() + ").");
            }

            var nameBuffer = new byte[128];
            if (LibC.ptsname_r(masterFd, nameBuffer, new IntPtr(nameBuffer.Length)) != 0)
            {
                throw new IOException("Stand-in HID: no name for the pseudo-terminal (errno " + Marshal.GetLastWin32Error() + ").");
            }

            SlavePath = Encoding.ASCII.GetString(nameBuffer, 0, Array.IndexOf(nameBuffer, (byte)0));
            _slaveFd = LibC.open(SlavePath, LibC.O_RDWR | LibC.O_NOCTTY);
            if (_slaveFd < 0)
            {
                throw new IOException("Stand-in HID: could not open " + SlavePath + " (errno " + Marshal.GetLastWin32Error() + ").");
            }

            // Raw mode: no echo, no line editing, no character translation; bytes pass as they are.
            var termios = new byte[256];
            if (LibC.tcgetattr(_slaveFd, termios) != 0)
            {
                throw new IOException("Stand-in HID: tcgetattr failed (errno " + Marshal.GetLastWin32Error() + ").");
            }

            LibC.cfmakeraw(termios);
            if (LibC.tcsetattr(_slaveFd, LibC.TCSANOW, termios) != 0)
            {
                throw new IOException("Stand-in HID: tcsetattr failed (errno " + Marshal.GetLastWin32Error() + ").");
            }

            _watcher = new Thread(WatchProgramHandle) { IsBackground = true, Name = "StandInHid link watcher" };
            _watcher.Start();
        }

        /// <summary>The handle handed to the program through CreateFile.</summary>
        public SafeFileHandle MasterHandle { get; }

        public string SlavePath { get; }

        public bool IsClosed => _closed;

        /// <summary>
        /// Reads one report written by the program, waiting up to timeoutMs (-1: no limit). Returns
        /// null on timeout; throws EndOfStreamException once the link is closed on either side.
        /// </summary>
        public byte[] ReadReport(int reportLength, int timeoutMs)
        {
            var report = new byte[reportLength];
            var got = 0;
            var deadline = timeoutMs < 0 ? DateTime.MaxValue : DateTime.UtcNow.AddMilliseconds(timeoutMs);
            while (got < reportLength)
            {
                var fd = _slaveFd;
                if (_closed || fd < 0)
                {
                    throw new EndOfStreamException("Stand-in HID link closed.");
                }

                var fds = new[] { new LibC.PollFd { fd = fd, events = LibC.POLLIN } };
                var ready = LibC.poll(fds, 1, 100);
                if (ready < 0)
                {
                    if (Marshal.GetLastWin32Error() == LibC.EINTR)
                    {
                        continue;
                    }

                    throw new EndOfStreamException("Stand-in HID link: poll failed.");
                }

                if (ready == 0)
                {
                    // Only a report not yet begun may time out; a begun one is always completed.
                    if (got == 0 && DateTime.UtcNow > deadline)
                    {
                        return null;
                    }

                    continue;
                }

                if ((fds[0].revents & LibC.POLLIN) == 0)
                {
                    // Hang-up or error without data: the program closed its side.
                    Close();
                    throw new EndOfStreamException("Stand-in HID link closed by the program.");
                }

                var buffer = new byte[reportLength - got];
                var n = LibC.read(fd, buffer, new IntPtr(buffer.Length)).ToInt64();
                if (n <= 0)
                {
                    if (n < 0 && (Marshal.GetLastWin32Error() == LibC.EINTR || Marshal.GetLastWin32Error() == LibC.EAGAIN))
                    {
                        continue;
                    }

                    Close();
                    throw new EndOfStreamException("Stand-in HID link closed by the program.");
                }

                Array.Copy(buffer, 0, report, got, (int)n);
                got += (int)n;
            }

            return report;
        }

        /// <summary>Writes one whole report to the program in a single write.</summary>
        public void WriteReport(byte[] report)
        {
            lock (_writeLock)
            {
                var fd = _slaveFd;
                if (_closed || fd < 0)
                {
                    throw new EndOfStreamException("Stand-in HID link closed.");
                }

                var offset = 0;
                while (offset < report.Length)
                {
                    var chunk = new byte[report.Length - offset];
                    Array.Copy(report, offset, chunk, 0, chunk.Length);
                    var n = LibC.write(fd, chunk, new IntPtr(chunk.Length)).ToInt64();
                    if (n <= 0)
                    {
                        if (n < 0 && Marshal.GetLastWin32Error() == LibC.EINTR)
                        {
                            continue;
                        }

                        throw new EndOfStreamException("Stand-in HID link: write failed.");
                    }

                    offset += (int)n;
                }
            }
        }

        /// <summary>
        /// Closes the device's side: a read the program has pending on its handle ends with an I/O
        /// error, as it would when the device is pulled out.
        /// </summary>
        public void Close()
        {
            lock (_writeLock)
            {
                if (_closed)
                {
                    return;
                }

                _closed = true;
                var fd = Interlocked.Exchange(ref _slaveFd, -1);
                if (fd >= 0)
                {
                    LibC.close(fd);
                }
            }
        }

        public void Dispose()
        {
            Close();
        }

        private void WatchProgramHandle()
        {
            while (!_closed)
            {
                if (MasterHandle.IsClosed)
                {
                    Close();
                    return;
                }

                Thread.Sleep(50);
            }
        }
    }
}
