using System;
using System.Collections.Generic;
using FTDI_I2C;

// Lists the cables, opens the first, scans its bus, writes a register of the first module found,
// reads it back and closes the cable.
class Program
{
    static int Main()
    {
        FTDI_IIC_ADAPTER adapter = new FTDI_IIC_ADAPTER();
        List<string> cables = new List<string>();
        Console.WriteLine("DiscoveryCable: " + adapter.DiscoveryCable(ref cables) + " [" + string.Join(", ", cables) + "]");
        if (cables.Count == 0)
            return 1;

        Console.WriteLine("ConnectCable(" + cables[0] + "): " + adapter.ConnectCable(cables[0]));
        Console.WriteLine("Initialization: " + adapter.Initialization());

        List<string> modules = new List<string>();
        Console.WriteLine("DiscoveryDevice: " + adapter.DiscoveryDevice(ref modules) + " [" + string.Join(", ", modules) + "]");
        if (modules.Count > 0)
        {
            uint address = uint.Parse(modules[0]);
            byte[] value = BitConverter.GetBytes(56.5f);
            Console.WriteLine("RegisterModuleWrite(" + address + ", 0x02, 56.5): " + adapter.RegisterModuleWrite(address, 0x02, value));
            byte[] read = adapter.RegisterModuleRead(address, 0x02);
            Console.WriteLine("RegisterModuleRead(" + address + ", 0x02): " + BitConverter.ToString(read) + " = " + BitConverter.ToSingle(read, 0));
        }

        Console.WriteLine("DisconnectCable: " + adapter.DisconnectCable());
        return 0;
    }
}
