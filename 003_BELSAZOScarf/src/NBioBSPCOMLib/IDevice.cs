/*
 * COM interop view of a device: an ErrorCode property, plus Open and Close calls that take a
 * device ID. ComImport with TypeIdentifier marks an embedded interop type, matched to the COM side
 * by its Guid.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace NBioBSPCOMLib
{
    /// <summary>
    /// The Guid and DispId values must match the COM type library for calls to bind.
    /// </summary>
    [ComImport]
    [Guid("5CE7E823-C269-415A-9F05-7593540AB065")]
    [TypeIdentifier]
    public interface IDevice
    {
        #region Properties

        [DispId(1)]
        int ErrorCode
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [DispId(1)]
            get;
        }

        #endregion

        #region Methods
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(23)]
        void Open(int nDeviceID);

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(24)]
        void Close(int nDeviceID); 
        #endregion
    }
}
