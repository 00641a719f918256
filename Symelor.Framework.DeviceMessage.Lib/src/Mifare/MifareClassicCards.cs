using System;

namespace Symelor.Lodging.Mifare.Cards
{
    /// <summary>
    /// The memory of a MIFARE Classic card as the encoder writes it: sectors of 4 blocks (sectors
    /// from 32 on of 16 blocks, on the 4K card), each block 16 bytes, the last block of each sector
    /// its trailer. A key image is the card's blocks one after another from block 0.
    /// </summary>
    public abstract class MifareClassicCardBase
    {
        public const int BlockSize = 16;

        private readonly byte[][] _blocks;
        private readonly int[] _firstBlockOfSector;

        protected MifareClassicCardBase(int smallSectors, int largeSectors, byte[] keyImage, int uidLength)
        {
            if (keyImage == null)
            {
                throw new ArgumentNullException(nameof(keyImage));
            }

            if (uidLength != 4 && uidLength != 7 && uidLength != 10)
            {
                throw new ArgumentOutOfRangeException(nameof(uidLength), uidLength, "A MIFARE UID is 4, 7 or 10 bytes long.");
            }

            SectorsCount = smallSectors + largeSectors;
            _firstBlockOfSector = new int[SectorsCount];
            var block = 0;
            for (var sector = 0; sector < SectorsCount; sector++)
            {
                _firstBlockOfSector[sector] = block;
                block += sector < smallSectors ? 4 : 16;
            }

            AllSectorBlocksCount = block;
            if (keyImage.Length > AllSectorBlocksCount * BlockSize)
            {
                throw new ArgumentException(string.Format("The key image has {0} bytes; a {1} holds {2}.",
                    keyImage.Length, GetType().Name, AllSectorBlocksCount * BlockSize), nameof(keyImage));
            }

            // A shorter image fills the first blocks; the rest stay zero.
            _blocks = new byte[AllSectorBlocksCount][];
            for (var i = 0; i < AllSectorBlocksCount; i++)
            {
                _blocks[i] = new byte[BlockSize];
                var offset = i * BlockSize;
                if (offset < keyImage.Length)
                {
                    Array.Copy(keyImage, offset, _blocks[i], 0, Math.Min(BlockSize, keyImage.Length - offset));
                }
            }

            UidLength = uidLength;
        }

        /// <summary>Number of sectors on the card.</summary>
        public int SectorsCount { get; }

        /// <summary>Number of blocks on the card, trailers included.</summary>
        public int AllSectorBlocksCount { get; }

        public int UidLength { get; }

        /// <summary>Blocks in the sector: 4, or 16 for the large sectors of a 4K card.</summary>
        public int GetBlocCountInSector(int sector)
        {
            CheckSector(sector);
            var next = sector + 1 < SectorsCount ? _firstBlockOfSector[sector + 1] : AllSectorBlocksCount;
            return next - _firstBlockOfSector[sector];
        }

        /// <summary>A copy of the 16 bytes of a block, numbered within its sector.</summary>
        public byte[] GetBlocData(int sector, int block)
        {
            CheckSector(sector);
            if (block < 0 || block >= GetBlocCountInSector(sector))
            {
                throw new ArgumentOutOfRangeException(nameof(block), block, "No such block in sector " + sector + ".");
            }

            return (byte[])_blocks[_firstBlockOfSector[sector] + block].Clone();
        }

        private void CheckSector(int sector)
        {
            if (sector < 0 || sector >= SectorsCount)
            {
                throw new ArgumentOutOfRangeException(nameof(sector), sector, "The card has " + SectorsCount + " sectors.");
            }
        }
    }

    /// <summary>MIFARE Classic Mini: 5 sectors of 4 blocks (320 bytes).</summary>
    public class MifareClassicMini : MifareClassicCardBase
    {
        private MifareClassicMini(byte[] keyImage, int uidLength) : base(5, 0, keyImage, uidLength)
        {
        }

        public static MifareClassicMini FromBytes(byte[] keyImage, int uidLength) => new MifareClassicMini(keyImage, uidLength);
    }

    /// <summary>MIFARE Classic 1K: 16 sectors of 4 blocks (1024 bytes).</summary>
    public class MifareClassic1K : MifareClassicCardBase
    {
        private MifareClassic1K(byte[] keyImage, int uidLength) : base(16, 0, keyImage, uidLength)
        {
        }

        public static MifareClassic1K FromBytes(byte[] keyImage, int uidLength) => new MifareClassic1K(keyImage, uidLength);
    }

    /// <summary>MIFARE Plus 2K in Classic mode: 32 sectors of 4 blocks (2048 bytes).</summary>
    public class MifareClassic2KPlus : MifareClassicCardBase
    {
        private MifareClassic2KPlus(byte[] keyImage, int uidLength) : base(32, 0, keyImage, uidLength)
        {
        }

        public static MifareClassic2KPlus FromBytes(byte[] keyImage, int uidLength) => new MifareClassic2KPlus(keyImage, uidLength);
    }

    /// <summary>MIFARE Classic 4K: 32 sectors of 4 blocks and 8 of 16 (4096 bytes).</summary>
    public class MifareClassic4K : MifareClassicCardBase
    {
        private MifareClassic4K(byte[] keyImage, int uidLength) : base(32, 8, keyImage, uidLength)
        {
        }

        public static MifareClassic4K FromBytes(byte[] keyImage, int uidLength) => new MifareClassic4K(keyImage, uidLength);
    }
}
