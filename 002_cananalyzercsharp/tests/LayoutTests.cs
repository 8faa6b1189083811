/*
 * Checks the data layouts by marshaling values to unmanaged memory and reading the raw bytes, and
 * by reading values back through their getters. It covers CAN ID and flag packing, DLC to byte
 * length in both directions, LIN control field widths, the header's four-bit fields, and the data
 * message that carries a CAN message. It also covers the split timestamp, NUL-ended strings, the
 * two filter ID layouts, the CanId overlay and the transmit task's offsets.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using Xunit;

public class LayoutTests
{
    /// <summary>
    /// StructureToPtr is called with fDeleteOld false because the block is freshly allocated. The
    /// finally frees it even when marshaling throws.
    /// </summary>
    static byte[] ToBytes(object value)
    {
        int size = Marshal.SizeOf(value);
        IntPtr ptr = Marshal.AllocHGlobal(size);
        try
        {
            Marshal.StructureToPtr(value, ptr, false);
            var bytes = new byte[size];
            Marshal.Copy(ptr, bytes, 0, size);
            return bytes;
        }
        finally { Marshal.FreeHGlobal(ptr); }
    }

    [Fact]
    public void CanMessageKeepsIdFlagsAndLength()
    {
        // 0xF23 is cut to 11 bits, giving 0x723. The data string covers the length 3, so the unset
        // third byte shows as "00".
        var std = new BM_CanMessageTypeDef(0xF23, 3);
        Assert.Equal(0x723u, std.GetID());
        Assert.Equal("STD", std.GetTypeString());
        std.payload[0] = 0x0A;
        std.payload[1] = 0x1B;
        Assert.Equal("0A 1B 00 ", std.GetPyloadString());

        var ext = new BM_CanMessageTypeDef(0x40001, 15, IDE: true, FDF: true);
        Assert.Equal(0x40001u, ext.GetID());
        // The first word is the ID split in two, 0x40001 >> 18 = 1 and 0x40001 & 0x3FFFF = 1,
        // stored as 1 | (1 << 11) = 0x801. GetID joins the halves back into 0x40001.
        Assert.Equal(0x801u, BitConverter.ToUInt32(ToBytes(ext), 0));
        // With FDF set, DLC 15 means 64 bytes.
        Assert.Equal(15u, ext.GetDLC());
        Assert.True(ext.IsIDE() && ext.IsFDF());
        Assert.False(ext.IsRTR() || ext.IsBRS() || ext.IsESI());
        Assert.Equal("IDE FDF ", ext.GetTypeString());
        Assert.Equal(64u, ext.GetLength());

        var all = new BM_CanMessageTypeDef(1, 9, true, true, true, true, true);
        Assert.Equal("IDE RTR BRS FDF ESI ", all.GetTypeString());
        Assert.Equal(12u, all.GetLength());
        // lengthToDlc rounds a byte count up to the next FD size: 12→9, 13→10, 48→14 and 49→15.
        // 100 is capped at 15.
        Assert.Equal(new uint[] { 8, 9, 10, 14, 15, 15 }, new uint[] { 8, 12, 13, 48, 49, 100 }.Select(all.lengthToDlc));
    }

    [Fact]
    public void LinFieldsMaskToTheirWidth()
    {
        // DLC, SEQ and ERRORS get values wider than their fields, and the expected word keeps only
        // the bits that fit, for example SEQ 0x85 reads back as 5.
        var ctrl = new BM_LinMessageCtrlTypeDef { DLC = 0x1F, SEQ = 0x85, ERRORS = 0xFF, CHECKSUM = 0x5A };
        ctrl.ISTXTASK = true;
        ctrl.ENHANCED_CHECKSUM = true;
        Assert.Equal(0x5A7F0A8Fu, ctrl.AllBits);
        // Clearing one flag leaves the neighbouring flag bits untouched.
        ctrl.ENHANCED_CHECKSUM = false;
        Assert.Equal(5, ctrl.SEQ);
        Assert.False(ctrl.USER_CHECKSUM || ctrl.ID_PARITY);

        var lin = new BM_LinMessageTypeDef(new BM_LinMessageCtrlTypeDef { DLC = 2, CHECKSUM = 0x33 }, 0x7F);
        lin.payload[1] = 0xC;
        // The LIN ID keeps six bits: 0x7F becomes 0x3F.
        Assert.Equal(0x3Fu, lin.GetID());
        Assert.Equal(2u, lin.GetDlc());
        Assert.Equal(0x33u, lin.GetChecksum());
        Assert.Equal("00 0C ", lin.GetPyloadString());
    }

    [Fact]
    public void HeaderPacksFourBitFieldsAndAckMarker()
    {
        var header = new BM_DataHeaderTypeDef(BM_DataTypeTypeDef.BM_CAN_DATA, 0x11, 2, 0x13);
        // Byte 0 holds the data type in its low nibble and flags in its high nibble. Byte 1 holds
        // destination and source. 0x11 and 0x13 are cut to 1 and 3.
        Assert.Equal(new byte[] { 0x11, 0x32 }, ToBytes(header));
        Assert.Equal(BM_DataTypeTypeDef.BM_CAN_DATA, header.GetDataType());
        Assert.Equal(1, header.GetFlags());
        Assert.Equal(2, header.GetDstChannel());
        Assert.Equal(3, header.GetSrcChannel());
        Assert.False(header.IsAckData());

        // The ack marker is stored in the data type field, so GetDataType returns 9 afterwards.
        header.SetAckData();
        Assert.True(header.IsAckData());
        Assert.Equal(9, (int)header.GetDataType());
    }

    [Fact]
    public void DataMessageCarriesCanMessageAndKeepsTail()
    {
        var message = new BM_CanMessageTypeDef(0x18DAF110, 8, IDE: true);
        message.payload[7] = 0x77;
        var header = new BM_DataHeaderTypeDef(BM_DataTypeTypeDef.BM_CAN_DATA, 0, 0, 0);
        var data = new BM_DataTypeDef(header, 0, 0, message);
        // The length counts only the CAN message's bytes. The marshaled struct is its full fixed
        // size of 96.
        Assert.Equal(72, data.length);
        Assert.Equal(96, ToBytes(data).Length);
        Assert.Equal(0x18DAF110u, data.can.GetID());
        Assert.Equal(0x77, data.GetCanMessage().payload[7]);

        // This message declares 80 bytes, more than a CAN message fills. The bytes at 64 and 79
        // are set before can is assigned.
        var tailed = new BM_DataTypeDef { header = new BM_DataHeaderTypeDef(BM_DataTypeTypeDef.BM_CAN_DATA, 1, 0, 0), length = 80, payload = new byte[88] };
        tailed.payload[64] = 0xEE;
        tailed.payload[79] = 0xEF;
        // Assigning can writes the message over the front of payload, with its data from offset 8,
        // and leaves the marked bytes unchanged.
        tailed.can = message;
        Assert.Equal(new byte[] { 0xEE, 0xEF }, new[] { tailed.payload[64], tailed.payload[79] });
        Assert.Equal(message.payload.Take(56), tailed.payload.Skip(8).Take(56));

        // A default data message has no payload array, so the CAN view's payload is null.
        Assert.Null(new BM_DataTypeDef().GetCanMessage().payload);
    }

    [Fact]
    public void TailTimestampJoinsBothWords()
    {
        var tail = new BM_DataTailTypeDef { utctsh = 1, utctsl = 0xFFFFFFFF };
        // The high word shifts up 32 bits: (1 << 32) | 0xFFFFFFFF = 0x1FFFFFFFF.
        Assert.Equal(0x1FFFFFFFFul, tail.GetUtcTimestamp());
    }

    [Fact]
    public void ChannelInfoStringsStopAtFirstNul()
    {
        var info = new BM_ChannelInfoTypeDef {
            name = Encoding.ASCII.GetBytes("CAN1\0junk"),
            sn = Encoding.ASCII.GetBytes("SN42"),
            uid = new byte[12],
        };
        // Each string stops at the first NUL, or at the end when there is none. A buffer starting
        // with NUL gives "".
        Assert.Equal("CAN1", info.GetName());
        Assert.Equal("SN42", info.GetSn());
        Assert.Equal("", info.GetUid());
    }

    [Fact]
    public void RxFilterUsesStandardOrSplitExtendedLayout()
    {
        object filter = new BM_RxFilterTypeDef();
        // The filter's fields are private, so they and SetIdFilter are reached by reflection on
        // the same object.
        Func<string, uint> field = name => (uint)typeof(BM_RxFilterTypeDef)
            .GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(filter);
        var setIdFilter = typeof(BM_RxFilterTypeDef).GetMethod("SetIdFilter");

        // A mask wider than 11 bits selects the split layout for both mask and value, each as (id
        // >> 18) | ((id & 0x3FFFF) << 11). 0x123 becomes 0x91800.
        setIdFilter.Invoke(filter, new object[] { 0xFFFFu, 0x123u, false });
        Assert.Equal(0x7FFF800u, field("id_mask"));
        Assert.Equal(0x91800u, field("id_value"));

        setIdFilter.Invoke(filter, new object[] { 0x7FFu, 0x40001u, false });
        Assert.Equal(0x801u, field("id_value"));

        // The third argument forces the split layout even for 11-bit values: mask 0x7FF becomes
        // 0x3FF800.
        setIdFilter.Invoke(filter, new object[] { 0x7FFu, 0x123u, true });
        Assert.Equal(0x3FF800u, field("id_mask"));

        // With both values in 11 bits and the flag off, they are stored unchanged.
        setIdFilter.Invoke(filter, new object[] { 0x7FFu, 0x123u, false });
        Assert.Equal(0x7FFu, field("id_mask"));
        Assert.Equal(0x123u, field("id_value"));
    }

    [Fact]
    public void CanIdOverlaysTheSameFourBytes()
    {
        // All members read the same four bytes written through Value: SID is the low half 0x3456
        // and EID the high half 0x0512.
        var id = new CanId { Value = 0x05123456 };
        Assert.Equal(0x3456, id.SID);
        Assert.Equal(0x0512, id.EID);
        Assert.True(id.SID11);
        Assert.Equal(2, id.Unimplemented1);
    }

    [Fact]
    public void TxTaskMarshalsWithFixedArrays()
    {
        Assert.Equal(120, (int)BM_TerminalResistorTypeDef.BM_TRESISTOR_120);
        // The arrays are given at their fixed marshaled sizes before StructureToPtr is called.
        var task = new BM_TxTaskTypeDef {
            cycle = 0x1234,
            id = new BM_TxTaskIdTypeDef { id = 0x7FF },
            pattern = new byte[32],
            e2e_reserved = new byte[15],
            payload = new byte[64],
        };
        task.payload[0] = 0xAA;
        var bytes = ToBytes(task);
        // The task is 128 bytes: cycle at offset 6, ID word at 12 and payload from 64.
        Assert.Equal(128, bytes.Length);
        Assert.Equal(0x1234, BitConverter.ToUInt16(bytes, 6));
        Assert.Equal(0x7FFu, BitConverter.ToUInt32(bytes, 12));
        Assert.Equal(0xAA, bytes[64]);
    }
}
