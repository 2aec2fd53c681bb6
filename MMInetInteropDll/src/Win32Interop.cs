using System;
using System.Text;
using System.Runtime.InteropServices;

namespace MMInetInteropDll
{
	#region Class Win32Interop
	/// <summary>
	/// This class holds all win32 api structures and 
	/// Interop functions. This structure is not accessible outside.
	/// </summary>
	internal class Win32Interop
	{
		#region Win32 Constants

		/// <summary>
		/// Win32 return codes compared against API results. GetIpForwardTable reports a too-small
		/// buffer with 122, and only that path goes on to read the table.
		/// </summary>
		private const int  ERROR_INSUFFICIENT_BUFFER  = 122;
		private const int  ERROR_SUCCESS			  = 0;
		private const int  ERROR_GEN_FAILURE		  = 31;
		private const int  MAX_ADAPTER_ADDRESS_LENGTH			= 8;
		private const int  MAX_ADAPTER_DESCRIPTION_LENGTH		= 128;
		private const int  MAX_ADAPTER_NAME_LENGTH				= 256;
		/// <summary>
		/// GetAdaptersInfo reports a too-small buffer with 111, not 122, so the two sizing steps
		/// test different codes.
		/// </summary>
		private const int  ERROR_BUFFER_OVERFLOW				=	111;
		private const int  MIB_IF_TYPE_OTHER					=	1;
		/// <summary>
		/// These are the adapter type values seen in IP_ADAPTER_INFO.Type. Only Ethernet (6) and
		/// IEEE 802.11 (71) are acted on below.
		/// </summary>
		private const int  MIB_IF_TYPE_ETHERNET					=	6;
		private const int  MIB_IF_TYPE_TOKENRING				=	9;
		private const int  MIB_IF_TYPE_FDDI						=	15;
		private const int  MIB_IF_TYPE_PPP						=	23;
		private const int  MIB_IF_TYPE_LOOPBACK					=	24;
		private const int  MIB_IF_TYPE_SLIP						=	28;
		private const int  MIB_IF_TYPE_IEEE80211				=	71;

		#endregion
		#region Win32 Structure

		/// <summary>
		/// General structure for IPv4 or IPv6 forward row (route table entry).
		/// </summary>
		[ComVisible(false)]
		internal struct IPFORWARDROW 
		{
			/// <summary>
			/// Field order and width must match the native route row. Rows are read by stepping
			/// Marshal.SizeOf(IPFORWARDROW) bytes: 14 Int32 fields make 56 bytes per row.
			/// </summary>
			internal Int32 dwForwardDest;
			internal Int32 dwForwardMask;
			internal Int32 dwForwardPolicy;
			internal Int32 dwForwardNextHop;
			internal Int32 dwForwardIfIndex;

			internal Int32 dwForwardType;
			internal Int32 dwForwardProto;
			internal Int32 dwForwardAge;
			internal Int32 dwForwardNextHopAS;
			/// <summary>
			/// Metric1 is the only field this code changes. Every other field is written back as
			/// read, so SetIpForwardEntry can find the existing route.
			/// </summary>
			internal Int32 dwForwardMetric1;
			internal Int32 dwForwardMetric2;
			internal Int32 dwForwardMetric3;
			internal Int32 dwForwardMetric4;
			internal Int32 dwForwardMetric5;
		} 

		/// <summary>
		/// General structure for IPv4 or IPv6 forward table, 
		/// which contains an array of forward rows (route table entries).
		/// </summary>
		[ComVisible(false)]
		internal struct IPForwardTable
		{
			/// <summary>
			/// Number of entries in the table
			/// </summary>
			public uint Size;

			/// <summary>
			/// Array of forward table rows (route table entries).
			/// </summary>		
			[MarshalAs(UnmanagedType.ByValArray, SizeConst=1)]
				public IPFORWARDROW[] Table;
			
		}
		/// <summary>
		/// Win32 Structure Contains WLAN Client API interface information. 
		/// This structure is used by the WlanEnumInterfaces function.
		/// </summary>
		public struct WLAN_INTERFACE_INFO_LIST
		{
			//
			// Number of entries in the InterfaceInfo array
			//
			public int dwNumberOfItems;

			//
			// Array of structures that contain interface information
			// Zero indexed array
			//
			public int dwIndex;

			//
			// Array of WLAN_INTERFACE_INFO for storing and maintaining information
			//
			public WLAN_INTERFACE_INFO[] InterfaceInfo;
			
			//
			// Constuctor gets call by Marshal.PtrToStructure.
			// This Method allocates memory for sizeof(WLAN_INTERFACE_INFO) *(no of interfaces)
			// It then start reading from pList pointer. dwNumberOfItems contains number of interfaces.
			// Using pList with pointer arithmatic(+1, +2, +3, ....) iterate through complete list.
			//
			public WLAN_INTERFACE_INFO_LIST(System.IntPtr pList)
			{
				//
				//Read first four bytes that contain the number of structures in the buffer.
				//
				dwNumberOfItems = Marshal.ReadInt32(pList, 0);

				//
				// Read next four bytes that contain the index of the first structure in the buffer.
				//
				dwIndex = Marshal.ReadInt32(pList, 4);

				// A count of 0 gives an empty array and skips the loop below.
				InterfaceInfo = new WLAN_INTERFACE_INFO[dwNumberOfItems];

				for(int i = 0; i <= dwNumberOfItems - 1;i++) 
				{
					// Entries start 8 bytes in, after the count and index fields. Each entry is
					// taken as 532 bytes: a 16-byte GUID, 256 UTF-16 chars (512 bytes) and a
					// 4-byte state. Example: item 2 starts at 8 + 2*532 = 1072.
					IntPtr p = new System.IntPtr(pList.ToInt64()+(i*532)+8);
					InterfaceInfo[i] = (WLAN_INTERFACE_INFO) Marshal.PtrToStructure(p, typeof(WLAN_INTERFACE_INFO));
				}

			}
		}

		/// <summary>
		/// State is read from native memory as an Int32, so these numeric values must stay as they
		/// are.
		/// </summary>
		public enum WLAN_INTERFACE_STATE : int
		{
			wlan_interface_state_not_ready = 0,
			wlan_interface_state_connected = 1,
			wlan_interface_state_ad_hoc_network_formed = 2,
			wlan_interface_state_disconnecting = 3,
			wlan_interface_state_disconnected = 4,
			wlan_interface_state_associating = 5,
			wlan_interface_state_discovering = 6,
			wlan_interface_state_authenticating = 7,
		} 

		/// <summary>
		/// Contains information about a WLAN interface.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, CharSet=System.Runtime.InteropServices.CharSet.Unicode)]
		public struct WLAN_INTERFACE_INFO
		{
			/// <summary>
			///  A 16-byte GUID value of wireless date
			/// </summary>
			public System.Guid  InterfaceGuid;

			/// <summary>
			/// The description string of the adapter.
			/// </summary>
			[MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst=256)]
				public string  strInterfaceDescription;

			/// <summary>
			/// The state of the interface.
			/// </summary>
			public WLAN_INTERFACE_STATE isState;
		} 
		/// <summary>
		/// This structure contains IP address information for IP_ADAPTER_INFO structure.
		/// </summary>
		public struct IP_ADDR_STRING 
		{
			/// <summary>
			/// Next links to a further IP_ADDR_STRING. Only the first entry is embedded inline in
			/// IP_ADAPTER_INFO.
			/// </summary>
			public IntPtr Next;
			public Win32Interop.IP_ADDRESS_STRING IpAddress;
			public Win32Interop.IP_ADDRESS_STRING IpMask;

			[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)]  public Int32   Context;

		}

		/// <summary>
		/// Win32 structure IP Address.
		/// </summary>
		public struct IP_ADDRESS_STRING 
		{
			/// <summary>
			/// 16 chars hold the longest dotted IPv4 text, 15 chars, plus its terminator.
			/// </summary>
			[MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst=16)] 
				public string Address;
		}

		/// <summary>
		/// Win 32 Structure for adapter information.
		/// This structure contains information about a particular adapter in the list of adapters for the local computer. 
		/// This structure is used with the GetAdaptersInfo function.
		/// </summary>
		public struct IP_ADAPTER_INFO 
		{
			/// <summary>
			/// Pointer to Next Structure.
			/// </summary>
			public IntPtr  Next;

			/// <summary>
			/// Reserved.
			/// </summary>
			public Int32 ComboIndex;

			/// <summary>
			/// Adapter name of the network interface. 
			/// This member can be the adapter's GUID string if GetAdapterOrderMap is used.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst=MAX_ADAPTER_NAME_LENGTH+4)] 
				public string AdapterName;

			/// <summary>
			/// The variable-length description of the network interface.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst = MAX_ADAPTER_DESCRIPTION_LENGTH+4)] 
				public string AdapterDescription;

			/// <summary>
			/// Length, in bytes, of the physical address for the network interface.
			/// </summary>
			public uint AddressLength;

			/// <summary>
			/// Physical address for the network interface.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValArray, SizeConst=MAX_ADAPTER_ADDRESS_LENGTH)] 
				public byte[] Address;

			/// <summary>
			/// Index of the network interface. The index corresponds to the index reported in other IP Helper API functions. Index can be either IPv4 or IPv6 index.
			/// </summary>
			public Int32 Index;

			/// <summary>
			/// Type of the interface. 
			/// </summary>
			public Int32 Type;

			/// <summary>
			/// Specifies whether Dynamic Host Configuration Protocol (DHCP) is enabled on the adapter. 
			/// If so, the DhcpServer member of will specify the IP address of the DHCP server.
			/// </summary>
			public uint DhcpEnabled;

			/// <summary>
			/// Pointer to the current IP address of the network interface.
			/// </summary>
			public IntPtr CurrentIpAddress;

			/// <summary>
			/// Pointer to the first entry in a linked list of IP addresses for the network interface.
			/// </summary>
			public Win32Interop.IP_ADDR_STRING IpAddressList;

			/// <summary>
			/// Pointer to the first entry in a linked list of IP addresses for the gateway on the network interface.
			/// </summary>
			public Win32Interop.IP_ADDR_STRING GatewayList;

			/// <summary>
			/// Pointer to the first entry in a linked list of IP addresses for the DHCP server on the network interface.
			/// </summary>
			public Win32Interop.IP_ADDR_STRING DhcpServer;

			/// <summary>
			/// Specifies whether the network interface has Windows Internet Name Service (WINS) enabled.
			/// </summary>
			public bool HaveWins;

			/// <summary>
			/// Pointer to an IP address string for the primary WINS server on the network interface. 
			/// Requesters use WINS to convert computer names to IP addresses.
			/// </summary>
			public Win32Interop.IP_ADDR_STRING  PrimaryWinsServer ;

			/// <summary>
			/// Pointer to an IP address string for the secondary WINS server on the network interface. 
			/// </summary>
			public Win32Interop.IP_ADDR_STRING  SecondaryWinsServer ;

			/// <summary>
			/// Last time an IP address was leased.
			/// </summary>
			public Int32 LeaseObtained;

			/// <summary>
			/// Ending time of the address lease.
			/// </summary>
			public Int32 LeaseExpires;

		} 
		#endregion

		#region Win32 DllImport Methods


		//
		// This nethod all win32 API GetIpForwardTable from Iphlpapi.dll library.
		// It take IntPtr as first parameter and allocate memory as reequired. Passes second parameter as 0.
		// It fills the pIpForwardTable with all entries in route table.
		//
		// [out] pIpForwardTable - allocated memory pointer
		// [in,out] pdwSize - 0 before function invoke and require memory after invoke
		// [in] bOrder - whether the table is sorted
		//
		[System.Runtime.InteropServices.DllImport("iphlpapi", CharSet=System.Runtime.InteropServices.CharSet.Auto)] 
		private static extern int GetIpForwardTable([System.Runtime.InteropServices.Out] System.IntPtr pIpForwardTable, [In,Out] ref int pdwSize, [System.Runtime.InteropServices.In] bool bOrder);

		//
		// This function creats an new IP forward (route table entry) entry for routing table.
		// It takes pRoute, pointer to IPFORWARDROW struct as input data.
		//
		[System.Runtime.InteropServices.DllImport("iphlpapi", CharSet=System.Runtime.InteropServices.CharSet.Auto)]
		private static extern int CreateIpForwardEntry([System.Runtime.InteropServices.In] System.IntPtr pRoute);

		//
		// WlanOpenHandle function opens a connection to the server.
		//
		// dwClientVersion API version client supports on Windows XP
		// 2 = client supports Microsoft Windows XP Service Pack 2 (SP2) version of the WLAN Client API
		//
		// pReserved
		// Reserved for future use; must be NULL.
		//
		// pdwNegotiatedVersion Receives the negotiated version that the client and server will support during this session.
		//
		// phClientHandle Pointer to a buffer that, on successful return, receives the session handle.
	    //
		//Reference - msdn.microsoft.com
		[System.Runtime.InteropServices.DllImport("Wlanapi.dll")]
		private static extern int WlanOpenHandle(
			[System.Runtime.InteropServices.In] int dwClientVersion,
			System.IntPtr pReserved,
			out int pdwNegotiatedVersion,
			out System.IntPtr ClientHandle);

		//
		//  WlanEnumInterfaces function retrieves a list of network interfaces for the local computer.  
		//
		//hClientHandle - Handle returned by WlanOpenHandle function
		//pReserved - Reserved for future use; must be NULL.
		//ppInterfaceList - Pointer to a variable that receives the interface information in a WLAN_INTERFACE_INFO_LIST structure.
		//
		//Reference - msdn.microsoft.com
		[System.Runtime.InteropServices.DllImport("Wlanapi")]
		private static extern int WlanEnumInterfaces(
			[System.Runtime.InteropServices.In] System.IntPtr hClientHandle,
			System.IntPtr pReserved,
			[System.Runtime.InteropServices.In,System.Runtime.InteropServices.Out] ref System.IntPtr ppInterfaceList);

		//
		// This method converts a GUID to string.
		//
		//rguid - Reference to a guid. Guid can be interface guid or adapter guid
		[System.Runtime.InteropServices.DllImport("ole32.dll", CharSet=System.Runtime.InteropServices.CharSet.Unicode, ExactSpelling=true)]
		private static extern int StringFromGUID2(
			[System.Runtime.InteropServices.In,
			System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStruct)]  System.Guid rguid,
			[System.Runtime.InteropServices.Out] System.Text.StringBuilder lpsz,
			[System.Runtime.InteropServices.In] int cchMax);


		//
		// This  method frees the memory that WlanEnumInterfaces function allocates for the interface list.
		//
		//pMemory - Pointer to the memory to be freed. This pointer is returned by WlanEnumInterfaces function.
		//
		[System.Runtime.InteropServices.DllImport("Wlanapi")]
		private static extern void WlanFreeMemory(
			[System.Runtime.InteropServices.In] System.IntPtr pMemory);

		//
		// This method closes the session handle that WlanOpenHandle opened.
		//
		[System.Runtime.InteropServices.DllImport("Wlanapi")]
		private static extern int WlanCloseHandle(
			[System.Runtime.InteropServices.In] System.IntPtr hClientHandle,
			System.IntPtr pReserved);

		//
		// The GetAdaptersInfo function retrieves adapter information for the local computer. 
		// This information includes the list of IPv4 addresses on the local computer. Note that IP address 0.0.0.0 is valid for an adapter.
		//
		// [out] pAdapterInfo - Pointer to a PIP_ADAPTER_INFO structure that contains the adapter information. 
		// The memory for this structure must be allocated by the caller. This parameter can be NULL if the value of the pOutBufLen parameter is 0.
		//
		// [in][out] pOutBufLen - If the buffer specified by the pAdapterInfo parameter is not large enough to hold the returned data, 
		// the return is ERROR_BUFFER_OVERFLOW and the pOutBufLen parameter points to the size of the buffer required to hold all the adapter information. 
		// If the specified size is zero on input, no information can be returned in the buffer to which pAdapterInfo points.
		//
		[System.Runtime.InteropServices.DllImport("iphlpapi.dll",CharSet=System.Runtime.InteropServices.CharSet.Ansi)] 
		private static extern int GetAdaptersInfo([System.Runtime.InteropServices.Out]  System.IntPtr pAdapterInfo , [System.Runtime.InteropServices.In,System.Runtime.InteropServices.Out] ref long pBufOutLen);

		//
		//  SetIpForwardEntry function sets information for an existing IP forward (route table entry) entry for routing table.
		//
		// [in] pRoute - Pointer to a MIB_IPFORWARDROW structure that contains information about an existing route entry that should be set. 
		// If you are setting information for an IPv4 route entry, this parameter is a pointer to a MIB_IPFORWARDROW structure. 
		// If you are setting information for an IPv6 route entry, this parameter is a pointer to a MIB_IPFORWARD_ROW2 structure.
		//
		[System.Runtime.InteropServices.DllImport("iphlpapi.dll",CharSet=System.Runtime.InteropServices.CharSet.Ansi)] 
		private static extern int SetIpForwardEntry([System.Runtime.InteropServices.In]  System.IntPtr pAdapterInfo);

		#endregion
		#region Win 32 Interop Helper Methods


		/// <summary>
		/// Fills ipfRow with every IPv4 route row whose destination is 0.0.0.0 and returns the last
		/// GetIpForwardTable result, where 0 means ipfRow was replaced. If the first call does not
		/// report 122, or the second fails, ipfRow is left as the caller passed it. Callers pass an
		/// empty array, so they then see length 0.
		/// </summary>
		private static int getDestZeroRowforIpv4(ref IPFORWARDROW[] ipfRow)
		{
			int lreturn = 0;

			// These variables will be used for retrieving all route table entries. 
			// ptr - pointer to memory required, 
			// dwsize - memory size required
			IntPtr ptr = System.IntPtr.Zero; 
			// A size of 0 makes the first call only report the buffer size it needs.
			int dwSize = 0; 
			bool bOrder = false;
			// Find out how big our buffer needs to be. Function sets 0 to dwSize
			lreturn = GetIpForwardTable(ptr, ref dwSize, bOrder); 
			// Only this branch reads the table. Any other result, including success on the size
			// query, leaves ipfRow untouched.
			if(lreturn ==ERROR_INSUFFICIENT_BUFFER) 
			{ 
				// Try to Allocate memory
				ptr = Marshal.AllocHGlobal(dwSize); 
				if(ptr == System.IntPtr.Zero)
				{ 
					Console.WriteLine("MMInetInteropDll::getDestZeroRowforIpv4: Unable to allocate memory for IPv4 routing table."); 
					return lreturn;
				} 
				// Now call function GetIpForwardTable with pointer to allocated memory and 
				// filled dwSize
				lreturn = GetIpForwardTable(ptr, ref dwSize, bOrder); 
				// The rows are copied into a managed array here, so the native buffer can be freed
				// right after.
				if(lreturn == ERROR_SUCCESS)
				{
					IPForwardTable forwardTable = ReadIPForwardTable(ptr);

					// array of default route rows (route table entries with dest 0).
					ipfRow = Array.FindAll(forwardTable.Table, r => r.dwForwardDest == 0);
				}
				// This is safe only because ReadIPForwardTable has already copied every row out of
				// the buffer.
				Marshal.FreeHGlobal(ptr); 
			} 
			return lreturn;
		}

		/// <summary>
		/// Reads the count, then that many rows. The SizeConst=1 array from PtrToStructure is
		/// discarded and replaced with the full row array.
		/// </summary>
		private static IPForwardTable ReadIPForwardTable(IntPtr tablePtr)
		{
			IPForwardTable table = (IPForwardTable)Marshal.PtrToStructure(tablePtr, typeof(IPForwardTable));

			IPFORWARDROW[] tableRows = new IPFORWARDROW[table.Size];

			// Rows begin directly after the 4-byte uint count.
			IntPtr rowPtr = new IntPtr(tablePtr.ToInt64() + Marshal.SizeOf(table.Size));

			// A Size of 0 yields an empty row array.
			for(int i=0; i<table.Size; i++) 
			{ 
				tableRows[i] = (IPFORWARDROW)Marshal.PtrToStructure(rowPtr, typeof(IPFORWARDROW)); 
				rowPtr = new IntPtr(rowPtr.ToInt64() + Marshal.SizeOf(typeof(IPFORWARDROW))); 
			} 

			table.Table = tableRows;
			return table;
		}

		/// <summary>
		/// Returns 0 on success and 1 on any failure. WlanGuidVal receives the braced string form
		/// of the last enumerated WLAN interface GUID. It stays empty when there is no interface or
		/// the open fails.
		/// </summary>
		private static int getWLANinterface(out string WlanGuidVal)
		{
			System.IntPtr ClientHandle = System.IntPtr.Zero;
			System.IntPtr pInterfaceList = System.IntPtr.Zero;

			//
			//dwClientVersion API version client supports on Windows XP
			//2 - client supports Microsoft Windows XP Service Pack 2 (SP2) version of the WLAN Client API
			//
			int ClientVersion=2;
			int NegotiatedVersion=0;
			int lreturn = 0;
			int lResult = 0;
			int lError = 0;

			// Set first, so every failure path returns an empty string rather than an unassigned
			// value.
			WlanGuidVal = string.Empty;
			lreturn = WlanOpenHandle(ClientVersion,IntPtr.Zero,out NegotiatedVersion,out ClientHandle);
			if(lreturn!=ERROR_SUCCESS) 
			{
				Console.WriteLine("MMInetInteropDll::getWLANinterface :-WlanOpenHandle failed with error: {0}\n", lreturn);
				lError =1;
			}
			else 
			{
				// Retrieve interface list.
				lreturn = WlanEnumInterfaces(ClientHandle, IntPtr.Zero, ref pInterfaceList);

				// The list is mapped only once the result is checked. The free below runs whenever a
				// list pointer came back.
				if(lreturn !=ERROR_SUCCESS)
				{
					Console.WriteLine("MMInetInteropDll::getWLANinterface :-WlanEnumInterfaces failed with error: {0}\n", lreturn);
					lError =1;
				} 
				else
				{
					// Map it to a strongly typed structure.
					WLAN_INTERFACE_INFO_LIST ilist = new WLAN_INTERFACE_INFO_LIST(pInterfaceList);
					WLAN_INTERFACE_INFO info;
					for (int i = 0; i < ilist.dwNumberOfItems; i++) 
					{
							
						info = ilist.InterfaceInfo[i];
						StringBuilder str=new StringBuilder(240);
						// 38 chars cover the braced GUID text, plus 1 for the terminator.
						// StringFromGUID2 returns 0, the number of chars written, when the buffer
						// is too small.
						lResult = StringFromGUID2(info.InterfaceGuid, str, 38+1);
						// With several WLAN interfaces, each pass overwrites this value, so the
						// last interface wins.
						WlanGuidVal = str.ToString();
						if(lResult == 0)
						{
							Console.WriteLine("MMInetInteropDll::getWLANinterface :-StringFromGUID2 failed\n");
							lError =1;
							break;
						}
					}// end of for
				}// end of else
			}

			//
			//Free WLAN_INTERFACE_INFO_LIST memory.
			//
			if (pInterfaceList != System.IntPtr.Zero) 
			{  
				// The list was allocated by Wlanapi, so it must be released through WlanFreeMemory
				// and not the Marshal heap.
				WlanFreeMemory(pInterfaceList);
				pInterfaceList = System.IntPtr.Zero; 
			}
			if (ClientHandle != System.IntPtr.Zero) 
			{
				WlanCloseHandle(ClientHandle, IntPtr.Zero);
			}

			return lError;
		}

		/// <summary>
		/// Walks the adapter linked list and pairs each adapter with route rows by interface index.
		/// The matching rows go into ethernetCard and wireLessCard. Returns the GetAdaptersInfo
		/// result; 0 does not mean both were found. A card with no match keeps the value the caller
		/// passed in, which is all zeros from new IPFORWARDROW().
		/// </summary>
		private static int getWirelessEthernetInfo(ref IPFORWARDROW[] ipfRow, ref IPFORWARDROW ethernetCard, ref IPFORWARDROW wireLessCard)
		{
			int lRetval = 0;
			string wlanGuid=String.Empty;
			string guidstring = String.Empty;
			IP_ADAPTER_INFO currAdapterInfo;

			// This method gets the wlan interface guid
			int lWlanRetval = getWLANinterface(out wlanGuid);
			
			// The first call has room for one adapter. With more adapters the call returns 111 and
			// writes the required size into dwOutBufLen.
			long dwOutBufLen = Marshal.SizeOf(typeof(IP_ADAPTER_INFO));

			IntPtr adapterInfo = Marshal.AllocHGlobal(new System.IntPtr(dwOutBufLen));
			lRetval = GetAdaptersInfo(adapterInfo, ref dwOutBufLen);
			if(lRetval == ERROR_BUFFER_OVERFLOW)
			{
				// The reallocated block replaces adapterInfo, so the frees below release the
				// larger block.
				adapterInfo = Marshal.ReAllocHGlobal(adapterInfo,new System.IntPtr(dwOutBufLen));
				lRetval = GetAdaptersInfo(adapterInfo, ref dwOutBufLen);
				if(lRetval!=ERROR_SUCCESS)
				{
					Console.WriteLine("MMInetInteropDll::getWirelessEthernetInfo :-Unable to allocate memory for adapter information.");
					Marshal.FreeHGlobal(adapterInfo);
					return lRetval;
				}
			}

			if(lRetval==ERROR_SUCCESS)
			{

				IntPtr ptr = adapterInfo;
				

				// Error checking.
				if (adapterInfo == System.IntPtr.Zero)
				{ 
					Console.Write("MMInetInteropDll::getWirelessEthernetInfo : No Interfaces Present in GetAdaptersInfo\n.");
					return lRetval;
				} 

				bool isethcardset = false;
				bool iswlancardset = false;


				// The list is read node by node through Next until it reaches zero.
				do 
				{
					// Map it to a strongly typed structure.
					currAdapterInfo = (IP_ADAPTER_INFO)Marshal.PtrToStructure(ptr, typeof(IP_ADAPTER_INFO));

					// match respective card
					if(isethcardset==true && iswlancardset ==true)
					{
						break;
					}

					// Find which card's row is there in IPv4 route entries
					foreach(IPFORWARDROW r in ipfRow) 
					{
						// A route row belongs to the adapter whose Index equals the row's
						// dwForwardIfIndex.
						if(r.dwForwardIfIndex == currAdapterInfo.Index)
						{
							if(currAdapterInfo.Type==Win32Interop.MIB_IF_TYPE_IEEE80211)
							{
								wireLessCard = r;
								iswlancardset = true;
								break;
							}
							else if(currAdapterInfo.Type== Win32Interop.MIB_IF_TYPE_ETHERNET)
							{
								// This is added because, some virtual interface e.g. VMware or net meeting shared adapter is also sometime treated as MIB_IF_TYPE_ETHERNET
								// This makes sure we match WLAN adapter guid with adapter guid of manged api enumeration and accordingly set the architecture.
								if(lWlanRetval!=1 &&!string.IsNullOrEmpty(wlanGuid))
								{
									string adapdesc = currAdapterInfo.AdapterName;
									guidstring = wlanGuid.Substring(0,adapdesc.Length);
									if(String.Compare(guidstring, currAdapterInfo.AdapterName,true)==0)
									{
										wireLessCard = r;
										iswlancardset= true;
										break;
									}
								}
								// This is the actual ethernet
								ethernetCard = r;
								isethcardset = true;
								break;
							}
						// only hanlding iwlan and ethernet right now
						}
					}// end of foreach loop

					// Next node.
					ptr = currAdapterInfo.Next;

				}while (ptr != System.IntPtr.Zero);// end of do-while

				Marshal.FreeHGlobal(adapterInfo);
			}
			else
			{
				// Release the memory.
				Marshal.FreeHGlobal(adapterInfo);
			}
			return lRetval;
		}

		/// <summary>
		/// This method does the heavy lifting of setting 
		/// wireless 0.0.0.0 entry with higher value than ethernet 
		/// 0.0.0.0 entry in path routing table.
		///
		///  This method is invoked when consumer calls Api to reset the internet to wireless. 
		/// </summary>
		/// <returns></returns>
		public static int setWireLessInternet()
		{
			int lresult=0;
			IPFORWARDROW[] IPv4Rows = new IPFORWARDROW[0];
			lresult = getDestZeroRowforIpv4(ref IPv4Rows);
			// A nonzero result from the table read is returned as is.
			if(lresult==ERROR_SUCCESS)
			{
				// This implies there is no route entry with 0.xxx.xxx.xxx
				if(IPv4Rows!=null && IPv4Rows.Length<=0)
				{
					Console.WriteLine("MMInetInteropDll::setWireLessInternet :- IPv4 route table does not contain dest 0.\n");
					return ERROR_GEN_FAILURE;
				}
				else if(IPv4Rows.Length==1)
				{
					Console.WriteLine("MMInetInteropDll::setWireLessInternet :- IPv4 route table has only one network which has dest 0.\n");
					return ERROR_GEN_FAILURE;
				}

				IPFORWARDROW EthernetCard = new IPFORWARDROW();
				IPFORWARDROW WireLessCard = new IPFORWARDROW();
				// This method does the matching of route table entries with LAN and WLAN adapters
				lresult = getWirelessEthernetInfo(ref IPv4Rows,ref EthernetCard,ref WireLessCard);
				if(lresult == ERROR_SUCCESS)
				{   
					// Both metrics are set to 50 even when only one is below it, so a low metric
					// never keeps its relative order.
					if(WireLessCard.dwForwardMetric1 < 50 || EthernetCard.dwForwardMetric1 < 50)
					{
						// Values are default value for New Network connections, 
						// default value for IPv4 =20, default value for IPv6 =50
						// Most common case is IPv4(20) and IPv6(50)
						// If either is below 50, set both interfaces to 50.
							// not in spec , but we use default v 50 as it is important for sorting
							WireLessCard.dwForwardMetric1 = 50;
							EthernetCard.dwForwardMetric1 = 50;
					}
					// This method does the reorder of values so that WLAN is always higher than Ethernet ro0uteid
					if(EthernetCard.dwForwardMetric1 <= WireLessCard.dwForwardMetric1)
					{
						// This is added for -similar IPv4 metric


						// Example : If you set matric value -50 for both, routing table show
						// 20 			- IPv4 
						// 50			- IPv6
						//
						// WireLess card may show +30 but this implies for IPv6 only. Below connection table
						// will show 50 and not 80.
						// Other cards will show +50. To many cards are required to test this.
						// This did not strictly caused a problem as you would anyhow
						// be using IP over IPv4.
						// This code will differentiate for similar metric values.
						//
						if(WireLessCard.dwForwardMetric1==EthernetCard.dwForwardMetric1)
						{
							// Equal metrics would swap into equal values. Adding 25 first makes
							// the swapped result differ: 50 and 50 become Ethernet 75 and wireless
							// 50.
							WireLessCard.dwForwardMetric1 = (WireLessCard.dwForwardMetric1 +25);
						}

						// After the swap the wireless card holds the smaller of the two metrics.
						int temp = EthernetCard.dwForwardMetric1;
						EthernetCard.dwForwardMetric1 = WireLessCard.dwForwardMetric1;
						WireLessCard.dwForwardMetric1 = temp;

						IntPtr IpfrowPtrEth = System.IntPtr.Zero;
						IpfrowPtrEth = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(IPFORWARDROW)));
						Marshal.StructureToPtr(EthernetCard,IpfrowPtrEth,true);
						if(IpfrowPtrEth == System.IntPtr.Zero)
						{
							Console.WriteLine("MMInetInteropDll::setWireLessInternet :- Marshal.StructureToPtr failed to alocate pointer");
							return lresult;
						}
						//
						//Set new metric value for ethernet card
						//
						lresult = SetIpForwardEntry(IpfrowPtrEth);
						if(ERROR_SUCCESS!=lresult)
						{
							Console.WriteLine("MMInetInteropDll::setWireLessInternet :- Unable to change route metric for ethernet card (SetIpForwardEntry failed)\n.");
							Marshal.FreeHGlobal(IpfrowPtrEth);
							return lresult;
						} 

						IntPtr IpfrowPtrWLAN =System.IntPtr.Zero;
						IpfrowPtrWLAN = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(IPFORWARDROW)));
						Marshal.StructureToPtr(WireLessCard,IpfrowPtrWLAN,true);
						if(IpfrowPtrWLAN == System.IntPtr.Zero)
						{
							Console.WriteLine("MMInetInteropDll::setWireLessInternet :- Marshal.StructureToPtr failed to alocate pointer");
							return lresult;
						}
						//
						//Set new metric value for wireless  card
						//
						lresult = SetIpForwardEntry(IpfrowPtrWLAN);
						if(ERROR_SUCCESS!=lresult)
						{
							Console.WriteLine("MMInetInteropDll::setWireLessInternet :- Unable to change route metric for wireless card\n.");
							Marshal.FreeHGlobal(IpfrowPtrWLAN);
							Marshal.FreeHGlobal(IpfrowPtrEth);
							return lresult;
						} 

						// Windows need some time to set new route entry in Connection Table (ncpa.cpl)
						System.Threading.Thread.Sleep(1000);
						Marshal.FreeHGlobal(IpfrowPtrWLAN);
						Marshal.FreeHGlobal(IpfrowPtrEth);
					}
				}
			}
			return lresult;
		}
		/// <summary>
		/// This method does the heavy lifting of setting 
		/// WLAN 0.0.0.0 entry with higher value than Ethernet 
		/// 0.0.0.0 entry in path routing table.
		///
		///  This is used when user calls Api to reset the internet to Ethernet. 
		/// </summary>
		/// <returns></returns>
		public static int setEthernetInternet()
		{
			int lresult=0;
			IPFORWARDROW[] IPv4Rows = new IPFORWARDROW[0];
			if((lresult = getDestZeroRowforIpv4(ref IPv4Rows))== ERROR_SUCCESS)
			{
				// This implies there is no route entry with 0.xxx.xxx.xxx
				if(IPv4Rows.Length<=0)
				{
					Console.WriteLine("MMInetInteropDll::setEthernetInternet :- IPv4 route table does not contain dest 0.\n");
					return ERROR_GEN_FAILURE;
				}
				else if(IPv4Rows.Length==1)
				{
					Console.WriteLine("MMInetInteropDll::setEthernetInternet :- IPv4 route table has only one network which has dest 0.\n");
					return ERROR_GEN_FAILURE;
				}

				IPFORWARDROW EthernetCard = new IPFORWARDROW();
				IPFORWARDROW WireLessCard = new IPFORWARDROW();
				// This method does the matching of route table entries with LAN and WLAN adapters
				if((lresult = getWirelessEthernetInfo(ref IPv4Rows,ref EthernetCard,ref WireLessCard))==ERROR_SUCCESS)
				{
					// Same rule as the wireless path: both metrics become 50 if either is below
					// 50.
					if(WireLessCard.dwForwardMetric1 < 50 || EthernetCard.dwForwardMetric1 < 50)
					{
						// Values are default value for New Network connections, 
						// default value for IPv4 =20, default value for IPv6 =50
						// Most common case is IPv4(20) and IPv6(50)
						// If either is below 50, set both interfaces to 50.
							// not in spec , but we use default v 50 as it is important for sorting
							WireLessCard.dwForwardMetric1 = 50;
							EthernetCard.dwForwardMetric1 = 50;
					}
					// This method does the reorder of values so that Ethernet is always higher than WLAN routeid
					if(WireLessCard.dwForwardMetric1 <= EthernetCard.dwForwardMetric1)
					{
						// This is added for similar IPv6 metric

						// Example : If you intially set matric value -50 for both ethernet and wireless,
						// routing table will show 20 for wireless and 70 for ethernet entry.
						//
						// If you now set ethrnet interface to metric value -25 routing table will start showing
						// same value - 20 only.
						// This did not strictly caused a problem as you would anyhow
						// be using IP over IPv4.
						// This code will differentiate for similar metric values.
						//
						if(WireLessCard.dwForwardMetric1==EthernetCard.dwForwardMetric1)
						{
							 // Adding 25 breaks a tie before the swap, so wireless ends at 75 and
							 // Ethernet at 50 when both start at 50.
							 EthernetCard.dwForwardMetric1 = (EthernetCard.dwForwardMetric1 +25);
						}
						// After the swap the Ethernet card holds the smaller of the two metrics.
						int temp = WireLessCard.dwForwardMetric1;
						WireLessCard.dwForwardMetric1 = EthernetCard.dwForwardMetric1;
						EthernetCard.dwForwardMetric1 = temp;

						IntPtr IpfrowPtrEth = System.IntPtr.Zero;
						IpfrowPtrEth = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(IPFORWARDROW)));
						Marshal.StructureToPtr(EthernetCard,IpfrowPtrEth,true);
						if(IpfrowPtrEth == System.IntPtr.Zero)
						{
							Console.WriteLine("MMInetInteropDll::setEthernetInternet :- Marshal.StructureToPtr failed to alocate pointer");
							return lresult;
						}
						//
						//Set new metric value for ethernet card
						//
						lresult = SetIpForwardEntry(IpfrowPtrEth);
						if(ERROR_SUCCESS!=lresult)
						{
							Console.WriteLine("MMInetInteropDll::setEthernetInternet :- Unable to change route metric for ethernet card\n.");
							Marshal.FreeHGlobal(IpfrowPtrEth);
							return lresult;
						} 

						IntPtr IpfrowPtrWLAN =System.IntPtr.Zero;
						IpfrowPtrWLAN = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(IPFORWARDROW)));
						Marshal.StructureToPtr(WireLessCard,IpfrowPtrWLAN,true);
						if(IpfrowPtrWLAN == System.IntPtr.Zero)
						{
							Console.WriteLine("MMInetInteropDll::setEthernetInternet :- Marshal.StructureToPtr failed to alocate pointer");
							return lresult;
						}
						//
						//Set new metric value for wireless  card
						//
						lresult = SetIpForwardEntry(IpfrowPtrWLAN);
						if(ERROR_SUCCESS!=lresult)
						{
							Console.WriteLine("MMInetInteropDll::setEthernetInternet :- Unable to change route metric for wireless card\n.");
							Marshal.FreeHGlobal(IpfrowPtrWLAN);
							Marshal.FreeHGlobal(IpfrowPtrEth);
							return lresult;
						}

						// Windows need some time to set new route entry in Connection Table (ncpa.cpl)
						System.Threading.Thread.Sleep(1000);
						Marshal.FreeHGlobal(IpfrowPtrWLAN);
						Marshal.FreeHGlobal(IpfrowPtrEth);
					}
				}
			}
			return lresult;
		}

		/// <summary>
		/// This method gets user set ethernet and wireless value and return the same.
		/// Example 
		/// ethernetmaticvalue = 7 and wirelessmetricvalue = 16
		/// return success, ethernetmaticvalue = 7 and wirelessmetricvalue = 16
		/// </summary>
		/// <param name="ethernetMetricValue">route entry ethernet matric value</param>
		/// <param name="wirelessMetricValue">route entry wireless matric value</param>
		/// <returns>win32 error code</returns> 
		public static int getDefaultMetricValue(ref int ethernetMetricValue, ref int wirelessMetricValue)
		{
			int lresult=0;
			IPFORWARDROW[] IPv4ForwardCol = new IPFORWARDROW[0];
			if((lresult = getDestZeroRowforIpv4(ref IPv4ForwardCol))== ERROR_SUCCESS)
			{

				// Fewer than two routes returns ERROR_GEN_FAILURE and leaves both refs unchanged.
				if(IPv4ForwardCol!=null && IPv4ForwardCol.Length<=0)
				{
					Console.WriteLine("MMInetInteropDll::setDefaultMatricValue :- IPv4 route table does not contain dest 0.");
					return ERROR_GEN_FAILURE;
				}
				else if(IPv4ForwardCol.Length==1)
				{
					Console.WriteLine("MMInetInteropDll::setDefaultMatricValue :- IPv4 route table has only one network which has dest 0.");
					return ERROR_GEN_FAILURE;
				}

				IPFORWARDROW EthernetCard = new IPFORWARDROW();
				IPFORWARDROW WireLessCard = new IPFORWARDROW();
				// This method does the matching of route table entries with LAN and WLAN adapters
				if((lresult = getWirelessEthernetInfo(ref IPv4ForwardCol,ref EthernetCard,ref WireLessCard))==ERROR_SUCCESS)
				{
					ethernetMetricValue = EthernetCard.dwForwardMetric1;
					wirelessMetricValue = WireLessCard.dwForwardMetric1;
				}
			}
			return lresult;
		}
		/// <summary>
		/// This method which takes user set ethernet and wireless value and set the same.
		/// Example 
		/// ethernetmaticvalue = 7 and wirelessmetricvalue = 16
		/// return success, ethernetmaticvalue = 7 and wirelessmetricvalue = 16
		/// </summary>
		/// <param name="ethernetMetricValue">route entry ethernet matric value</param>
		/// <param name="wirelessMetricValue">route entry wireless matric value</param>
		/// <returns>win32 error code</returns> 
		public static int setDefaultMetricValue(int ethernetMetricValue, int wirelessMetricValue)
		{
			int lresult=0;
			IPFORWARDROW[] IPv4ForwardCol = new IPFORWARDROW[0];
			if((lresult = getDestZeroRowforIpv4(ref IPv4ForwardCol))== ERROR_SUCCESS)
			{
				if(IPv4ForwardCol!=null && IPv4ForwardCol.Length<=0)
				{
					Console.WriteLine("MMInetInteropDll::setDefaultMatricValue :- IPv4 route table does not contain dest 0.");
					return ERROR_GEN_FAILURE;
				}
				else if(IPv4ForwardCol.Length==1)
				{
					Console.WriteLine("MMInetInteropDll::setDefaultMatricValue :- IPv4 route table has only one network which has dest 0.");
					return ERROR_GEN_FAILURE;
				}

				IPFORWARDROW EthernetCard = new IPFORWARDROW();
				IPFORWARDROW WireLessCard = new IPFORWARDROW();
				// This method does the matching of route table entries with LAN and WLAN adapters
				if((lresult = getWirelessEthernetInfo(ref IPv4ForwardCol,ref EthernetCard,ref WireLessCard))==ERROR_SUCCESS)
				{
					// Only Metric1 is replaced. The other fields of the row identify the route
					// being updated.
					EthernetCard.dwForwardMetric1 = ethernetMetricValue;
					WireLessCard.dwForwardMetric1 = wirelessMetricValue;

					IntPtr IpfrowPtrWLAN =System.IntPtr.Zero;
					IpfrowPtrWLAN = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(IPFORWARDROW)));
					Marshal.StructureToPtr(WireLessCard,IpfrowPtrWLAN,true);
					lresult = SetIpForwardEntry(IpfrowPtrWLAN);
					// Each native row is freed right after its SetIpForwardEntry call, whether or
					// not the call succeeded.
					Marshal.FreeHGlobal(IpfrowPtrWLAN);
					if(ERROR_SUCCESS!=lresult)
					{
						Console.WriteLine("MMInetInteropDll::setDefaultMatricValue :- Unable to set default route metric for wireless card.");
						return lresult;
					} 
					
					IntPtr IpfrowPtrEth = System.IntPtr.Zero;
					IpfrowPtrEth = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(IPFORWARDROW)));
					Marshal.StructureToPtr(EthernetCard,IpfrowPtrEth,true);
					lresult = SetIpForwardEntry(IpfrowPtrEth);
					Marshal.FreeHGlobal(IpfrowPtrEth);
					if(ERROR_SUCCESS!=lresult)
					{
						Console.WriteLine("MMInetInteropDll::setDefaultMatricValue :- Unable to set default route metric for ethernet card.");
					} 
					
				}
			}
			return lresult;
		}



		#endregion
	}
	#endregion
}
