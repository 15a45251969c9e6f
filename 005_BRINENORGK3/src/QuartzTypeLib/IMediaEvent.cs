/*
 * Declares the DirectShow IMediaEvent COM interface by its GUID, exposing only WaitForCompletion,
 * which waits up to msTimeout milliseconds and returns an event code.
 */
using System;

namespace QuartzTypeLib {
	[System.Runtime.InteropServices.Guid("56a868b6-0ad4-11ce-b03a-0020af0ba770")]
	[System.Runtime.InteropServices.ComImport]
	[System.Runtime.InteropServices.TypeIdentifier]
	public interface IMediaEvent {
		[System.Runtime.InteropServices.DispId(0x60020002)]
		void WaitForCompletion([System.Runtime.InteropServices.In] int msTimeout, out int pEvCode);
	}
}
