using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Xunit;

// One window at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class UpgraderTests : IDisposable
{
    private static readonly byte[] Firmware = Enumerable.Range(0, 200).Select(i => (byte)(i * 7)).ToArray();
    private readonly string recoveryFolder;

    public UpgraderTests()
    {
        // Form1 keeps its recovery files under the application data folder.
        string config = Path.Combine(Path.GetTempPath(), "zeus" + Guid.NewGuid().ToString("N"));
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config);
        recoveryFolder = Path.Combine(config, "Sample_Devices");
    }

    public void Dispose()
    {
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", null);
    }

    private static string ModuleRegisters(int serialNumber)
    {
        return File.ReadAllText(Path.Combine(SerialModule.Root, "stubs", "Module", "module800.txt")).Replace("254=800", "254=" + serialNumber);
    }

    // An Intel HEX file of data records of 16 bytes and the end-of-file record.
    private static string HexFile(byte[] data, bool badChecksum = false)
    {
        StringBuilder hex = new StringBuilder();
        for (int address = 0; address < data.Length; address += 16)
        {
            byte[] record = new[] { (byte)Math.Min(16, data.Length - address), (byte)(address >> 8), (byte)address, (byte)0 }
                .Concat(data.Skip(address).Take(16)).ToArray();
            byte checksum = (byte)(-record.Sum(b => b) + (badChecksum ? 1 : 0));
            hex.AppendLine(":" + BitConverter.ToString(record).Replace("-", "") + checksum.ToString("X2"));
        }
        hex.AppendLine(":00000001FF");
        string file = Path.GetTempFileName();
        File.WriteAllText(file, hex.ToString());
        return file;
    }

    private static void Upgrade(Window window, string port, string firmware)
    {
        window.Set(f => { ((ComboBox)f.Controls["comboBox1"]).SelectedItem = port; f.Controls["textBox1"].Text = firmware; });
        window.Click("button2");
    }

    private static void AssertFlashed(SerialModule module)
    {
        Assert.Equal(Firmware, File.ReadAllBytes(module.ImageFile).Take(Firmware.Length));
    }

    [Fact]
    public void The_window_shows_its_version_and_lists_the_serial_ports_again_on_Refresh()
    {
        using (SerialModule first = new SerialModule("/dev/ttyUSB71", ModuleRegisters(800)))
        using (Window window = new Window())
        {
            Assert.Equal("Zeus Firmware Upgrader - version: 1.0.0.0", window.Read(f => f.Text));
            Assert.Contains("/dev/ttyUSB71", window.Read(f => ((ComboBox)f.Controls["comboBox1"]).Items.Cast<string>().ToList()));
            using (SerialModule second = new SerialModule("/dev/ttyUSB72", ModuleRegisters(800)))
            {
                window.Click("button3");
                Assert.Contains("/dev/ttyUSB72", window.Read(f => ((ComboBox)f.Controls["comboBox1"]).Items.Cast<string>().ToList()));
            }
        }
    }

    [Fact]
    public void The_file_dialog_puts_the_chosen_firmware_in_the_field()
    {
        string firmware = HexFile(Firmware);
        using (Window window = new Window { FileToChoose = firmware })
        {
            window.Click("button1");
            Assert.Equal(firmware, window.Read(f => f.Controls["textBox1"].Text));
        }
    }

    [Fact]
    public void Start_without_firmware_asks_for_a_firmware_file()
    {
        using (Window window = new Window())
        {
            window.Click("button2");
            Assert.Equal(new[] { "Please select a firmware file." }, window.Messages);
        }
    }

    [Fact]
    public void Upgrade_saves_the_recovery_file_flashes_writes_the_parameters_back_and_reboots()
    {
        using (SerialModule module = new SerialModule("/dev/ttyUSB73", ModuleRegisters(800)))
        using (Window window = new Window())
        {
            Upgrade(window, module.Port, HexFile(Firmware));
            Assert.Equal(new[] { "Success!" }, window.Messages);

            string[] recovery = File.ReadAllLines(Path.Combine(recoveryFolder, "Recovery_800.txt"));
            Assert.Equal(91, recovery.Length);
            Assert.Equal(new[] { "0", "1", "56.5" }, recovery.Take(3));
            Assert.Equal(new[] { "80", "12", "3.1", "2", "800" }, recovery.Skip(40).Take(1).Concat(recovery.Skip(87)));
            AssertFlashed(module);

            // The flashed module starts blank; what it holds now was written back and saved.
            Dictionary<int, string> saved = module.Saved();
            Assert.Equal("56.5", saved[2]);
            Assert.Equal("-0.5", saved[9]);
            Assert.Equal("80", saved[40]);
            Assert.Equal("3", saved[71]);
            Assert.Equal("0", saved[39]);
            Assert.Equal("12", saved[251]);
            Assert.Equal("2", saved[253]);
            Assert.Equal("800", saved[254]);
            Assert.False(saved.ContainsKey(252));
            // Above serial number 714 decimals travel in units of 1/10000: 0.00002 is lost.
            Assert.Equal("0", saved[20]);

            // The port was released: the same window upgrades the module again.
            Upgrade(window, module.Port, HexFile(Firmware));
            Assert.Equal(new[] { "Success!", "Success!" }, window.Messages);
        }
    }

    [Fact]
    public void Up_to_serial_number_714_decimals_travel_as_plain_values()
    {
        using (SerialModule module = new SerialModule("/dev/ttyUSB74", ModuleRegisters(714)))
        using (Window window = new Window())
        {
            Upgrade(window, module.Port, HexFile(Firmware));
            Assert.Equal(new[] { "Success!" }, window.Messages);
            Assert.Equal("0.00002", module.Saved()[20]);
            Assert.True(File.Exists(Path.Combine(recoveryFolder, "Recovery_714.txt")));
        }
    }

    [Theory]
    [InlineData("/dev/ttyUSB75", 800, "--no-firmware")]
    [InlineData("/dev/ttyUSB77", 1, "")]
    public void A_module_that_does_not_answer_or_answers_serial_number_1_is_restored_from_a_recovery_file(string port, int serialNumber, string options)
    {
        string[] values = Enumerable.Repeat("0", 91).ToArray();
        values[2] = "57.25";
        values[87] = "12";
        values[90] = "800";
        string recovery = Path.GetTempFileName();
        File.WriteAllLines(recovery, values);
        using (SerialModule module = new SerialModule(port, ModuleRegisters(serialNumber), options))
        using (Window window = new Window { FileToChoose = recovery })
        {
            Upgrade(window, module.Port, HexFile(Firmware));
            Assert.True(window.Messages.Count == 2, string.Join(" | ", window.Messages));
            Assert.StartsWith("The module does not respond.", window.Messages[0]);
            Assert.Equal("Success!", window.Messages[1]);
            AssertFlashed(module);
            Dictionary<int, string> saved = module.Saved();
            Assert.Equal("57.25", saved[2]);
            Assert.Equal("12", saved[251]);
            Assert.Equal("800", saved[254]);
        }
    }

    [Fact]
    public void Cancelling_the_recovery_file_dialog_flashes_and_writes_nothing()
    {
        using (SerialModule module = new SerialModule("/dev/ttyUSB78", ModuleRegisters(800), "--no-firmware"))
        using (Window window = new Window { FileToChoose = "" })
        {
            string before = File.ReadAllText(module.RegisterFile);
            Upgrade(window, module.Port, HexFile(Firmware));
            Assert.True(window.Messages.Count == 1, string.Join(" | ", window.Messages));
            Assert.StartsWith("The module does not respond.", window.Messages[0]);
            Assert.False(File.Exists(module.ImageFile));
            Assert.Equal(before, File.ReadAllText(module.RegisterFile));
        }
    }

    [Fact]
    public void A_failed_upload_writes_nothing_back()
    {
        using (SerialModule module = new SerialModule("/dev/ttyUSB76", ModuleRegisters(800)))
        using (Window window = new Window())
        {
            string before = File.ReadAllText(module.RegisterFile);
            Upgrade(window, module.Port, HexFile(Firmware, badChecksum: true));
            Assert.Empty(window.Messages);
            Assert.False(File.Exists(module.ImageFile));
            Assert.Equal(before, File.ReadAllText(module.RegisterFile));
        }
    }
}
