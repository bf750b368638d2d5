/*
 * Imports the Windows shell COM interface IAsyncOperation by its interface ID. Because calls bind
 * by vtable slot, the methods must stay in this order.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    [ComImport, Guid("3D8B0590-F691-11d2-8EA9-006097DF5BD4"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IAsyncOperation
    {
        /// <summary>
        /// BOOL values travel as int, where any nonzero value means true.
        /// </summary>
        void SetAsyncMode([In] int fDoOpAsync);
        void GetAsyncMode(out int pfIsOpAsync);
        void StartOperation([In] IBindCtx pbcReserved);
        void InOperation(out int pfInAsyncOp);
        void EndOperation([In] int hResult,
            [In] IBindCtx pbcReserved,
            [In] uint dwEffects);
    }
}
