// Stand-in (stubs/Symelor.Stubs.StandInEncoder): a plain stand-in for the USB card encoder, answering DHSP through WirelessTools.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Symelor.Framework.Toolbox;
using Symelor.Stubs.Hid;
using Symelor.Wireless.BLayer.WirelessTools;

namespace Symelor.Stubs.StandInEncoder
{
    /// <summary>
    /// A plain stand-in for the Symelor USB card encoder. It sits on the stand-in USB bus behind
    /// the HID entry-point replacement, speaks the USB handshake (StandInUsbEncoderPort), reads the
    /// DHSP messages the client service sends with the WirelessTools M_iDHSP and answers them, built
    /// and serialized with the WirelessTools message classes:
    ///   request identify (miscellaneous)  -> encoder identification
    ///   card presence detection           -> miscellaneous with the card's UID, type and Plus flag
    ///                                        (no card: no answer, the service times out)
    ///   card removal detection            -> miscellaneous "no card" once the card is taken away
    ///   read MIFARE express               -> read result with the card's blocks
    ///   write MIFARE standard (encode)    -> the blocks are written, transaction status Success
    ///   erase card                        -> the card is cleared, transaction status Success
    ///   cancel pending operation          -> pending answers are dropped
    ///   configuration, property code, set time: taken without an answer.
    /// With Answering off every message is still acknowledged on the USB link, but none is
    /// answered: the service's own wait runs out.
    /// </summary>
    public class StandInDhspEncoder : StandInUsbEncoderPort
    {
        /// <summary>Card types as the encoder reports them (the read result's eMFCardType numbers).</summary>
        public const byte CardType1K = 0x08;
        public const byte CardTypeMini = 0x09;
        public const byte CardType4K = 0x18;
        public const byte CardType2KPlus = 0xFD;

        private readonly object _cardLock = new object();
        private CancellationTokenSource _pending = new CancellationTokenSource();
        private byte[] _cardImage = new byte[1024];
        private DateTime _controlFileStamp = DateTime.MinValue;

        public StandInDhspEncoder(string serialNumber) : base(serialNumber)
        {
            var mac = new Hex(serialNumber).ToBytes();
            MacBytes = new byte[6];
            Array.Copy(mac, 0, MacBytes, 0, Math.Min(6, mac.Length));
        }

        public byte[] MacBytes { get; }

        /// <summary>A card lies on the encoder.</summary>
        public bool CardPresent { get; set; } = true;

        public byte[] CardUid { get; set; } = { 0x04, 0xA1, 0xB2, 0xC3 };

        public byte CardType { get; set; } = CardType1K;

        public bool CardIsPlus { get; set; }

        /// <summary>False: messages are acknowledged on the USB link but never answered.</summary>
        public bool Answering { get; set; } = true;

        /// <summary>Delay before an answer, in milliseconds.</summary>
        public int AnswerDelayMs { get; set; } = 150;

        /// <summary>How long the operator takes to lift the card off for a removal wait; -1: never.</summary>
        public int CardRemovalDelayMs { get; set; } = 300;

        /// <summary>
        /// A file of key=value lines (card=present|absent, uid=hex, type=1K|4K|Mini|2KPlus|number,
        /// answer=yes|no, removal=ms, plugged=yes|no), read again before each message and every half
        /// second when it has changed, so the encoder can be steered while it runs.
        /// </summary>
        public string ControlFile { get; set; }

        /// <summary>Every DHSP message the encoder took, oldest first.</summary>
        public ConcurrentQueue<iDHSP> ReceivedDhsp { get; } = new ConcurrentQueue<iDHSP>();

        /// <summary>Where the encoder writes one line per message taken or sent; null: nowhere.</summary>
        public TextWriter Log { get; set; }

        /// <summary>The card's memory (blocks of 16 bytes from block 0).</summary>
        public byte[] CardImage
        {
            get
            {
                lock (_cardLock)
                {
                    return (byte[])_cardImage.Clone();
                }
            }

            set
            {
                lock (_cardLock)
                {
                    _cardImage = (byte[])(value ?? new byte[1024]).Clone();
                }
            }
        }

        protected override void OnMessage(byte[] message)
        {
            ApplyControlFile();

            var meta = new M_iDHSP();
            if (!meta.DeSerialize(message, true))
            {
                Write("took a message that is no DHSP frame (" + message.Length + " bytes)");
                return;
            }

            var dhsp = meta.GetMessage();
            ReceivedDhsp.Enqueue(dhsp);
            Write("took " + meta.GetMessageClass() + " (transaction " + dhsp.TransactionID + ")");
            if (!Answering)
            {
                return;
            }

            switch (meta.GetMessageClass())
            {
                case eEncoderMessageClass.MiscellaneousControl:
                    OnMiscellaneous((iDHSP_MiscellaneousControl)dhsp);
                    break;
                case eEncoderMessageClass.ReadMIFAREExpress:
                case eEncoderMessageClass.ReadMIFAREStandard:
                    Later(() => AnswerRead(dhsp));
                    break;
                case eEncoderMessageClass.WriteMIFAREStandard:
                    Later(() => AnswerWrite((iDHSP_WriteMIFAREStandard)dhsp));
                    break;
                case eEncoderMessageClass.CancelPendingOps:
                    var old = Interlocked.Exchange(ref _pending, new CancellationTokenSource());
                    old.Cancel();
                    break;
            }
        }

        private void OnMiscellaneous(iDHSP_MiscellaneousControl misc)
        {
            if (misc.RequestIdentify)
            {
                Later(() => Send(BuildIdentification(misc)));
            }
            else if (misc.SetCardPresenceDetection)
            {
                if (CardPresent)
                {
                    Later(() => Send(BuildCardState(misc, true)));
                }
                else
                {
                    Write("no card on the encoder: card detection stays unanswered");
                }
            }
            else if (misc.SetCardRemovalDetection)
            {
                var delay = CardPresent ? CardRemovalDelayMs : 0;
                if (delay >= 0)
                {
                    Later(() => Send(BuildCardState(misc, false)), delay);
                }
            }
            else if (misc.EraseCard)
            {
                Later(() =>
                {
                    if (CardPresent)
                    {
                        CardImage = new byte[CardImage.Length];
                    }

                    Send(BuildStatus(misc, CardPresent));
                });
            }
        }

        private iDHSP BuildIdentification(iDHSP request)
        {
            var id = (iDHSP_EncoderIdentification)new M_iDHSP(eEncoderMessageClass.EncoderIdentify).GetMessage();
            Stamp(id, request);
            id.EncoderVersion = 0x0301;
            id.BuildDate = new DateTime(2024, 5, 1);
            id.Label = "Stand-in encoder";
            id.ConfigState = "USB";
            id.ServerName = string.Empty;
            id.ServerIP = 0x0100007F;
            id.DeviceIP = 0x0100007F;
            id.LocalDNSIP = 0;
            id.NetworkGatewayIP = 0;
            id.DeviceNetMask = 0x00FFFFFF;
            return id;
        }

        private iDHSP BuildCardState(iDHSP_MiscellaneousControl request, bool present)
        {
            var misc = new CardStateMessage();
            Stamp(misc, request);
            misc.CardDetectedVal = present;
            misc.CardType = present ? CardType : (byte)0;
            misc.CardIsPlus = present && CardIsPlus;
            misc.CardUID = present ? (byte[])CardUid.Clone() : new byte[0];
            return misc;
        }

        private iDHSP BuildStatus(iDHSP request, bool success, string error = null)
        {
            var status = (iDHSP_TransactionStatus)new M_iDHSP(eEncoderMessageClass.TransactionStatus).GetMessage();
            Stamp(status, request);
            status.TransStatus = success ? iDHSP_TransactionStatus.eTransactionStatus.Success : iDHSP_TransactionStatus.eTransactionStatus.Failed;
            status.ErrorCode = success ? 0u : 0x21u;
            status.ErrorString = success ? string.Empty : (error ?? "No card on the encoder.");
            return status;
        }

        private void AnswerRead(iDHSP request)
        {
            if (!CardPresent)
            {
                Send(BuildStatus(request, false));
                return;
            }

            var result = (iDHSP_ReadMIFAREResult)new M_iDHSP(eEncoderMessageClass.ReadMIFAREResult).GetMessage();
            Stamp(result, request);
            result.ReadStatus = iDHSP_ReadMIFAREResult.eReadResult.Success;
            result.CardType = (iDHSP_ReadMIFAREResult.eMFCardType)CardType;
            var image = CardImage;
            var blocks = image.Length / 16;
            // On the wire every block is an item of its own: the read status, the block number
            // and the block's 16 bytes.
            for (var i = 0; i < blocks; i++)
            {
                var data = new byte[result.CompleteBlockDataReadLength];
                data[0] = (byte)result.ReadStatus;
                data[1] = (byte)i;
                Array.Copy(image, i * 16, data, 2, result.DataOnlyBufferLength);
                // The plain AddToList keeps every block; the one taking a BlockInfo drops blocks
                // whose second byte it has seen before.
                result.CompleteBlockDataRead = data;
                result.AddToList();
            }

            Send(result);
        }

        private void AnswerWrite(iDHSP_WriteMIFAREStandard write)
        {
            if (!CardPresent)
            {
                Send(BuildStatus(write, false));
                return;
            }

            lock (_cardLock)
            {
                foreach (var block in write.GetBlockList())
                {
                    var data = block.m_WriteBlockData;
                    if (data == null || data.Length < 2)
                    {
                        continue;
                    }

                    var offset = data[0] * 16;
                    if (offset + 16 > _cardImage.Length)
                    {
                        Array.Resize(ref _cardImage, offset + 16);
                    }

                    Array.Copy(data, 1, _cardImage, offset, Math.Min(16, data.Length - 1));
                }
            }

            Send(BuildStatus(write, true));
        }

        private void Stamp(iDHSP answer, iDHSP request)
        {
            answer.EncoderUniqueID = (byte[])MacBytes.Clone();
            answer.TransactionID = request.TransactionID;
            answer.MessageSequence = request.MessageSequence;
            answer.MessageTime = DateTime.Now;
        }

        private void Send(iDHSP answer)
        {
            var meta = new M_iDHSP(answer.MessageClass);
            meta.SetMessage(answer);
            SendMessage(meta.Serialize(true));
            Write("answered " + answer.MessageClass + " (transaction " + answer.TransactionID + ")");
        }

        private void Later(Action answer, int delayMs = -2)
        {
            var token = _pending.Token;
            var delay = delayMs == -2 ? AnswerDelayMs : delayMs;
            Task.Delay(Math.Max(0, delay)).ContinueWith(t =>
            {
                if (token.IsCancellationRequested)
                {
                    Write("answer dropped (operation cancelled)");
                    return;
                }

                try
                {
                    answer();
                }
                catch (Exception ex)
                {
                    Write("answer failed: " + ex.Message);
                }
            });
        }

        private void Write(string line)
        {
            var log = Log;
            if (log != null)
            {
                lock (log)
                {
                    log.WriteLine("[stand-in encoder {0}] {1}", SerialNumber, line);
                    log.Flush();
                }
            }
        }

        /// <summary>Reads the control file again when it has changed since the last read.</summary>
        public void ApplyControlFile()
        {
            var file = ControlFile;
            if (string.IsNullOrEmpty(file) || !File.Exists(file))
            {
                return;
            }

            var stamp = File.GetLastWriteTimeUtc(file);
            if (stamp == _controlFileStamp)
            {
                return;
            }

            _controlFileStamp = stamp;
            Apply(File.ReadAllLines(file).Select(l => l.Split(new[] { '=' }, 2)).Where(p => p.Length == 2)
                .ToDictionary(p => p[0].Trim().ToLowerInvariant(), p => p[1].Trim(), StringComparer.OrdinalIgnoreCase));
        }

        /// <summary>Applies settings by name (the control file's keys).</summary>
        public void Apply(IDictionary<string, string> settings)
        {
            string value;
            if (settings.TryGetValue("card", out value) && value.Length > 0)
            {
                CardPresent = !value.Equals("absent", StringComparison.OrdinalIgnoreCase) && !IsNo(value);
            }

            if (settings.TryGetValue("uid", out value) && value.Length > 0)
            {
                CardUid = new Hex(value).ToBytes();
            }

            if (settings.TryGetValue("type", out value) && value.Length > 0)
            {
                CardType = ParseCardType(value);
            }

            if (settings.TryGetValue("answer", out value) && value.Length > 0)
            {
                Answering = !IsNo(value);
            }

            if (settings.TryGetValue("plugged", out value) && value.Length > 0)
            {
                if (IsNo(value))
                {
                    StandInHidBus.Detach(this);
                }
                else
                {
                    StandInHidBus.Attach(this);
                }
            }

            int number;
            if (settings.TryGetValue("removal", out value) && int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out number))
            {
                CardRemovalDelayMs = number;
            }
        }

        public static byte ParseCardType(string value)
        {
            switch (value.Trim().ToUpperInvariant())
            {
                case "1K": return CardType1K;
                case "MINI": return CardTypeMini;
                case "4K": return CardType4K;
                case "2KPLUS": return CardType2KPlus;
                default:
                    return value.StartsWith("0x", StringComparison.OrdinalIgnoreCase)
                        ? Convert.ToByte(value.Substring(2), 16)
                        : byte.Parse(value, CultureInfo.InvariantCulture);
            }
        }

        private static bool IsNo(string value)
        {
            return value.Equals("no", StringComparison.OrdinalIgnoreCase) || value.Equals("false", StringComparison.OrdinalIgnoreCase) || value == "0";
        }
    }
}
