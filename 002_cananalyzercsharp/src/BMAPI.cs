using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

public enum BM_TerminalResistorTypeDef
{
    BM_TRESISTOR_AUTO       = 0,    // this is the default
    BM_TRESISTOR_60         = 60,   // both resistors
    BM_TRESISTOR_120        = 120,  // 1 resistor
    BM_TRESISTOR_PULLUP_1K  = 1000, // pullup
    BM_TRESISTOR_DISABLED   = 65535,
};

/// <summary>
/// Data type held in the 4-bit type field of BM_DataHeaderTypeDef.
/// </summary>
public enum BM_DataTypeTypeDef
{
    BM_CAN_DATA = 1,
};

/// <summary>
/// Id of the message that a TX task sends.
/// </summary>
[StructLayout(LayoutKind.Sequential)]
public struct BM_TxTaskIdTypeDef
{
    public UInt32 id;
};

/// <summary>
/// Field order and types must match the native library's layout; reordering or resizing any field
/// shifts every later offset.
/// </summary>
[StructLayout(LayoutKind.Sequential)]
public struct BM_TxTaskTypeDef
{
    public byte type;
    public byte version;
    public byte flags;
    public byte length;
    public byte length_msb;
    public byte reserved;
    public UInt16 cycle;
    public UInt16 nrounds;
    public UInt16 nmessages;
    public BM_TxTaskIdTypeDef id;
    /// <summary>
    /// Allocate each fixed array with exactly its SizeConst length before marshaling, or marshaling
    /// fails.
    /// </summary>
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
    public byte[] pattern;
    public Byte e2e;
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 15)]
    public Byte[] e2e_reserved;
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
    public byte[] payload;
};
