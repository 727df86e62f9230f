/*
 * Resolves host names to IPv4 addresses through the Windows DnsQuery_W call, optionally against
 * explicit DNS servers and optionally bypassing the resolver cache. ResolveA packs DnsServers into
 * a native buffer holding a count followed by the addresses. It then runs an A query and walks the
 * returned linked list of records, copying each A address into a managed list. The server buffer
 * and the result list are freed in a finally block whether the query succeeds or throws.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;

namespace Sellaro.Common
{
	public class DnsResolver
	{
		/// <summary>
		/// Empty by default, so ResolveA passes no server list.
		/// </summary>
		private IEnumerable<IPAddress> _dnsServers = new IPAddress[] { };

		public DnsResolver()
		{
			if (Environment.OSVersion.Platform != PlatformID.Win32NT)
			{
				throw new NotSupportedException();
			}
		}

		public DnsResolver(params IPAddress[] dnsServers)
		{
			DnsServers = dnsServers;
		}

		public DnsResolver(IEnumerable<IPAddress> dnsServers)
		{
			DnsServers = dnsServers;
		}

		public DnsResolver(params string[] dnsServers)
		{
			// Select is stored unevaluated, so a malformed address throws only when DnsServers is
			// enumerated, as in ResolveA.
			DnsServers = dnsServers.Select(IPAddress.Parse);
		}

		/// <summary>
		/// Whether we should check the DnsCache
		/// By default the server will always use it's dns cache, for live servers it will be updated automatically to correct values
		/// but on testing servers the dns settings will change constantly as we switch between environments. If we're going to do this
		/// then we need to refresh the cache as well.
		/// </summary>
		public bool BypassCache { get; set; }

		public IEnumerable<IPAddress> DnsServers
		{
			get { return _dnsServers; }
			set
			{
				// An empty sequence is allowed, but null is rejected so ResolveA can call Any()
				// directly.
				if (value == null)
				{
					throw new Exception("DnsServers cannot be null");
				}
				_dnsServers = value;
			}
		}

		public IEnumerable<IPAddress> ResolveA(string host)
		{
			IntPtr queryResultsSet = IntPtr.Zero;
			IntPtr optionsPtr = IntPtr.Zero;

			try
			{
				if (DnsServers.Any())
				{
					var dnsServerList = new Ip4Array(DnsServers);

					// SizeOf covers AddrCount plus the single SizeConst slot, so room for the rest
					// is added: two servers give 8 + 4 = 12 bytes.
					optionsPtr = Marshal.AllocHGlobal(Marshal.SizeOf(dnsServerList) + sizeof(uint) * (dnsServerList.AddrArray.Length - 1));
					Marshal.StructureToPtr(dnsServerList, optionsPtr, false);
					for (int i = 0; i < dnsServerList.AddrArray.Length; i++)
					{
						// Each address goes just past the 4-byte count: offsets 4 and 8 for two
						// servers, replacing the one slot StructureToPtr wrote.
						Marshal.WriteInt32(optionsPtr, sizeof(uint) * (i + 1), unchecked((int)dnsServerList.AddrArray[i]));
					}
				}

				// Zero means success; any other value is a Win32 error code.
				int returnVal = DnsQuery(ref host, QueryTypes.DNS_TYPE_A, BypassCache ? QueryOptions.DNS_QUERY_BYPASS_CACHE : QueryOptions.DNS_QUERY_STANDARD, optionsPtr, ref queryResultsSet, 0);
				if (returnVal != 0)
				{
					throw new Win32Exception(returnVal);
				}

				var records = new List<IPAddress>();

				IntPtr recordPtr = queryResultsSet;
				// Each node is read through the ARecord layout, but only A nodes are kept, so
				// other types in the chain, such as CNAME, are skipped.
				while (recordPtr != IntPtr.Zero)
				{
					var aRecord = (ARecord)Marshal.PtrToStructure(recordPtr, typeof(ARecord));
					recordPtr = aRecord.pNext;

					if (aRecord.wType == (short)QueryTypes.DNS_TYPE_A)
					{
						records.Add(new IPAddress(aRecord.IpAddress));
					}
				}

				// The list is filled eagerly, so addresses are copied out before the finally block
				// frees the native records.
				return records;
			}
			finally
			{
				DnsRecordListFree(queryResultsSet, 0);
				Marshal.FreeHGlobal(optionsPtr);
			}
		}

		[DllImport("dnsapi", EntryPoint = "DnsQuery_W", CharSet = CharSet.Unicode, SetLastError = true, ExactSpelling = true)]
		private static extern int DnsQuery([MarshalAs(UnmanagedType.VBByRefStr)] ref string pszName, QueryTypes wType, QueryOptions options, IntPtr aipServers, ref IntPtr ppQueryResults, int pReserved);

		[DllImport("dnsapi", CharSet = CharSet.Auto, SetLastError = true)]
		private static extern void DnsRecordListFree(IntPtr pRecordList, int FreeType);

		private struct Ip4Array
		{
			public readonly uint AddrCount;

			/// <summary>
			/// SizeConst = 1 makes the marshaller copy exactly one address, so ResolveA writes
			/// every server in DnsServers into the buffer after AddrCount itself.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValArray, ArraySubType = UnmanagedType.U4, SizeConst = 1)]
			public readonly uint[] AddrArray;

			public Ip4Array(IEnumerable<IPAddress> ipAddresses)
			{

				AddrCount = (uint)ipAddresses.Count();
				// BitConverter and WriteInt32 both use machine byte order, so the address bytes
				// reach the buffer in GetAddressBytes order.
				AddrArray = ipAddresses.Select(a => BitConverter.ToUInt32(a.GetAddressBytes(), 0)).ToArray(); 
			}
		}

		/// <summary>
		/// Sequential layout mirrors the native record header; ARecord appends the 32-bit address
		/// after it.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		private class DnsRecord
		{
			public IntPtr pNext;
			public string pName;
			public short wType;
			public short wDataLength;
			public int flags;
			public int dwTtl;
			public int dwReserved;
		}

		[StructLayout(LayoutKind.Sequential)]
		private class ARecord : DnsRecord
		{
			public uint IpAddress;
		}

		private enum QueryOptions
		{
			DNS_QUERY_ACCEPT_TRUNCATED_RESPONSE = 1,
			DNS_QUERY_BYPASS_CACHE = 8,
			DNS_QUERY_DONT_RESET_TTL_VALUES = 1048576,
			DNS_QUERY_NO_HOSTS_FILE = 64,
			DNS_QUERY_NO_LOCAL_NAME = 32,
			DNS_QUERY_NO_NETBT = 128,
			DNS_QUERY_NO_RECURSION = 4,
			DNS_QUERY_NO_WIRE_QUERY = 16,
			DNS_QUERY_RESERVED = -16777216,
			DNS_QUERY_RETURN_MESSAGE = 512,
			DNS_QUERY_STANDARD = 0,
			DNS_QUERY_TREAT_AS_FQDN = 4096,
			DNS_QUERY_USE_TCP_ONLY = 2,
			DNS_QUERY_WIRE_ONLY = 256
		}

		private enum QueryTypes
		{
			DNS_TYPE_A = 1,
			DNS_TYPE_NS = 2,
			DNS_TYPE_CNAME = 5,
			DNS_TYPE_SOA = 6,
			DNS_TYPE_PTR = 12,
			DNS_TYPE_HINFO = 13,
			DNS_TYPE_MX = 15,
			DNS_TYPE_TXT = 16,
			DNS_TYPE_AAAA = 28
		}
	}
}
