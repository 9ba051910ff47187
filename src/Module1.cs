/*
 * Declares native entry points for decryption, checksums, field descriptors, template lists,
 * databases and device control, and adds thin managed wrappers around the device calls. Each
 * wrapper takes an ididemia.MsoSdk pointer, reads its first pointer-sized field as a
 * C_MORPHO_Device pointer and forwards to the native function, so that field must already hold a
 * constructed device. Open connects and then either applies or clears privacy mode. Close clears
 * privacy mode before disconnecting. Results are int codes, with 0 taken as success;
 * IsConnectionError and FormatUnknownError help classify and describe the others.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;

internal unsafe partial class Module1
{
	/// <summary>
	/// Uses the C calling convention with SetLastError enabled, as do all the imports below. Output
	/// comes back through the last two parameters, a length written into a uint and a buffer
	/// pointer written into a byte pointer.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int MSOSECU_decrypt_aes128_cbc(uint p0, byte* p1, uint p2, byte* p3, byte* p4, byte p5, uint* p6, byte** p7);

	/// <summary>
	/// Same parameter layout as the AES-128 variant, so callers can switch between the two by key
	/// size without changing how they handle the output.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int MSOSECU_decrypt_aes256_cbc(uint p0, byte* p1, uint p2, byte* p3, byte* p4, byte p5, uint* p6, byte** p7);

	/// <summary>
	/// The result is written through the final uint pointer; the int return value is a status code,
	/// not the checksum.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int MSOSECU_computeCRC32(uint p0, byte* p1, uint p2, uint p3, byte p4, byte p5, uint p6, uint* p7);

	/// <summary>
	/// Takes the address of a buffer pointer, the same byte** type that the decrypt functions fill
	/// in.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int MSOSECU_Free(byte** p0);

	/// <summary>
	/// The descriptor is written in place through the first pointer, which the caller supplies.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int InitFieldDescriptor(C_MORPHO_FieldDescriptor* p0, T_MORPHO_FIELD_ATTRIBUTE p1, ushort p2, byte* p3, uint* p4);

	/// <summary>
	/// Builds the object in storage supplied by the caller and returns a pointer; release it with
	/// TemplateListDestruct.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern C_MORPHO_TemplateList* TemplateListConstruct(C_MORPHO_TemplateList* p0);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void TemplateListDestruct(C_MORPHO_TemplateList* p0);

	/// <summary>
	/// The byte argument picks an entry; its type, size, data pointer and two byte values come back
	/// through the out pointers.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int TemplateListGetTemplate(C_MORPHO_TemplateList* p0, byte p1, T_MORPHO_TYPE_TEMPLATE* p2, uint* p3, byte** p4, byte* p5, byte* p6);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void TemplateListSetIsClippedData(C_MORPHO_TemplateList* p0, [MarshalAs(UnmanagedType.U1)] bool p1);

	/// <summary>
	/// Gives back a pointer to an image struct through the double pointer rather than copying the
	/// image.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int TemplateListGetImage(C_MORPHO_TemplateList* p0, byte p1, T_MORPHO_IMAGE** p2);

	/// <summary>
	/// Pairs with whatever built the user object; the storage itself stays with the caller.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void UserDestruct(C_MORPHO_User* p0);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void DatabaseDestruct(C_MORPHO_Database* p0);

	/// <summary>
	/// The int return is a status code; nonzero means the store did not succeed.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int DatabaseStoreTemplate(C_MORPHO_Database* p0, uint p1, byte p2, T_MORPHO_TYPE_TEMPLATE p3, byte p4, byte p5);

	/// <summary>
	/// Which records get removed depends on the deletion-type enum nested in C_MORPHO_Database.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int DatabaseDeleteAll(C_MORPHO_Database* p0, C_MORPHO_Database.T_MORPHO_TYPE_DELETION p1);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int DatabaseGetSize(C_MORPHO_Database* p0, uint* p1);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int DatabaseGetNbIndexes(C_MORPHO_Database* p0, uint* p1);

	/// <summary>
	/// The uint argument chooses an index; its attribute, a ushort and a byte come back through the
	/// pointers.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int DatabaseGetIndexAttributes(C_MORPHO_Database* p0, uint p1, T_MORPHO_FIELD_ATTRIBUTE* p2, ushort* p3, byte* p4);

	/// <summary>
	/// Like TemplateListConstruct, it works on caller-supplied storage. The wrappers below expect
	/// the result to be stored as the first field of an MsoSdk.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern C_MORPHO_Device* DeviceConstruct(C_MORPHO_Device* p0);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void DeviceDestruct(C_MORPHO_Device* p0);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void* DeviceGetContext(C_MORPHO_Device* p0);

	/// <summary>
	/// GetDeviceCount calls this, and the count is written through the pointer.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int GetUsbDevicesNumber(C_MORPHO_Device* device, uint* count);

	/// <summary>
	/// Name and properties come back as pointers to native strings written through the double
	/// pointers.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int GetUsbDeviceInformation(C_MORPHO_Device* device, uint index, sbyte** name, sbyte** properties);

	/// <summary>
	/// Open calls this with a context of null.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int OpenUsbDevice(C_MORPHO_Device* device, sbyte* usbName, uint p2, void* context);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int CloseDevice(C_MORPHO_Device* device);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int LinkDatabase(C_MORPHO_Device* p0, byte* p1, sbyte* p2);

	/// <summary>
	/// Fills a database object supplied by the caller, selected by the byte argument.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int GetDatabase(C_MORPHO_Device* p0, byte p1, C_MORPHO_Database* p2);

	/// <summary>
	/// SetFfdSecurityLevel calls this and passes its int level through unchanged; SetFfdLevel below
	/// is a separate entry point that takes a byte.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int SetSecurityLevel(C_MORPHO_Device* device, int level);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int GetProductName(C_MORPHO_Device* p0, byte* p1, int p2);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int GetSensorStatus(C_MORPHO_Device* p0, [MarshalAs(UnmanagedType.U1)] bool p1, uint p2, byte* p3);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int GetPrivacyMode(C_MORPHO_Device* p0, C_MORPHO_Device.T_DEVICE_PRIVACY_MODE_STATUS* p1);

	/// <summary>
	/// Takes the desired status together with a choice of how the database is handled when the mode
	/// changes.
	/// </summary>
	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int SetPrivacyMode(C_MORPHO_Device* p0, C_MORPHO_Device.T_DEVICE_PRIVACY_MODE_STATUS p1, C_MORPHO_Device.T_DEVICE_PRIVACY_MODE_DB_PROCESSING_CHOICE p2);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int SetPrivacyModeKey(C_MORPHO_Device* p0, byte* p1, uint p2);

	[DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int SetFfdLevel(C_MORPHO_Device* p0, byte p1);

	/// <summary>
	/// Builds a message for a code with no dedicated text, for example -7 becomes "Unknown error
	/// (-7)".
	/// </summary>
	internal static string FormatUnknownError(int code)
	{
		return string.Format("Unknown error ({0})", code);
	}

	/// <summary>
	/// Returns true only for the seven listed negative codes; 0 and every other value give false.
	/// The return is marshalled as a single byte.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsConnectionError(int code)
	{
		return code == -3 || code == -2 || code == -34 || code == -42 || code == -22 || code == -4 || code == -48;
	}

	/// <summary>
	/// The sdk pointer must be non-null, because it is dereferenced before the native call.
	/// </summary>
	internal static int GetDeviceCount(ididemia.MsoSdk* sdk, uint* o_count)
	{
		return GetUsbDevicesNumber(*(C_MORPHO_Device**)sdk, o_count);
	}

	/// <summary>
	/// The index is passed straight through without any range check.
	/// </summary>
	internal static int GetDeviceInfo(ididemia.MsoSdk* sdk, uint index, sbyte** o_name, sbyte** o_props)
	{
		return GetUsbDeviceInformation(*(C_MORPHO_Device**)sdk, index, o_name, o_props);
	}

	/// <summary>
	/// The USB name is passed as a pointer to a string pointer and is dereferenced once. If opening
	/// fails, that code is returned at once and privacy mode is left alone. Otherwise the privacy
	/// step decides the result. For example, an open result of -2 is returned as -2, while a
	/// successful open with privacy set to 1 returns whatever ApplyPrivacyMode returns. If that
	/// step fails, the device is not closed here.
	/// </summary>
	internal static int Open(ididemia.MsoSdk* sdk, sbyte** usbName, byte privacy)
	{
		C_MORPHO_Device* device = *(C_MORPHO_Device**)sdk;
		int result = OpenUsbDevice(device, *usbName, 5000u, null);
		if (result != 0)
		{
			return result;
		}
		if (privacy != 0)
		{
			return ApplyPrivacyMode(sdk);
		}
		return ClearPrivacyMode(sdk);
	}

	/// <summary>
	/// Privacy mode is cleared while the device is still connected, and the device is closed even
	/// if clearing fails. A privacy error takes priority. For example, a privacy result of -5 with
	/// a close result of 0 returns -5, and a privacy result of 0 with a close result of -3 returns
	/// -3.
	/// </summary>
	internal static int Close(ididemia.MsoSdk* sdk)
	{
		int privacyResult = ClearPrivacyMode(sdk);
		int closeResult = CloseDevice(*(C_MORPHO_Device**)sdk);
		if (privacyResult == 0)
		{
			return closeResult;
		}
		return privacyResult;
	}

	/// <summary>
	/// No range check is made, so the caller's value reaches the device as is.
	/// </summary>
	internal static int SetFfdSecurityLevel(ididemia.MsoSdk* sdk, int ffdLevel)
	{
		return SetSecurityLevel(*(C_MORPHO_Device**)sdk, ffdLevel);
	}
}
