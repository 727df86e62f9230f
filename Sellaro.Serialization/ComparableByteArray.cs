/*
 * Wraps a non-empty byte array so it compares by content and can serve as a hashed-collection key:
 * equality checks length, then each byte, and the hash reads four bytes.
 */
namespace Sellaro.Serialization
{
    using System;
    using System.Linq;

    public struct ComparableByteArray : IEquatable<ComparableByteArray>
    {
        private readonly byte[] data;

        public ComparableByteArray(byte[] sourceData)
        {
            if (sourceData == null || sourceData.Length == 0)
            {
                throw new ArgumentException("data");
            }

            this.data = sourceData;
        }

        public override Boolean Equals(Object obj)
        {
            return obj is ComparableByteArray && this.Equals((ComparableByteArray)obj);
        }

        public bool Equals(ComparableByteArray other)
        {
            if (other.data.Length != this.data.Length)
            {
                return false;
            }

            return !this.data.Where((t, i) => t != other.data[i]).Any();
        }
            
        public override int GetHashCode()
        {
            var length = this.data.Length;
            
            // For 16 or more bytes the hash starts at the midpoint, e.g. 20 bytes hash bytes 10 to
            // 13; 4 to 15 bytes hash the first four.
            if (length >= 16)
            {
                return BitConverter.ToInt32(this.data, length / 2);
            }
            
            if (length >= 4)
            {
                return BitConverter.ToInt32(this.data, 0);
            }

            // Arrays under four bytes hash to their length, so equal-length short arrays collide.
            return length;
        }
    }
}
