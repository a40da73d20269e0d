// Stand-in for NetTools.IPAddressRange (IPAddressRange package): a range of IP addresses read from
// "begin-end", "begin-lastOctet" (IPv4), "address/prefix" (CIDR), "address/mask" or a single address.
using System;
using System.Linq;
using System.Net;
using System.Numerics;

namespace NetTools
{
    public class IPAddressRange
    {
        public IPAddress Begin { get; }

        public IPAddress End { get; }

        public IPAddressRange(IPAddress begin, IPAddress end)
        {
            if (begin.AddressFamily != end.AddressFamily)
            {
                throw new ArgumentException("The begin and end addresses are of different families.");
            }

            if (ToNumber(begin) > ToNumber(end))
            {
                throw new ArgumentException("The begin address is greater than the end address.");
            }

            this.Begin = begin;
            this.End = end;
        }

        /// <summary>Reads a range; throws FormatException when the text is none of the known forms.</summary>
        public static IPAddressRange Parse(string ipRangeString)
        {
            if (ipRangeString == null)
            {
                throw new ArgumentNullException(nameof(ipRangeString));
            }

            var text = string.Concat(ipRangeString.Where(c => !char.IsWhiteSpace(c)));
            try
            {
                var slash = text.Split('/');
                if (slash.Length == 2)
                {
                    var address = IPAddress.Parse(slash[0]);
                    var bits = address.GetAddressBytes().Length * 8;
                    int prefix;
                    if (slash[1].Contains('.') || slash[1].Contains(':'))
                    {
                        var mask = ToNumber(IPAddress.Parse(slash[1]));
                        prefix = 0;
                        while (prefix < bits && ((mask >> (bits - 1 - prefix)) & 1) == 1)
                        {
                            prefix++;
                        }

                        if (mask != HostMask(bits, 0) - HostMask(bits, prefix))
                        {
                            throw new FormatException("The subnet mask is not contiguous.");
                        }
                    }
                    else
                    {
                        prefix = int.Parse(slash[1]);
                    }

                    if (prefix < 0 || prefix > bits)
                    {
                        throw new FormatException("The prefix length is out of range.");
                    }

                    var hostMask = HostMask(bits, prefix);
                    var network = ToNumber(address) & ~hostMask;
                    return new IPAddressRange(ToAddress(network, address), ToAddress(network | hostMask, address));
                }

                var dash = text.Split('-');
                if (dash.Length == 2)
                {
                    var begin = IPAddress.Parse(dash[0]);
                    if (byte.TryParse(dash[1], out var lastOctet) && begin.GetAddressBytes().Length == 4)
                    {
                        var endBytes = begin.GetAddressBytes();
                        endBytes[3] = lastOctet;
                        return new IPAddressRange(begin, new IPAddress(endBytes));
                    }

                    return new IPAddressRange(begin, IPAddress.Parse(dash[1]));
                }

                if (slash.Length == 1 && dash.Length == 1)
                {
                    var single = IPAddress.Parse(text);
                    return new IPAddressRange(single, single);
                }
            }
            catch (Exception ex) when (!(ex is FormatException))
            {
                throw new FormatException($"Unknown IP range string: {ipRangeString}", ex);
            }

            throw new FormatException($"Unknown IP range string: {ipRangeString}");
        }

        /// <summary>True when the address is of the range's family and lies between Begin and End.</summary>
        public bool Contains(IPAddress ipaddress)
        {
            if (ipaddress == null)
            {
                throw new ArgumentNullException(nameof(ipaddress));
            }

            if (ipaddress.IsIPv4MappedToIPv6 && this.Begin.AddressFamily != ipaddress.AddressFamily)
            {
                ipaddress = ipaddress.MapToIPv4();
            }

            if (ipaddress.AddressFamily != this.Begin.AddressFamily)
            {
                return false;
            }

            var value = ToNumber(ipaddress);
            return ToNumber(this.Begin) <= value && value <= ToNumber(this.End);
        }

        public override string ToString() => this.Begin.Equals(this.End) ? this.Begin.ToString() : $"{this.Begin}-{this.End}";

        private static BigInteger HostMask(int bits, int prefix) => (BigInteger.One << (bits - prefix)) - 1;

        private static BigInteger ToNumber(IPAddress address) => new BigInteger(address.GetAddressBytes(), isUnsigned: true, isBigEndian: true);

        private static IPAddress ToAddress(BigInteger value, IPAddress family)
        {
            var length = family.GetAddressBytes().Length;
            var bytes = value.ToByteArray(isUnsigned: true, isBigEndian: true);
            var full = new byte[length];
            Array.Copy(bytes, 0, full, length - bytes.Length, bytes.Length);
            return new IPAddress(full);
        }
    }
}
