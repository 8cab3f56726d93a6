// STAND-IN: the SiPM bias modules are devices. This program plays one on standard input and
// output, so that socat can join it to a pseudo-terminal (serial modules, and part 003's board with
// its bootloader) or to a TCP port (the Ethernet multichannel module); see stubs/module.sh.
//
//   Module.exe <register-file> [--no-firmware]
//
// The register file holds one register a line, "address=value" for channel 0 or
// "channel,address=value". The module answers the AT protocol one line a command, in the
// invariant culture:
//   AT+GET,[ch,]a       OK=value        AT+SET,[ch,]a,v    OK
//   AT+GETb,[ch,]a      OK=value*10000  AT+SETb,[ch,]a,v   OK (v in units of 1/10000)
//   AT+GETALL           OK=registers 0 to 29 joined by ';'
//   AT+GETSTATUS        OK=registers 231,232,233,234,228,235,249,250 joined by ';'
//   AT+MACHINE, AT+NIPROGSNPD: OK; a bare AT or anything else: ERROR
// Registers 0, 29, 30, 32, 249 and 250 are flags (set by 1/0 or true/false, answered true/false).
// Setting register 255 (SAVE) writes the registers back to the file, answers OK, and then OK again
// as the module restarts.
// At the start of a line it also takes the STK500v1 commands of the board's bootloader: get sync
// 0x30, enter programming mode 0x50, load address 0x55, program page 0x64 and leave programming
// mode 0x51, each ended by 0x20 and answered 0x14 0x10. The image is kept in a file beside the
// register file (<register-file without extension>.bin); after leaving programming mode the module
// restarts freshly flashed, its registers blank until they are written. Started with --no-firmware
// it answers no AT line until it has been flashed.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

static class Module
{
    const byte StkOk = 0x10, StkInSync = 0x14, StkNoSync = 0x15, CrcEop = 0x20;
    const int Save = 255;
    static readonly int[] Flags = { 0, 29, 30, 32, 249, 250 };
    static readonly int[] StatusRegisters = { 231, 232, 233, 234, 228, 235, 249, 250 };
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    static readonly Dictionary<string, double> Registers = new Dictionary<string, double>();
    static readonly Stream Input = Console.OpenStandardInput();
    static readonly Stream Output = Console.OpenStandardOutput();
    static string registerFile;
    static bool hasFirmware = true;
    static byte[] flash = Enumerable.Repeat((byte)0xFF, 32768).ToArray();
    static int loadAddress;

    static int Main(string[] args)
    {
        registerFile = args[0];
        hasFirmware = !args.Contains("--no-firmware");
        foreach (string entry in File.ReadAllLines(registerFile))
        {
            string[] kv = entry.Split('=');
            if (kv.Length == 2)
                Registers[Key(kv[0])] = ParseValue(kv[1]);
        }
        if (File.Exists(ImageFile()))
            flash = File.ReadAllBytes(ImageFile());

        StringBuilder line = new StringBuilder();
        int b;
        while ((b = Input.ReadByte()) >= 0)
        {
            if (line.Length == 0 && Bootloader((byte)b))
                continue;
            if (b == '\n')
            {
                string command = line.ToString().Trim();
                line.Clear();
                if (command.Length > 0 && hasFirmware)
                    foreach (string reply in Answer(command))
                        Send(Encoding.ASCII.GetBytes(reply + "\n"));
            }
            else
                line.Append((char)b);
        }
        return 0;
    }

    static string ImageFile()
    {
        return Path.ChangeExtension(registerFile, ".bin");
    }

    static void Send(params byte[] bytes)
    {
        Output.Write(bytes, 0, bytes.Length);
        Output.Flush();
    }

    // "[channel,]address" to the register's key; channel 0 when none is named.
    static string Key(string address)
    {
        string[] p = address.Split(',');
        return p.Length == 1 ? "0," + int.Parse(p[0].Trim()) : int.Parse(p[0].Trim()) + "," + int.Parse(p[1].Trim());
    }

    static double ParseValue(string v)
    {
        v = v.Trim();
        if (v.Equals("true", StringComparison.OrdinalIgnoreCase)) return 1;
        if (v.Equals("false", StringComparison.OrdinalIgnoreCase)) return 0;
        return double.Parse(v, NumberStyles.Float, Inv);
    }

    static string Format(string key)
    {
        double value;
        Registers.TryGetValue(key, out value);
        if (Flags.Contains(int.Parse(key.Split(',')[1])))
            return value != 0 ? "true" : "false";
        return Text(value);
    }

    // Plain decimal notation, never an exponent: 2E-05 is "0.00002".
    static string Text(double value)
    {
        return ((decimal)value).ToString(Inv);
    }

    static IEnumerable<string> Answer(string command)
    {
        if (command == "AT+MACHINE" || command == "AT+NIPROGSNPD")
            return new[] { "OK" };
        if (command == "AT+GETALL")
            return new[] { "OK=" + string.Join(";", Enumerable.Range(0, 30).Select(r => Format("0," + r))) };
        if (command == "AT+GETSTATUS")
            return new[] { "OK=" + string.Join(";", StatusRegisters.Select(r => Format("0," + r))) };

        int comma = command.IndexOf(',');
        string verb = comma < 0 ? command : command.Substring(0, comma);
        string[] a = comma < 0 ? new string[0] : command.Substring(comma + 1).Split(',');
        bool scaled = verb.EndsWith("b");
        try
        {
            if ((verb == "AT+GET" || verb == "AT+GETb") && (a.Length == 1 || a.Length == 2))
            {
                string key = Key(string.Join(",", a));
                if (!scaled)
                    return new[] { "OK=" + Format(key) };
                double value;
                Registers.TryGetValue(key, out value);
                return new[] { "OK=" + Math.Round(value * 10000).ToString(Inv) };
            }
            if ((verb == "AT+SET" || verb == "AT+SETb") && (a.Length == 2 || a.Length == 3))
            {
                string key = Key(string.Join(",", a.Take(a.Length - 1)));
                double value = ParseValue(a[a.Length - 1]);
                Registers[key] = scaled ? value / 10000 : value;
                if (key.EndsWith("," + Save))
                {
                    File.WriteAllLines(registerFile, Registers.Where(r => !r.Key.EndsWith("," + Save))
                        .Select(r => (r.Key.StartsWith("0,") ? r.Key.Substring(2) : r.Key) + "=" + Text(r.Value)));
                    return new[] { "OK", "OK" };
                }
                return new[] { "OK" };
            }
        }
        catch (FormatException)
        {
        }
        return new[] { "ERROR" };
    }

    // Takes an STK500v1 command that begins with b; returns false when b begins none.
    static bool Bootloader(byte b)
    {
        int argumentBytes;
        switch (b)
        {
            case 0x30: case 0x50: case 0x51: argumentBytes = 0; break;
            case 0x55: argumentBytes = 2; break;
            case 0x64: argumentBytes = 3; break;
            default: return false;
        }
        byte[] arguments = ReadBytes(argumentBytes);
        byte[] page = new byte[0];
        if (b == 0x64)
            page = ReadBytes((arguments[0] << 8) | arguments[1]);
        if (Input.ReadByte() != CrcEop)
        {
            Send(StkNoSync);
            return true;
        }
        if (b == 0x55)
            loadAddress = (arguments[0] | (arguments[1] << 8)) * 2; // a word address
        else if (b == 0x64 && arguments[2] == 'F')
        {
            Array.Copy(page, 0, flash, loadAddress, page.Length);
        }
        else if (b == 0x51)
        {
            File.WriteAllBytes(ImageFile(), flash);
            Registers.Clear();
            hasFirmware = true;
        }
        Send(StkInSync, StkOk);
        return true;
    }

    static byte[] ReadBytes(int count)
    {
        byte[] bytes = new byte[count];
        for (int i = 0; i < count; i++)
            bytes[i] = (byte)Input.ReadByte();
        return bytes;
    }
}
