using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

/// <summary>
/// Common data message structure tail
/// </summary>
[StructLayout(LayoutKind.Sequential, Pack = 1)]
public struct BM_DataTailTypeDef
{
    public byte type;
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
    public byte[] reserved;
    public UInt16 packetid;
    public UInt16 checksum;
    public UInt32 utctsl;
    public UInt32 utctsh;

    public ulong GetUtcTimestamp()
    {
        // utctsh is the high word; utctsh 1 and utctsl 5 give 0x100000005.
        return ((ulong)utctsh << 32) | utctsl;
    }
}

public struct BM_CanMessageTypeDef
{
    private UInt32 id;
    private UInt32 ctrl;
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
    public byte[] payload;

    public BM_CanMessageTypeDef(UInt32 id = 0, UInt32 DLC = 0, bool IDE = false, bool RTR = false, bool BRS = false, bool FDF = false, bool ESI = false)
    {
        // Extended ids are stored with the top 11 of the 29 bits in bits 0-10 and the low 18 bits
        // in bits 11-28. For example, id 0x40000 is stored as 1 and id 1 as 0x800. GetID reverses
        // this.
        if (IDE)
            this.id = ((id >> 18) & 0x7FF) | ((id & 0x3FFFF) << 11);
        else
            this.id = id & 0x7FF;
        // Control word layout: DLC in bits 0-3, then IDE, RTR, BRS, FDF and ESI in bits 4-8.
        ctrl = (DLC & 0xF);
        if (IDE)
            ctrl |= (1 << 4);
        if (RTR)
            ctrl |= (1 << 5);
        if (BRS)
            ctrl |= (1 << 6);
        if (FDF)
            ctrl |= (1 << 7);
        if (ESI)
            ctrl |= (1 << 8);

        payload = new byte[64];
    }

    /// <summary>
    /// Gets message id.
    /// </summary>
    /// <returns>Message Id</returns>
    public UInt32 GetID()
    {
        // Undoes the split made in the constructor for extended ids.
        if (IsIDE())
            return ((id & 0x7FF) << 18) | ((id >> 11) & 0x3FFFF);
        else
            return (id & 0x7FF);
    }

    /// <summary>
    /// Gets the DLC - the DATA length code.
    /// DLC represents the number of bytes in the payload of the frame.
    /// DLC and number of bytes does not have a bijection relationship. 
    /// Number of payload bytes could be obtained from DLC by "GetLength()" funnction.
    /// </summary>
    /// <returns>Data length code.</returns>
    public UInt32 GetDLC()
    {
        return (ctrl & 0xF);
    }

    /// <summary>
    /// Checks whether the message is extended id message.
    /// </summary>
    /// <returns>Extended Identifyer - True, Standart Identifyer - False</returns>
    public bool IsIDE()
    {
        return (ctrl & (1 << 4)) != 0;
    }

    /// <summary>
    /// Checks whether the message is a remote transmit request.
    /// </summary>
    /// <returns>Remote Transmit Request - True, Normal data message - False</returns>
    public bool IsRTR()
    {
        return (ctrl & (1 << 5)) != 0;
    }

    /// <summary>
    /// Check whether the message is using bit rate switching.
    /// </summary>
    /// <returns>Bit rate switching used - True, Bit rate switching not used - False</returns>
    public bool IsBRS()
    {
        return (ctrl & (1 << 6)) != 0;
    }

    /// <summary>
    /// Checks whether the message is a CAN FD frame.
    /// </summary>
    /// <returns>CAN FD Frame - True, CAN Frame - False</returns>
    public bool IsFDF()
    {
        return (ctrl & (1 << 7)) != 0;
    }

    /// <summary>
    /// Checks whether error state indicator is set. This message type is CAN FD only.
    /// </summary>
    /// <returns>Error state indicator is set - True, Error state indicator is not set - False</returns>
    public bool IsESI()
    {
        return (ctrl & (1 << 8)) != 0;
    }

    /// <summary>
    /// Gets the number of bytes of the data field.
    /// </summary>
    /// <returns>Number of bytes of data field or payload.</returns>
    public UInt32 GetLength()
    {
        // The 4-bit mask in GetDLC keeps the index within 0-15. DLC 9-15 stand for 12, 16, 20, 24,
        // 32, 48 and 64 bytes.
        UInt32[] len_list = new UInt32[] { 0, 1, 2, 3, 4, 5, 6, 7, 8, 12, 16, 20, 24, 32, 48, 64 };
        return len_list[GetDLC()];
    }

    /// <summary>
    /// Converts the number of data bytes to the data length code.
    /// A number other than the listed sizes maps to the next larger size.
    /// </summary>
    /// <param name="n">Data bytes</param>
    /// <returns>Data length code.</returns>
    public UInt32 lengthToDlc(UInt32 n)
    {
        // For example, 13 bytes gives DLC 10 (16 bytes), and any count above 48, including values
        // over 64, gives 15.
        UInt32 dlc_val = 0;

        if (n <= 8)
        {
            dlc_val = n;
        }
        else if (n <= 12)
        {
            dlc_val = 9;
        }
        else if (n <= 16)
        {
            dlc_val = 10;
        }
        else if (n <= 20)
        {
            dlc_val = 11;
        }
        else if (n <= 24)
        {
            dlc_val = 12;
        }
        else if (n <= 32)
        {
            dlc_val = 13;
        }
        else if (n <= 48)
        {
            dlc_val = 14;
        }
        else
        {
            dlc_val = 15;
        }

        return dlc_val;
    }

    /// <summary>
    /// Gets the type of the CAN Message as a string
    /// </summary>
    /// <returns>Message type string</returns>
    public string GetTypeString()
    {
        string result = "";

        if (IsIDE())
            result += "IDE ";
        if (IsRTR())
            result += "RTR ";
        if (IsBRS())
            result += "BRS ";
        if (IsFDF())
            result += "FDF ";
        if (IsESI())
            result += "ESI ";

        // Flag names end with a trailing space; "STD" is returned only when no flag bit is set.
        if (result.Length == 0)
            result = "STD";

        return result;
    }

    /// <summary>
    /// Gets the payload of the message as a string.
    /// </summary>
    /// <returns>Message payload converted into string type</returns>
    public string GetPyloadString()
    {
        UInt32 length = GetLength();
        string text = "";

        // Each byte becomes two uppercase hex digits and a space, for example 0x0A becomes "0A ".
        for (int i = 0; i < length; i++)
            text += Convert.ToString(payload[i], 16).ToUpper().PadLeft(2, '0') + " ";

        return text;
    }
}

[StructLayout(LayoutKind.Explicit)]
public struct BM_LinMessageCtrlTypeDef
{
    /// <summary>
    /// Bit layout: DLC 0-3, flags 4-8, SEQ 9-15, ISTXTASK 16, ERRORS 17-22, ID_PARITY 23, CHECKSUM
    /// 24-31.
    /// </summary>
    [FieldOffset(0)] public UInt32 AllBits;
    public byte DLC
    {
        get { return (byte)(AllBits & 0xf); }
        set { AllBits = (AllBits & ~(UInt32)(0xf)) | (UInt32)(value & 0xf); }
    }
    public bool TRANSMIT
    {
        get { return ((AllBits >> 4) & 1) == 1; }
        set { AllBits = (AllBits & ~(UInt32)(1 << 4)) | (UInt32)(value ? (1 << 4) : 0); }
    }
    public bool WAKEUP
    {
        get { return ((AllBits >> 5) & 1) == 1; }
        set { AllBits = (AllBits & ~(UInt32)(1 << 5)) | (UInt32)(value ? (1 << 5) : 0); }
    }
    public bool SLEEP
    {
        get { return ((AllBits >> 6) & 1) == 1; }
        set { AllBits = (AllBits & ~(UInt32)(1 << 6)) | (UInt32)(value ? (1 << 6) : 0); }
    }
    public bool ENHANCED_CHECKSUM
    {
        get { return ((AllBits >> 7) & 1) == 1; }
        set { AllBits = (AllBits & ~(UInt32)(1 << 7)) | (UInt32)(value ? (1 << 7) : 0); }
    }
    public bool USER_CHECKSUM
    {
        get { return ((AllBits >> 8) & 1) == 1; }
        set { AllBits = (AllBits & ~(UInt32)(1 << 8)) | (UInt32)(value ? (1 << 8) : 0); }
    }
    public byte SEQ
    {
        get { return (byte)((AllBits >> 9) & 0x7F); }
        // Setters mask the value to the field width so that extra bits never spill into
        // neighbouring fields; SEQ = 0x85 stores 5.
        set { AllBits = (AllBits & ~(UInt32)(0x7F << 9)) | (UInt32)((value & 0x7F) << 9); }
    }
    public bool ISTXTASK
    {
        get { return ((AllBits >> 16) & 1) == 1; }
        set { AllBits = (AllBits & ~(UInt32)(1 << 16)) | (UInt32)(value ? (1 << 16) : 0); }
    }
    public byte ERRORS
    {
        get { return (byte)((AllBits >> 17) & 63); }
        set { AllBits = (AllBits & ~(UInt32)(63 << 17)) | (UInt32)((value & 63) << 17); }
    }
    public bool ID_PARITY
    {
        get { return ((AllBits >> 23) & 1) == 1; }
        set { AllBits = (AllBits & ~(UInt32)(1 << 23)) | (UInt32)(value ? (1 << 23) : 0); }
    }
    public byte CHECKSUM
    {
        get { return (byte)(AllBits >> 24); }
        set { AllBits = (AllBits & ~((UInt32)0xFF << 24)) | ((UInt32)value << 24); }
    }
};

public struct BM_LinMessageTypeDef
{
    public byte id;
    /// <summary>
    /// Places ctrl at byte offset 4 after the one-byte id.
    /// </summary>
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
    public byte[] padding;
    public BM_LinMessageCtrlTypeDef ctrl;
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
    public byte[] payload;

    public BM_LinMessageTypeDef(BM_LinMessageCtrlTypeDef ctrl, UInt32 id = 0, UInt32 dlc = 0)
    {
        // LIN ids keep only 6 bits, 0-63.
        this.id = (byte)(id & 0x3F);
        payload = new byte[8];
        padding = new byte[3];

        this.ctrl = ctrl;
    }

    /// <summary>
    /// Gets message id.
    /// </summary>
    /// <returns>Message Id</returns>
    public UInt32 GetID()
    {
        return ((byte)(id & 0x3F));
    }

    /// <summary>
    /// Gets the DLC - the DATA length code.
    /// </summary>
    /// <returns>Data length code.</returns>
    public UInt32 GetDlc()
    {
        return ctrl.DLC;
    }

    /// <summary>
    /// Gets the checksum of the message.
    /// </summary>
    /// <returns>Checksum of the message.</returns>
    public UInt32 GetChecksum()
    {
        return ctrl.CHECKSUM;
    }

    /// <summary>
    /// Gets the payload of the message as a string.
    /// </summary>
    /// <returns>Message payload converted into string type</returns>
    public string GetPyloadString()
    {
        UInt32 dlc = GetDlc();
        string text = "";

        // The DLC is used directly as the byte count.
        for (int i = 0; i < dlc; i++)
            text += Convert.ToString(payload[i], 16).ToUpper().PadLeft(2,'0') + " ";

        return text;
    }
}
public struct BM_DataHeaderTypeDef
{
    private UInt16 value;

    public BM_DataHeaderTypeDef(BM_DataTypeTypeDef type, UInt16 flags, UInt16 dchn, UInt16 schn)
    {
        // Four 4-bit fields: type in bits 0-3, flags in 4-7, destination channel in 8-11, source
        // channel in 12-15. Type 1, flags 1, dchn 2, schn 3 give 0x3211.
        value = (UInt16)((int)type & 0xF | (flags & 0xF) << 4 | (dchn & 0xF) << 8 | (schn & 0xF) << 12);
    }

    public BM_DataTypeTypeDef GetDataType()
    {
        return (BM_DataTypeTypeDef)(value & 0xF);
    }

    public UInt16 GetFlags()
    {
        return (UInt16)((value >> 4) & 0xF);
    }

    public UInt16 GetDstChannel()
    {
        return (UInt16)((value >> 8) & 0xF);
    }

    public UInt16 GetSrcChannel()
    {
        return (UInt16)((value >> 12) & 0xF);
    }

    public bool IsAckData()
    {
        // The ack marker is bit 3 of the type nibble, so once it is set GetDataType returns the
        // type plus 8.
        return (value & 8) != 0;
    }

    public void SetAckData()
    {
        value |= 8;
    }
}

[StructLayout(LayoutKind.Sequential, Pack = 1)]
public struct BM_DataTypeDef
{
    public BM_DataHeaderTypeDef header;
    /// <summary>
    /// With Pack = 1, the layout is header 2, length 2, timestamp 4 and payload 88, for 96 bytes in
    /// all.
    /// </summary>
    public UInt16 length;
    public UInt32 timestamp;
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 88)]
    public byte[] payload;

    /// <summary>
    /// The getter unmarshals a new copy each time, so changes to the returned struct only reach the
    /// payload when it is assigned back.
    /// </summary>
    public BM_CanMessageTypeDef can
    {
        get
        {
            return GetCanMessage();
        }
        set
        {
            SetCanMessage(value);
        }
    }

    /// <summary>
    /// Header and length are assigned before SetCanMessage, because it reads the tail flag and the
    /// length.
    /// </summary>
    public BM_DataTypeDef(BM_DataHeaderTypeDef header, UInt16 length, UInt32 timestamp, BM_CanMessageTypeDef canMsg)
    {
        this.header = header;
        this.length = length;
        this.timestamp = timestamp;
        payload = new byte[88];
        SetCanMessage(canMsg);
    }

    public BM_CanMessageTypeDef GetCanMessage()
    {
        if (payload == null ||
            payload.Length < Marshal.SizeOf(typeof(BM_CanMessageTypeDef)))
        {
            // Too short or null payload: the result has zero id and control bits and a null
            // payload.
            return new BM_CanMessageTypeDef();
        }

        IntPtr res = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(BM_CanMessageTypeDef)));

        try
        {
            Marshal.Copy(payload, 0, res, Marshal.SizeOf(typeof(BM_CanMessageTypeDef)));
            return (BM_CanMessageTypeDef)Marshal.PtrToStructure(res, typeof(BM_CanMessageTypeDef));
        }
        finally
        {
            Marshal.FreeHGlobal(res);
        }
    }

    public void SetCanMessage(BM_CanMessageTypeDef message)
    {
        if (payload == null || payload.Length != 88)
        {
            payload = new byte[88];
        }

        IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(BM_CanMessageTypeDef)));

        try
        {
            Marshal.StructureToPtr(message, ptr, false);
            // The CAN message marshals to 72 bytes (4 id, 4 ctrl, 64 payload) and the tail to 16,
            // which together fill the 88-byte payload.
            int msgSize = Marshal.SizeOf(typeof(BM_CanMessageTypeDef));
            int tailSize = Marshal.SizeOf(typeof(BM_DataTailTypeDef));
            int copyLength = msgSize;
            // Remains -1 when no tail is kept, and is then never used as an index.
            int tailStart = -1;
            byte[] tail = null;

            // With flag bit 0 set, the last 16 bytes of the first length bytes hold a
            // BM_DataTailTypeDef. It is saved here and written back after the copy, so the CAN
            // message never overwrites it. With length 88 the tail starts at 72 and all 72 message
            // bytes fit; with length 80 only 64 message bytes are copied.
            if ((header.GetFlags() & 1) != 0 &&
                length >= tailSize &&
                length <= payload.Length)
            {
                tailStart = length - tailSize;
                copyLength = Math.Min(msgSize, tailStart);
                tail = new byte[tailSize];
                Array.Copy(payload, tailStart, tail, 0, tail.Length);
            }

            Marshal.Copy(ptr, payload, 0, copyLength);
            if (tail != null)
            {
                Array.Copy(tail, 0, payload, tailStart, tail.Length);
            }
            // A zero length is replaced by the message size, 72.
            if (length == 0)
            {
                length = (ushort)msgSize;
            }
        }
        finally
        {
            // Pairs with the StructureToPtr above before the buffer is freed.
            Marshal.DestroyStructure(ptr, typeof(BM_CanMessageTypeDef));
            Marshal.FreeHGlobal(ptr);
        }
    }
}

public struct BM_ChannelInfoTypeDef
{
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
    public byte[] name;
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
    public byte[] sn;
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 12)]
    public byte[] uid;
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
    public byte[] version;
    public UInt16 vid;
    public UInt16 pid;
    public UInt16 port;
    public UInt16 cap;
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
    public byte[] addr;

    private string ByteArrayToString(byte[] d)
    {
        // Decoded with the system default code page and cut at the first NUL; with no NUL the
        // whole array is kept.
        string str = Encoding.Default.GetString(d);
        int index = str.IndexOf('\0');
        if (index >= 0)
            str = str.Remove(index);
        return str;
    }

    /// <summary>
    /// Gets the name of the channel.
    /// </summary>
    /// <returns>Name of the channel.</returns>
    public String GetName()
    {
        return ByteArrayToString(name);
    }

    /// <summary>
    /// Gets the serial number of the channel.
    /// </summary>
    /// <returns>Serial number of the channel.</returns>
    public String GetSn()
    {
        return ByteArrayToString(sn);
    }

    /// <summary>
    /// Gets the UID of the channel.
    /// </summary>
    /// <returns>UID of the channel.</returns>
    public String GetUid()
    {
        return ByteArrayToString(uid);
    }
}
public struct BM_RxFilterTypeDef
{
    public Byte type;
    public Byte unused; /* Please ensure this field is byte aligned. */
    public Byte flags_mask;
    public Byte flags_value;
    public UInt32 reserved;
    UInt32 id_mask;
    UInt32 id_value;
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
    public byte[] payload_mask;
    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
    public byte[] payload_value;

    public void SetIdFilter(UInt32 mask, UInt32 value, bool ide)
    {
        // Either value above 11 bits, or ide, selects the extended layout used by
        // BM_CanMessageTypeDef. Mask 0x1FFFFFFF therefore stays 0x1FFFFFFF.
        if ((mask > 2047 || value > 2047) || ide)
        {
            id_mask = ((mask >> 18) & 0x7FF) | (mask & 0x3FFFF) << 11;
            id_value = ((value >> 18) & 0x7FF) | (value & 0x3FFFF) << 11;
        }
        else
        {
            id_mask = mask & 0x7FF;
            id_value = value & 0x7FF;
        }
    }
}

[StructLayout(LayoutKind.Explicit)]
public struct CanId
{
    /// <summary>
    /// All fields overlay the same 4 bytes: SID is bytes 0-1, and EID is bytes 2-3, which overlap
    /// SID11AndUnimplemented at byte 3.
    /// </summary>
    [FieldOffset(0), MarshalAs(UnmanagedType.U4)]
    public uint Value;
    [FieldOffset(0), MarshalAs(UnmanagedType.U2)]
    public ushort SID;
    [FieldOffset(2), MarshalAs(UnmanagedType.U2)]
    public ushort EID;
    [FieldOffset(3), MarshalAs(UnmanagedType.U1)]
    public byte SID11AndUnimplemented;

    public bool SID11
    {
        // On a little-endian host this is bit 24 of Value.
        get { return ((SID11AndUnimplemented & 1) != 0); }
    }

    public byte Unimplemented1
    {
        get { return (byte)((SID11AndUnimplemented >> 1) & 3); }
    }
}
