/*
 * Declares the P/Invoke bindings to dshdr2.dll: a message record laid out in field order, the item
 * codes, and static imports bound to decorated export names. Callers start the driver, then a
 * port, then a device, and send only once the device is ready; the tests see -2 for a port started
 * before the driver and -11 for a request sent before the link is up. A message body is built with
 * D_InitItemPut and then one D_PutItem per item, in a buffer the caller owns. It is sent with
 * D_SendRequest or D_SendResponse and taken in with D_PollDevice or D_Receive.
 */
using System;
using System.Runtime.InteropServices;

namespace dshdr2Sample
{
    /// <summary>
    /// The message record of dshdr2.dll, in the field order and types of dshdr2.vb's DSHMSG.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct DSHMSG
    {
        /// <summary>
        /// Sequential layout keeps these fields in their declared order when the record is passed
        /// by ref. The tests put the stream number here and the function number in the next field,
        /// for example 6 and 11 for S6F11.
        /// </summary>
        public uint stream;
        public uint function;
        /// <summary>
        /// The tests set this to 1 on a request and to 0 on the reply they pass to D_SendResponse.
        /// </summary>
        public uint wbit;
        /// <summary>
        /// The tests set this to the allocated size of buffer before putting items, for example
        /// 60100 for a 60000-byte body.
        /// </summary>
        public int length;
        /// <summary>
        /// Memory the caller allocates and frees itself. IntPtr follows the process's pointer
        /// width, so the record's size depends on bitness.
        /// </summary>
        public IntPtr buffer;
        public int errorx;
        public int next;
        public IntPtr txtp;
        public int txtc;
        public int work;
        public int work2;
    }

    /// <summary>
    /// Holds only the item-code enum. The imported calls are on dshdr2, a separate class whose name
    /// differs only in letter case.
    /// </summary>
    public class DSHDR2
    {
        /// <summary>
        /// The item codes of dshdr2.vb (ITEM_), and T_STOP its end code (ICODE_END).
        /// </summary>
        public enum ITEM_TYPE
        {
            /// <summary>
            /// Codes are cast to int for the icode argument. With T_L the size argument is the
            /// number of child items and no data pointer is needed: the tests put a list of 15 with
            /// IntPtr.Zero.
            /// </summary>
            T_L = 0,
            T_B = 8,
            T_BOOL = 9,
            T_A = 16,
            T_J = 17,
            T_I8 = 24,
            T_I1 = 25,
            T_I2 = 26,
            T_I4 = 28,
            T_F8 = 32,
            T_F4 = 36,
            T_U8 = 40,
            T_U1 = 41,
            T_U2 = 42,
            T_U4 = 44,
            T_STOP = 61,
        }
    }

    /// <summary>
    /// The calls of dshdr2.dll that formMain makes, bound to the same decorated exports as
    /// dshdr2.vb.
    /// </summary>
    public class dshdr2
    {
        /// <summary>
        /// Every import below names this one file, so all of them bind to the same loaded library.
        /// </summary>
        private const string DLL = "dshdr2.dll";

        /// <summary>
        /// The suffix after @ is the byte count of the arguments, here one 4-byte pointer.
        /// CharSet.Ansi passes ConfigFile as a null-terminated ANSI string. A second start while
        /// the driver is running returns -3 in the tests.
        /// </summary>
        [DllImport(DLL, EntryPoint = "_D_StartDriver@4", CharSet = CharSet.Ansi)]
        public static extern int D_StartDriver(string ConfigFile);
        [DllImport(DLL, EntryPoint = "_D_StopDriver@0")]
        public static extern int D_StopDriver();
        [DllImport(DLL, EntryPoint = "_D_StartPort@4")]
        public static extern int D_StartPort(int ptno);
        [DllImport(DLL, EntryPoint = "_D_StopPort@4")]
        public static extern int D_StopPort(int ptno);
        [DllImport(DLL, EntryPoint = "_D_StartDevice@4")]
        public static extern int D_StartDevice(int dvno);
        [DllImport(DLL, EntryPoint = "_D_StopDevice@4")]
        public static extern int D_StopDevice(int dvno);
        [DllImport(DLL, EntryPoint = "_D_CheckReady@4")]
        public static extern int D_CheckReady(int dvno);

        /// <summary>
        /// trid is written by the library. The tests later pass that value to D_FreeTrid, and the
        /// free-trid count drops by one while the request waits.
        /// </summary>
        [DllImport(DLL, EntryPoint = "_D_SendRequest@12")]
        public static extern int D_SendRequest(int dvno, ref DSHMSG msg, ref int trid);
        /// <summary>
        /// trid must be the id that D_PollDevice wrote when the request arrived; the tests answer
        /// with exactly that value.
        /// </summary>
        [DllImport(DLL, EntryPoint = "_D_SendResponse@8")]
        public static extern int D_SendResponse(ref DSHMSG msg, int trid);
        [DllImport(DLL, EntryPoint = "_D_Receive@8")]
        public static extern int D_Receive(int trid, ref DSHMSG msg);
        /// <summary>
        /// Fills msg and trid when a message is waiting. The tests treat a return of 1 as a request
        /// taken and 2 as the reply to their own request.
        /// </summary>
        [DllImport(DLL, EntryPoint = "_D_PollDevice@12")]
        public static extern int D_PollDevice(int dvno, ref DSHMSG msg, ref int trid);
        [DllImport(DLL, EntryPoint = "_D_FreeTrid@4")]
        public static extern int D_FreeTrid(int trid);

        /// <summary>
        /// Must precede the first D_PutItem on a message. The tests call it right after setting
        /// buffer and length.
        /// </summary>
        [DllImport(DLL, EntryPoint = "_D_InitItemPut@4")]
        public static extern int D_InitItemPut(ref DSHMSG msg);
        /// <summary>
        /// size counts items, not bytes: the tests pass 1 for a 2-byte I2 value and 60000 for 60000
        /// bytes of B. data is read only during the call.
        /// </summary>
        [DllImport(DLL, EntryPoint = "_D_PutItem@16")]
        public static extern int D_PutItem(ref DSHMSG msg, int icode, IntPtr data, int size);
        /// <summary>
        /// Same export. The string is marshalled as a temporary ANSI copy, so size alone decides
        /// how many characters are put.
        /// </summary>
        [DllImport(DLL, EntryPoint = "_D_PutItem@16", CharSet = CharSet.Ansi)]
        public static extern int D_PutItem_A(ref DSHMSG msg, int icode, string data, int size);
        /// <summary>
        /// Passing an array's first element by ref hands over its address for the length of the
        /// call only.
        /// </summary>
        [DllImport(DLL, EntryPoint = "_D_PutItem@16")]
        public static extern int D_PutItem_B(ref DSHMSG msg, int icode, ref byte data, int size);
        [DllImport(DLL, EntryPoint = "_D_PutItem@16")]
        public static extern int D_PutItem_I4(ref DSHMSG msg, int icode, ref int data, int size);
        [DllImport(DLL, EntryPoint = "_D_PutItem@16")]
        public static extern int D_PutItem_U4(ref DSHMSG msg, int icode, ref uint data, int size);

        [DllImport(DLL, EntryPoint = "_D_InitItemGet@4")]
        public static extern int D_InitItemGet(ref DSHMSG msg);
        [DllImport(DLL, EntryPoint = "_D_GetItemSize@12")]
        public static extern int D_GetItemSize(ref DSHMSG msg, int icode, int maxcount);
        [DllImport(DLL, EntryPoint = "_D_GetItem@16")]
        public static extern int D_GetItem(ref DSHMSG msg, int icode, IntPtr data, int size);
        [DllImport(DLL, EntryPoint = "_D_GetItem@16")]
        public static extern int D_GetItem_B(ref DSHMSG msg, int icode, ref byte data, int size);
        /// <summary>
        /// D_GetItem_B, D_GetItem_BOOL and D_GetItem_U1 share one signature and export; only the
        /// name shows which item type the caller expects.
        /// </summary>
        [DllImport(DLL, EntryPoint = "_D_GetItem@16")]
        public static extern int D_GetItem_BOOL(ref DSHMSG msg, int icode, ref byte data, int size);
        [DllImport(DLL, EntryPoint = "_D_GetItem@16")]
        public static extern int D_GetItem_I1(ref DSHMSG msg, int icode, ref sbyte data, int size);
        [DllImport(DLL, EntryPoint = "_D_GetItem@16")]
        public static extern int D_GetItem_I2(ref DSHMSG msg, int icode, ref short data, int size);
        [DllImport(DLL, EntryPoint = "_D_GetItem@16")]
        public static extern int D_GetItem_I4(ref DSHMSG msg, int icode, ref int data, int size);
        [DllImport(DLL, EntryPoint = "_D_GetItem@16")]
        public static extern int D_GetItem_I8(ref DSHMSG msg, int icode, ref long data, int size);
        [DllImport(DLL, EntryPoint = "_D_GetItem@16")]
        public static extern int D_GetItem_U1(ref DSHMSG msg, int icode, ref byte data, int size);
        [DllImport(DLL, EntryPoint = "_D_GetItem@16")]
        public static extern int D_GetItem_U2(ref DSHMSG msg, int icode, ref ushort data, int size);
        [DllImport(DLL, EntryPoint = "_D_GetItem@16")]
        public static extern int D_GetItem_U4(ref DSHMSG msg, int icode, ref uint data, int size);
        [DllImport(DLL, EntryPoint = "_D_GetItem@16")]
        public static extern int D_GetItem_U8(ref DSHMSG msg, int icode, ref ulong data, int size);
        [DllImport(DLL, EntryPoint = "_D_GetItem@16")]
        public static extern int D_GetItem_F4(ref DSHMSG msg, int icode, ref float data, int size);
        [DllImport(DLL, EntryPoint = "_D_GetItem@16")]
        public static extern int D_GetItem_F8(ref DSHMSG msg, int icode, ref double data, int size);

        /// <summary>
        /// item_info selects what is asked for, and the answer is written through value.
        /// </summary>
        [DllImport(DLL, EntryPoint = "_D_GetDebugInfo@8")]
        public static extern int D_GetDebugInfo_trid(int item_info, ref int value);
        /// <summary>
        /// Writes into a buffer the caller allocates and frees; nothing is returned.
        /// </summary>
        [DllImport(DLL, EntryPoint = "_D_GetSerialNo@4")]
        public static extern void D_GetSerialNo(IntPtr buff);
    }
}
