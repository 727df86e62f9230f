using System;
using System.Runtime.InteropServices;
using BelvoTia.Common.Data;
using BelvoTia.Common.Data.CashDrawers;

namespace BelvoTia.CashDrawers
{
	/// <summary>
	/// Serializable so the drawer can travel inside serialized messages; its JSON type name is
	/// pinned in TypeMetadataMappings.
	/// </summary>
	[Serializable]
	public class MSCashDrawer : ICashDrawer
	{
		// See this for specs on MSDLL: http://www.monster-services.com/pdf/Updated%20MSPOS-DLL%20Functions%20Description.pdf

		public MSCashDrawer(byte id)
		{
			ID = id;
		}

		#region Implementation of ICashDrawer

		/// <summary>
		/// Gets the cash drawer id in the Windows registry
		/// </summary>
		public byte ID { get; set; }


		/// <summary>
		/// Returns the status of the cash drawer
		/// </summary>
		/// <returns>Cash Drawer's status: 'Open', 'Closed', or 'Offline'</returns>
		public CashDrawerStatus GetDrawerStatus()
		{
			// Grab the handle of the cash drawer
			int deviceHandle = GetDrawerHandle(ID);
			// Get the cash drawer's current status
			short resultCode = GetDrawerStatus(deviceHandle);
			// Only codes 1 and 2 count as a known state. Any other code, including the 0 the DLL
			// returns on a failed send, is reported as Offline rather than thrown.
			CashDrawerStatus status;
			switch (resultCode)
			{
				// The DLL returns 1 for a closed drawer.
				case 1:
				{
					status = CashDrawerStatus.Closed;
					break;
				}
				case 2:
				{
					status = CashDrawerStatus.Open;
					break;
				}
				default:
				{
					status = CashDrawerStatus.Offline;
					break;
				}
			}
			// Release the registered handle of the cash drawer
			ReleaseDrawerHandle(deviceHandle);
			return status;
		}


		/// <summary>
		/// Opens cash drawer
		/// </summary>
		/// <returns>True if the drawer was opened, false if it stayed closed or the message could not be sent. Throws on an unknown code.</returns>
		public bool OpenDrawer()
		{
			// Grab the handle of the cash drawer
			var deviceHandle = GetDrawerHandle(ID);
			// Tell the drawer to open
			short resultCode = OpenDrawer(deviceHandle);
			// Unlike GetDrawerStatus, an unknown code here throws instead of being mapped to a
			// safe value.
			bool isOpened;
			switch (resultCode)
			{
				// 0 means the open message could not be sent; 1 means the drawer is still closed.
				case 0:
				case 1:
				{
					isOpened = false;
					break;
				}
				case 2:
				{
					isOpened = true;
					break;
				}
				// Code 3 is also treated as opened, although the import's own doc lists only 0, 1
				// and 2.
				case 3:
				{
					isOpened = true;
					break;
				}
				default:
				{
					// Release the registered handle of the cash drawer
					ReleaseDrawerHandle(deviceHandle);
					throw new ApplicationException("Unknown code sent to cash drawer.");
				}
			}
			// Release the registered handle of the cash drawer
			ReleaseDrawerHandle(deviceHandle);
			return isOpened;
		}

		#endregion

		#region Unmanaged Code

		/// <summary>
		/// This method obtains the handle to the cash drawer that you intend opening. This method will load a
		/// controlling DLL for your device. In bypass mode will not load anything in the system. This function can be
		/// omitted if you are using the Windows Registry solution.
		/// </summary>
		/// <param name="drawerNumber">Value of the first byte of the port position of cash drawer intended. Method will
		/// return the handle of the log object, -1 if failed and will return -2 if the object was loaded already</param>
		/// <returns>Integer value, different from zero and -1, 0 indicates error on the execution</returns>
		[DllImport("MSPOS_USB.Dll")]
		static extern int GetDrawerHandle(byte drawerNumber);


		/// <summary>
		/// This method opens the cash drawer. It requires the drawer's device handle. This function can be omitted if
		/// you are using the Windows Registry solution.
		/// </summary>
		/// <param name="deviceHandle">Device handle previously defined by GetDrawerHandle method</param>
		/// <returns>Returns 1 if drawer is closed, returns 2 if drawer is open and returns 0 if failed</returns>
		[DllImport("MSPOS_USB.Dll")]
		static extern short OpenDrawer(int deviceHandle);


		/// <summary>
		/// This method returns the current status of a cash drawer.
		/// </summary>
		/// <param name="deviceHandle">Device handle previously defined by GetDrawerHandle method</param>
		/// <returns>1 if drawer is closed. 2 if drawer is open. 0 if failed to send message.</returns>
		[DllImport("MSPOS_USB.Dll")]
		static extern short GetDrawerStatus(int deviceHandle);


		/// <summary>
		/// This method must be called after all interactions with the cash drawer are finished, this is important to
		/// release the device. This function can be omitted if you are using the Windows Registry solution.
		/// </summary>
		/// <param name="deviceHandle">Device handle previously defined by GetDrawerHandle method</param>
		/// <returns>1 if drawer is released and added to the pool of available devices. 2 if the device to be released
		/// is not found.</returns>
		[DllImport("MSPOS_USB.Dll")]
		static extern short ReleaseDrawerHandle(int deviceHandle);

		#endregion

	}
}
