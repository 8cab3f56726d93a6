// STAND-IN: FTDI's managed driver needs its native ftd2xx library and drives a C232HM cable, a
// device; neither can be had here. This replaces the driver and the cable with the I2C modules on
// it, with only the members that FTDI_IIC_ADAPTER calls.
//
// Which cables are attached and where modules answer are settings, read at each call:
//   FTD2XX_CABLES   the attached cables as serial=description pairs joined by ';',
//                   e.g. "FT0001=C232HM-EDHSL-0;FT0002=TTL-232R-3V3"
//   FTD2XX_MODULES  the 7-bit addresses (decimal) at which modules answer on every cable, e.g. "80,81"
// After SetBitMode(…, 0x02) Write runs the MPSSE commands: the pins drive SCL (bit 0) and SDA
// (bit 1, open drain), and each module plays its side of the bus from the line levels. What the
// engine reads back is queued for GetRxBytesAvailable and Read at once.
using System;
using System.Collections.Generic;
using System.Linq;

namespace FTD2XX_NET
{
    public class FTDI
    {
        public enum FT_STATUS
        {
            FT_OK = 0,
            FT_INVALID_HANDLE,
            FT_DEVICE_NOT_FOUND,
            FT_DEVICE_NOT_OPENED,
            FT_IO_ERROR,
            FT_INVALID_PARAMETER
        }

        public class FT_FLOW_CONTROL
        {
            public const ushort FT_FLOW_RTS_CTS = 0x0100;
        }

        public class FT_DEVICE_INFO_NODE
        {
            public string Description;
            public string SerialNumber;
        }

        // Module registers belong to the cable, whichever FTDI object opens it: "serial/address/register".
        private static readonly Dictionary<string, byte[]> Registers = new Dictionary<string, byte[]>();

        private string openSerial;
        private byte bitMode;
        private readonly Queue<byte> rxQueue = new Queue<byte>();

        // Low-byte pins as the engine drives them, and the levels on the bus.
        private byte pinValue = 0xFF, pinDirection;
        private bool scl = true, sda = true;

        // The module side: its state, the bits of the current byte, and whether it pulls SDA low.
        private enum BusState { Idle, Address, Writing, Reading }
        private BusState state = BusState.Idle;
        private int bitCount, byteIndex, sendIndex, moduleAddress;
        private byte shiftIn, outByte, register;
        private bool moduleHoldsSdaLow, masterAck;
        private readonly byte[] written = new byte[4];

        private static List<KeyValuePair<string, string>> AttachedCables()
        {
            return (Environment.GetEnvironmentVariable("FTD2XX_CABLES") ?? "")
                .Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(c => c.Split('='))
                .Select(p => new KeyValuePair<string, string>(p[0].Trim(), p.Length > 1 ? p[1].Trim() : ""))
                .ToList();
        }

        private static bool ModuleAnswers(int address)
        {
            return (Environment.GetEnvironmentVariable("FTD2XX_MODULES") ?? "")
                .Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries)
                .Any(a => int.TryParse(a.Trim(), out int m) && m == address);
        }

        public FT_STATUS GetNumberOfDevices(ref uint devcount)
        {
            devcount = (uint)AttachedCables().Count;
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS GetDeviceList(FT_DEVICE_INFO_NODE[] devicelist)
        {
            List<KeyValuePair<string, string>> cables = AttachedCables();
            if (devicelist.Length < cables.Count)
                return FT_STATUS.FT_INVALID_PARAMETER;
            for (int i = 0; i < cables.Count; i++)
                devicelist[i] = new FT_DEVICE_INFO_NODE { SerialNumber = cables[i].Key, Description = cables[i].Value };
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS OpenBySerialNumber(string serialnumber)
        {
            if (!AttachedCables().Any(c => c.Key == serialnumber))
                return FT_STATUS.FT_DEVICE_NOT_FOUND;
            openSerial = serialnumber;
            bitMode = 0;
            rxQueue.Clear();
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS Close()
        {
            if (openSerial == null)
                return FT_STATUS.FT_INVALID_HANDLE;
            openSerial = null;
            return FT_STATUS.FT_OK;
        }

        private FT_STATUS IfOpen()
        {
            return openSerial == null ? FT_STATUS.FT_DEVICE_NOT_OPENED : FT_STATUS.FT_OK;
        }

        public FT_STATUS SetTimeouts(uint readTimeout, uint writeTimeout) { return IfOpen(); }

        public FT_STATUS SetLatency(byte latency) { return IfOpen(); }

        public FT_STATUS SetFlowControl(ushort flowControl, byte xon, byte xoff) { return IfOpen(); }

        public FT_STATUS SetBitMode(byte mask, byte bitmode)
        {
            if (openSerial != null)
                bitMode = bitmode;
            return IfOpen();
        }

        public FT_STATUS GetRxBytesAvailable(ref uint rxQueueBytes)
        {
            rxQueueBytes = (uint)rxQueue.Count;
            return IfOpen();
        }

        public FT_STATUS Read(byte[] dataBuffer, uint numBytesToRead, ref uint numBytesRead)
        {
            numBytesRead = 0;
            if (openSerial == null)
                return FT_STATUS.FT_DEVICE_NOT_OPENED;
            while (numBytesRead < numBytesToRead && rxQueue.Count > 0)
                dataBuffer[numBytesRead++] = rxQueue.Dequeue();
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS Write(byte[] dataBuffer, uint numBytesToWrite, ref uint numBytesWritten)
        {
            numBytesWritten = 0;
            if (openSerial == null)
                return FT_STATUS.FT_DEVICE_NOT_OPENED;
            if (bitMode == 0x02)
                RunMpsse(dataBuffer, (int)numBytesToWrite);
            numBytesWritten = numBytesToWrite;
            return FT_STATUS.FT_OK;
        }

        // MPSSE lengths are the count minus one.
        private void RunMpsse(byte[] b, int n)
        {
            int i = 0;
            while (i < n)
            {
                byte op = b[i++];
                switch (op)
                {
                    case 0x80: // low-byte pin values and directions
                        pinValue = b[i++];
                        pinDirection = b[i++];
                        UpdateLines();
                        break;
                    case 0x11: // clock bytes out, MSB first
                        {
                            int count = (b[i] | (b[i + 1] << 8)) + 1;
                            i += 2;
                            for (int k = 0; k < count; k++)
                                ClockOut(b[i++], 8);
                            break;
                        }
                    case 0x13: // clock bits out, MSB first
                        {
                            int bits = b[i++] + 1;
                            ClockOut(b[i++], bits);
                            break;
                        }
                    case 0x20: // clock bytes in
                        {
                            int count = (b[i] | (b[i + 1] << 8)) + 1;
                            i += 2;
                            for (int k = 0; k < count; k++)
                                rxQueue.Enqueue(ClockIn(8));
                            break;
                        }
                    case 0x22: // clock bits in; they arrive in the low bits
                        rxQueue.Enqueue(ClockIn(b[i++] + 1));
                        break;
                    case 0x86: // clock divisor
                    case 0x9E: // open-drain pins, low and high byte
                        i += 2;
                        break;
                    case 0x87: // send immediate
                    case 0x8A: // divide by 5 off
                    case 0x97: // adaptive clocking off
                    case 0x8C: // 3-phase clocking on
                    case 0x85: // loopback off
                        break;
                    default: // bad command: the engine echoes 0xFA and the opcode
                        rxQueue.Enqueue(0xFA);
                        rxQueue.Enqueue(op);
                        break;
                }
            }
        }

        private void SetPin(int bit, bool high)
        {
            pinValue = (byte)(high ? pinValue | (1 << bit) : pinValue & ~(1 << bit));
            UpdateLines();
        }

        private void ClockOut(byte data, int bits)
        {
            for (int k = 0; k < bits; k++)
            {
                SetPin(1, (data & (0x80 >> k)) != 0);
                SetPin(0, true);
                SetPin(0, false);
            }
        }

        private byte ClockIn(int bits)
        {
            int value = 0;
            for (int k = 0; k < bits; k++)
            {
                SetPin(0, true);
                value = (value << 1) | (sda ? 1 : 0);
                SetPin(0, false);
            }
            return (byte)value;
        }

        // Open drain: a line is low while an output drives it low (or the module holds SDA low).
        private void UpdateLines()
        {
            bool newScl = !((pinDirection & 0x01) != 0 && (pinValue & 0x01) == 0);
            bool newSda = !(EngineHoldsSdaLow() || moduleHoldsSdaLow);
            bool oldScl = scl, oldSda = sda;
            scl = newScl;
            sda = newSda;
            if (oldScl && newScl && oldSda != newSda)
            {
                if (newSda)
                    state = BusState.Idle; // STOP
                else
                    StartCondition();
            }
            else if (!oldScl && newScl)
                ClockRise();
            else if (oldScl && !newScl)
                ClockFall();
        }

        private bool EngineHoldsSdaLow()
        {
            return (pinDirection & 0x02) != 0 && (pinValue & 0x02) == 0;
        }

        private void DriveSda(bool low)
        {
            moduleHoldsSdaLow = low;
            sda = !(EngineHoldsSdaLow() || low);
        }

        private void StartCondition()
        {
            state = BusState.Address;
            bitCount = 0;
            shiftIn = 0;
        }

        private void ClockRise()
        {
            if (state == BusState.Idle)
                return;
            if (bitCount < 8 && state != BusState.Reading)
                shiftIn = (byte)((shiftIn << 1) | (sda ? 1 : 0));
            else if (bitCount == 8 && state == BusState.Reading)
                masterAck = !sda;
            bitCount++;
        }

        private void ClockFall()
        {
            if (state == BusState.Idle)
                return;
            if (bitCount == 8)
            {
                if (state == BusState.Address)
                    DriveSda(AddressByte());
                else if (state == BusState.Writing)
                    DriveSda(DataByte());
                else
                    DriveSda(false); // released for the master's ACK
            }
            else if (bitCount == 9)
            {
                bitCount = 0;
                DriveSda(false);
                if (state == BusState.Reading)
                {
                    if (sendIndex >= 0 && !masterAck)
                    {
                        state = BusState.Idle;
                        return;
                    }
                    sendIndex++;
                    byte[] value = RegisterValue(moduleAddress, register);
                    outByte = value[sendIndex % 4]; // while the master ACKs, the register repeats
                    DriveSda((outByte & 0x80) == 0);
                }
            }
            else if (state == BusState.Reading && bitCount > 0)
                DriveSda((outByte & (0x80 >> bitCount)) == 0);
        }

        // Returns whether the module ACKs its address.
        private bool AddressByte()
        {
            int address = shiftIn >> 1;
            if (!ModuleAnswers(address))
            {
                state = BusState.Idle;
                return false;
            }
            moduleAddress = address;
            if ((shiftIn & 0x01) != 0)
            {
                state = BusState.Reading;
                sendIndex = -1;
            }
            else
            {
                state = BusState.Writing;
                byteIndex = 0;
            }
            return true;
        }

        // A write is the register byte, the count byte, then four data bytes stored in the register.
        private bool DataByte()
        {
            if (byteIndex == 0)
                register = shiftIn;
            else if (byteIndex >= 2 && byteIndex < 6)
            {
                written[byteIndex - 2] = shiftIn;
                if (byteIndex == 5)
                    Registers[RegisterKey(moduleAddress, register)] = (byte[])written.Clone();
            }
            byteIndex++;
            return true;
        }

        private string RegisterKey(int address, byte reg)
        {
            return openSerial + "/" + address + "/" + reg;
        }

        private byte[] RegisterValue(int address, byte reg)
        {
            return Registers.TryGetValue(RegisterKey(address, reg), out byte[] value) ? value : new byte[4];
        }
    }
}
