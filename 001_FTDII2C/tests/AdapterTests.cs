using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using FTDI_I2C;
using Xunit;

// The adapter keeps its buffers in static fields: no two tests may run at once.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class AdapterTests
{
    // Attaches the given cables (serial=description;...) and modules to the cable stand-in.
    private static void Attach(string cables, string modules)
    {
        Environment.SetEnvironmentVariable("FTD2XX_CABLES", cables);
        Environment.SetEnvironmentVariable("FTD2XX_MODULES", modules);
    }

    private static FTDI_IIC_ADAPTER OpenCable(string serial)
    {
        Attach(serial + "=C232HM-DDHSL-0", "80,96");
        FTDI_IIC_ADAPTER adapter = new FTDI_IIC_ADAPTER();
        Assert.True(adapter.ConnectCable(serial));
        Assert.Equal(0, adapter.Initialization());
        return adapter;
    }

    [Fact]
    public void DiscoveryCable_lists_only_C232HM_cables()
    {
        Attach("A1=C232HM-EDHSL-0;B2=TTL-232R-3V3;C3=C232HM-DDHSL-0;D4=c232hm-edhsl-0", "");
        List<string> found = new List<string>();
        Assert.True(new FTDI_IIC_ADAPTER().DiscoveryCable(ref found));
        Assert.Equal(new[] { "A1", "C3" }, found);
    }

    [Fact]
    public void DiscoveryCable_is_false_without_cables_and_true_when_none_match()
    {
        List<string> found = new List<string>();
        Attach("", "");
        Assert.False(new FTDI_IIC_ADAPTER().DiscoveryCable(ref found));
        Attach("B2=TTL-232R-3V3", "");
        Assert.True(new FTDI_IIC_ADAPTER().DiscoveryCable(ref found));
        Assert.Empty(found);
    }

    [Fact]
    public void Cable_connects_initialises_and_disconnects()
    {
        FTDI_IIC_ADAPTER adapter = OpenCable("CONNECT1");
        Assert.True(adapter.DisconnectCable());
        Assert.False(adapter.DisconnectCable());
    }

    [Fact]
    public void Unknown_cable_does_not_connect_and_cannot_be_initialised()
    {
        Attach("X1=C232HM-EDHSL-0", "");
        FTDI_IIC_ADAPTER adapter = new FTDI_IIC_ADAPTER();
        Assert.False(adapter.ConnectCable("NOPE"));
        Assert.Equal(1, adapter.Initialization());
    }

    [Fact]
    public void DiscoveryDevice_lists_the_addresses_that_ACK()
    {
        FTDI_IIC_ADAPTER adapter = OpenCable("SCAN1");
        List<string> found = new List<string>();
        Assert.True(adapter.DiscoveryDevice(ref found));
        Assert.Equal(new[] { "80", "96" }, found);
    }

    [Fact]
    public void DiscoveryDevice_is_false_on_an_empty_bus()
    {
        FTDI_IIC_ADAPTER adapter = OpenCable("SCAN2");
        Attach("SCAN2=C232HM-DDHSL-0", "");
        List<string> found = new List<string>();
        Assert.False(adapter.DiscoveryDevice(ref found));
        Assert.Empty(found);
    }

    [Fact]
    public void RegisterModuleWrite_stores_four_bytes()
    {
        FTDI_IIC_ADAPTER adapter = OpenCable("WRITE1");
        Assert.Equal(0, adapter.RegisterModuleWrite(80, 0x02, BitConverter.GetBytes(56.5f)));
        Assert.Equal(56.5f, BitConverter.ToSingle(adapter.RegisterModuleRead(80, 0x02), 0));
    }

    [Fact]
    public void RegisterModuleRead_gives_back_the_bytes_in_bus_order_through_another_adapter()
    {
        OpenCable("READ1").RegisterModuleWrite(96, 0xFE, new byte[] { 0x01, 0x02, 0x03, 0x84 });
        FTDI_IIC_ADAPTER other = OpenCable("READ1");
        // The next read needs the STOP: a module ACKed past the fourth byte would hold SDA low (bit 7 of 0x01).
        Assert.Equal(new byte[] { 0x01, 0x02, 0x03, 0x84 }, other.RegisterModuleRead(96, 0xFE));
        Assert.Equal(new byte[4], other.RegisterModuleRead(80, 0xFE));
    }

    [Fact]
    public void Only_the_low_byte_of_the_register_reaches_the_bus()
    {
        FTDI_IIC_ADAPTER adapter = OpenCable("LOWBYTE1");
        adapter.RegisterModuleWrite(80, 0x0112, new byte[] { 9, 8, 7, 6 });
        Assert.Equal(new byte[] { 9, 8, 7, 6 }, adapter.RegisterModuleRead(80, 0x12));
    }

    [Fact]
    public void A_cable_that_never_answers_fails_the_read_instead_of_waiting_for_ever()
    {
        Attach("SILENT1=C232HM-DDHSL-0", "80");
        FTDI_IIC_ADAPTER adapter = new FTDI_IIC_ADAPTER();
        Assert.True(adapter.ConnectCable("SILENT1")); // not initialised: the engine never replies
        Task<byte[]> read = Task.Run(() => adapter.RegisterModuleRead(80, 0x02));
        Assert.True(read.Wait(30000));
        Assert.Equal(new byte[] { 1, 1, 1, 1 }, read.Result);
    }

    [Fact]
    public void A_module_that_does_not_answer_fails_both_transfers()
    {
        FTDI_IIC_ADAPTER adapter = OpenCable("ABSENT1");
        Assert.Equal(new byte[] { 1, 1, 1, 1 }, adapter.RegisterModuleRead(81, 0x02));
        Assert.Equal(1, adapter.RegisterModuleWrite(81, 0x02, new byte[] { 5, 5, 5, 5 }));
    }
}
