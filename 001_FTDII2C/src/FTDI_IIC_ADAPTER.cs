using FTD2XX_NET;
using System;
using System.Collections.Generic;
using System.Threading;

namespace FTDI_I2C
{
    /// <summary>
    /// Talks to an I2C bus through the MPSSE engine of an FTDI cable. Call ConnectCable and then
    /// Initialization before any bus method. Status methods return 0 on success and 1 on failure.
    /// </summary>
    public class FTDI_IIC_ADAPTER
    {
        /* Global variables */
        private FTDI myFtdiDevice = new FTDI();
        /// <summary>
        /// These fields are static, so every instance shares them. Transfers through two instances
        /// must not overlap, or they will overwrite each other's buffers and results.
        /// </summary>
        private static byte AppStatus = 0;
        private static byte I2C_Status = 0;
        FTDI.FT_STATUS ftStatus = FTDI.FT_STATUS.FT_OK;
        private uint NumBytesSent = 0;
        private static uint BytesAvailable = 0;
        private static uint NumBytesRead = 0;
        private static uint NumBytesToSend = 0;
        private static uint NumBytesToRead = 0;
        private uint devcount = 0;
        /// <summary>
        /// The longest sequence built here is the START at 57 bytes (18 groups of 3, plus 3), well
        /// inside 500.
        /// </summary>
        private static byte[] MPSSEbuffer = new byte[500]; //Data to be sent to FT2232HL is stored here
        private static byte[] InputBuffer = new byte[500];
        private static byte[] InputBuffer2 = new byte[500];
        FTDI.FT_DEVICE_INFO_NODE[] devicelist;
        private static byte GPIO_Low_Dat = 0;
        private static byte GPIO_Low_Dir = 0;
        private static byte ADbusReadVal = 0; //AD bus read back value                                        
        private static byte ACbusReadVal = 0; //AC bus read back value 
        /// <summary>
        /// Set by the two Send...AndCheckACK methods. Callers must read it straight after the call,
        /// before the next send overwrites it.
        /// </summary>
        private static bool I2C_Ack = false;

        //I2C signals on ADbus
        //D0=SCL
        //D1=SDAout
        //D2=SDAin
        //D3-D7=not used

        //0=I/p and 1=O/p configuration of SDA and SCL.Note the LSB bits 0,1 used only, thus
        //defined binary configuration as xxxxxx00.
        private const byte I2C_Dir_SDAin_SCLin = 0b00000000;
        /// <summary>
        /// Bit 2 (SDAin) is never set in any direction constant, so that pin always stays an input.
        /// </summary>
        private const byte I2C_Dir_SDAin_SCLout = 0b00000001;
        private const byte I2C_Dir_SDAout_SCLout = 0b00000011;
        private const byte I2C_Dir_SDAout_SCLin = 0b00000010;

        //Value of SDAout and SCL
        private const byte I2C_Data_SDAhi_SCLhi = 0b00000011;
        private const byte I2C_Data_SDAlo_SCLhi = 0b00000001;
        private const byte I2C_Data_SDAlo_SCLlo = 0b00000000;
        private const byte I2C_Data_SDAhi_SCLlo = 0b00000010;

        /* MPSSE command definitions */
        //MSB first byte in
        private const byte MSB_FALLING_EDGE_CLOCK_BYTE_IN = 0x24;
        private const byte MSB_RISING_EDGE_CLOCK_BYTE_IN = 0x20;

        //MSB first byte out
        private const byte MSB_FALLING_EDGE_CLOCK_BYTE_OUT = 0x11;
        
        //MSB first bit in
        private const byte MSB_DOWN_EDGE_CLOCK_BIT_IN = 0x26;

        //MSB first byte in
        private const byte MSB_UP_EDGE_CLOCK_BYTE_IN = 0x20;
        //MSB first byte out
        private const byte MSB_UP_EDGE_CLOCK_BYTE_OUT = 0x10;
        
        //MSB first bit in
        private const byte MSB_RISING_EDGE_CLOCK_BIT_IN = 0x22;
        //MSB first bit out
        private const byte MSB_FALLING_EDGE_CLOCK_BIT_OUT = 0x13;

        /// <summary>
        /// Worked number: 1 + 0x07C6 = 1991, times 2 is 3982, and 60 MHz / 3982 ≈ 15.07 kHz.
        /// </summary>
        private const uint ClockDivisor = 0x07C6;        // Value of clock divisor, SCL Frequency = 60/((1+0x07C6)*2) (MHz) = 15kHz.

        /* Function declarations */

        public FTDI_IIC_ADAPTER()
        {
        }

        /// <summary>
        /// Appends the serial numbers of matching cables and never clears the list. Returns true
        /// whenever the driver lists devices, even if none match. Returns false when no device is
        /// attached, on a driver error, or on an exception.
        /// </summary>
        public bool DiscoveryCable(ref List<string> FoundDevice)
        {
            try
            {
                ftStatus = myFtdiDevice.GetNumberOfDevices(ref devcount);
                if (ftStatus == FTDI.FT_STATUS.FT_OK)
                {
                    if (devcount != 0)
                    {
                        devicelist = new FTDI.FT_DEVICE_INFO_NODE[devcount];
                        ftStatus = myFtdiDevice.GetDeviceList(devicelist);
                        if (ftStatus == FTDI.FT_STATUS.FT_OK)
                        {
                            int i = 0;
                            for (i = 0; i < devcount; i++)
                            {
                                // This is an exact, case-sensitive match on the description
                                // string.
                                if (devicelist[i].Description == "C232HM-EDHSL-0" || devicelist[i].Description == "C232HM-DDHSL-0")
                                    FoundDevice.Add(devicelist[i].SerialNumber);
                            }
                            return true;
                        }
                        else
                            return false;
                        
                    }
                    return false;

                }
                else
                    return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns false on a driver error or an exception. Initialization must still run before
        /// bus use.
        /// </summary>
        public bool ConnectCable(string SerialNumber)
        {
            try
            {
                ftStatus = myFtdiDevice.OpenBySerialNumber(SerialNumber);
                if (ftStatus == FTDI.FT_STATUS.FT_OK)
                {
                    return true;
                }
                else
                    return false;
                
            }
            catch
            {
                return false;
            }

        }

        public bool DisconnectCable()
        {
            try
            {
                ftStatus = myFtdiDevice.Close();
                if (ftStatus == FTDI.FT_STATUS.FT_OK)
                {
                    return true;
                }
                else
                    return false;

            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Probes each 7-bit address from 1 to 0x7F with a write-address byte. Address 0 is never
        /// probed. An address is listed only if it ACKs and its STOP is sent. It is listed as a
        /// decimal string, e.g. 0x50 becomes "80". Returns true if at least one address answered.
        /// </summary>
        public bool DiscoveryDevice(ref List<string> FoundDevice)
        {
            bool isDiscovery = false;

            for (uint i=0x1; i<=0x7F; i++)
            {
                AppStatus = I2C_SetStart();
                if (AppStatus == 0)
                {
                    AppStatus = I2C_SendDeviceAddrAndCheckACK((byte)i, false);
                    if (AppStatus == 0)
                    {
                        if (I2C_Ack == true)
                        {
                            AppStatus = I2C_SetStop();
                            if (AppStatus == 0)
                            {
                                FoundDevice.Add(i.ToString());
                                
                                isDiscovery = true;
                                
                            }
                            
                        }
                            
                        else
                            I2C_SetStop();
                    }
                }

            }
            if (isDiscovery == true)
            {
                return true;
            }
            else
                return false;

            
        }

        /// <summary>
        /// Needs an open cable. Returns 0 only after the mode switch, the echo check and the clock
        /// and pin setup have all succeeded.
        /// </summary>
        public byte Initialization()
        {
            byte GPPD = 0;
            byte GPPDDIR = 0;

            //=============================================
            //COMMUNICATION SETTING WITH FT2232(HL)
            //=============================================
            NumBytesToSend = 0;            /* Clear output buffer */

            ftStatus = FTDI.FT_STATUS.FT_OK;
            // FT_OK is 0, so OR-ing keeps the result nonzero if any call failed. Which call failed
            // is lost.
            ftStatus |= myFtdiDevice.SetTimeouts(5000, 5000);
            ftStatus |= myFtdiDevice.SetLatency(16);      // Set the latency timer Value to 16mSec
            ftStatus |= myFtdiDevice.SetFlowControl(FTDI.FT_FLOW_CONTROL.FT_FLOW_RTS_CTS, 0x00, 0x00);    // Turn on flow control to synchronous mode

            /* Set up MPSSE mode */
            /* Set bit mode to all controlled by MPSSE */
            ftStatus |= myFtdiDevice.SetBitMode(0x0, 0x00);
            // Mode 0 resets the bit mode first, and MPSSE (0x02) is enabled only after that reset.
            ftStatus |= myFtdiDevice.SetBitMode(0x0, 0x02);//MPSSE mode is 0x02  

            //Check the communication 
            if (ftStatus != FTDI.FT_STATUS.FT_OK)
                return 1;    // Exit with error

            // Discards stale input so the echo check below reads only the reply to this command.
            I2C_Status = FlushBuffer();
            //============================================
            // VERIFY THAT FT2232(HL) IS IN MPSSE MODE
            //============================================

            // Send an invalid command (xAA) and check for the echo (xFA and xAA)
            NumBytesToSend = 0;            /* Clear output buffer */

            MPSSEbuffer[NumBytesToSend++] = 0xAA; //add xAA

            I2C_Status = Send_Data(NumBytesToSend);
            if (I2C_Status != 0)
                return 1;

            NumBytesToRead = 2;
            I2C_Status = Receive_Data(2);      // Read 2 bytes from device
            if (I2C_Status != 0)
                return 1;

            if ((InputBuffer2[0] != '\xFA') || (InputBuffer2[1] != '\xAA'))   // Check if the two bytes are as expected first the xFA xAA indicating that an invalid command is received.
            {
                return 1;
            }

            //	Send an invalid command 0xAB and check for the Echo
            NumBytesToSend = 0;			/* Clear output buffer */
            // A second, different bad command shows the echo follows the byte just sent and is not
            // leftover data.
            MPSSEbuffer[NumBytesToSend++] = 0xAB;		/* Add BAD command AB */
            I2C_Status = Send_Data(NumBytesToSend);
            if (I2C_Status != 0)
                return 1;

            NumBytesToRead = 2;
            I2C_Status = Receive_Data(2);		// Read 2 bytes from device
            if (I2C_Status != 0)
                return 1;

            if ((InputBuffer2[0] != '\xFA') || (InputBuffer2[1] != '\xAB'))   // Check if the two bytes are as expected first the xFA xAB indicating that an invalid command is received.
            {
                return 1;
            }

            // ===============================
            // INITIALIZE THE FT2232(HL) FOR MPSSE (I2C) COMMUNICATION
            // ===============================

            NumBytesToSend = 0;			/* Clear output buffer */

            MPSSEbuffer[NumBytesToSend++] = 0x8A;          // Ensure divided by 5 is disabled for 60Mhz master clock
            MPSSEbuffer[NumBytesToSend++] = 0x97;			// Turn off adaptive clocking
            MPSSEbuffer[NumBytesToSend++] = 0x8C;          // Enable 3 phase data clocking, used by I2C to allow data on both clock edges
            MPSSEbuffer[NumBytesToSend++] = 0x86;			//Command to set clock divisor
            // The divisor goes low byte first: 0xC6, then 0x07.
            MPSSEbuffer[NumBytesToSend++] = (byte)(ClockDivisor & 0xFF);
            MPSSEbuffer[NumBytesToSend++] = (byte)((ClockDivisor >> 8) & 0XFF);
            MPSSEbuffer[NumBytesToSend++] = 0x85;			// Ensure loopback off
            MPSSEbuffer[NumBytesToSend++] = 0x9E;			//Enable 3phase clocks and set the drive 1 pins to be open drain
            MPSSEbuffer[NumBytesToSend++] = 0x07;          //Open drain on bits 0-2 of the low byte
            // Mask for the high byte pins: none of them are open drain.
            MPSSEbuffer[NumBytesToSend++] = 0x00;
            //Output port set-up
            GPPD = (byte)(I2C_Data_SDAhi_SCLhi | (GPIO_Low_Dat & 0xF8));   //SDA and SCL output are high and direction register passed to direction
            // Bits 3..7 come from GPIO_Low_Dat and GPIO_Low_Dir. Both are 0 throughout this class,
            // so those pins end up as inputs. Here GPPD = 0x03 and GPPDDIR = 0x03.
            GPPDDIR = (byte)(I2C_Dir_SDAout_SCLout | (GPIO_Low_Dir & 0xF8));

            MPSSEbuffer[NumBytesToSend++] = 0x80;
            MPSSEbuffer[NumBytesToSend++] = GPPD;          // SDAhi and SCLhi      
            // This leaves the bus idle, with SDA and SCL both high, before the first START.
            MPSSEbuffer[NumBytesToSend++] = GPPDDIR;

            I2C_Status = Send_Data(NumBytesToSend);
            if (I2C_Status != 0)
            {
                return 1;
            }

            return 0;
        }
        /// <summary>
        /// Write phase: device address, the register byte, then byte 3. A repeated START and the
        /// read address follow, then four data bytes are read. Only the low byte of module_reg
        /// reaches the bus; for example, 0x0112 is sent as 0x12.
        /// </summary>
        public byte[] RegisterModuleRead(uint i2caddress, ushort module_reg)
        {
            int datad32val;
            // Every failure path returns this array of four 1 bytes.
            byte[] returndata = { 1, 1, 1 ,1};

            /* I2C read sequence */
            AppStatus = I2C_SetStart();
            if (AppStatus != 0)
                return returndata;

            AppStatus = I2C_SendDeviceAddrAndCheckACK((byte)i2caddress, false);
            if (AppStatus != 0)
                return returndata;
            if (I2C_Ack == false)
            {
                I2C_SetStop();
                return returndata;
            }
                


            AppStatus = I2C_SendByteAndCheckACK((byte)module_reg);
            if (AppStatus != 0)
                return returndata;
            if (I2C_Ack == false)
            {
                I2C_SetStop();
                return returndata;
            }
            AppStatus = I2C_SendByteAndCheckACK(3);
            if (AppStatus != 0)
                return returndata;
            if (I2C_Ack == false)
            {
                I2C_SetStop();
                return returndata;
            }


            // This is a repeated START with no STOP before it, so the bus is kept while the
            // direction changes to read.
            AppStatus = I2C_SetStart();
            if (AppStatus != 0)
                return returndata;

            AppStatus = I2C_SendDeviceAddrAndCheckACK((byte)i2caddress, true);
            if (AppStatus != 0)
                return returndata;
            if (I2C_Ack == false)
            {
                I2C_SetStop();
                return returndata;
            }
            
           
            // The first three bytes are ACKed; the fourth is NACKed so the device releases SDA
            // for the STOP.
            AppStatus = I2C_ReadByte(true);
            if (AppStatus != 0)
                return returndata;
            // The first byte received is the least significant. Bytes 0x01, 0x02, 0x03, 0x04 give
            // 0x04030201.
            datad32val = InputBuffer2[0];

            AppStatus = I2C_ReadByte(true);
            if (AppStatus != 0)
                return returndata;
            datad32val += InputBuffer2[0] << 8;

            AppStatus = I2C_ReadByte(true);
            if (AppStatus != 0)
                return returndata;
            datad32val += InputBuffer2[0] << 16;

            AppStatus = I2C_ReadByte(false);
            if (AppStatus != 0)
                return returndata;
            // If the fourth byte is 0x80 or more, the int goes negative. Its four bytes are
            // unchanged.
            datad32val += InputBuffer2[0] << 24;

            AppStatus = I2C_SetStop();
            if (AppStatus != 0)
                return returndata;

            // GetBytes uses machine byte order. On little-endian hosts, the array matches the
            // order the bytes were read from the bus.
            return BitConverter.GetBytes(datad32val);
        }
        /// <summary>
        /// value must hold at least 4 bytes, or an IndexOutOfRangeException escapes. value[0] is
        /// sent first. Only the low byte of module_reg is sent.
        /// </summary>
        public byte RegisterModuleWrite(uint i2caddress, ushort module_reg, byte[] value)
        {
            /* I2C write sequence */
            AppStatus = I2C_SetStart();
            if (AppStatus != 0)
                return 1;

            AppStatus = I2C_SendDeviceAddrAndCheckACK((byte)i2caddress, false);
            if (AppStatus != 0)
                return 1;
            if (I2C_Ack == false)
            {
                I2C_SetStop();
                return 1;
            }
                
            AppStatus = I2C_SendByteAndCheckACK((byte)module_reg);
            if (AppStatus != 0)
                return 1;
            if (I2C_Ack == false)
            {
                I2C_SetStop();
                return 1;
            }
                
            AppStatus = I2C_SendByteAndCheckACK(3);
            if (AppStatus != 0)
                return 1;
            if (I2C_Ack == false)
            {
                I2C_SetStop();
                return 1;
            }

            AppStatus = I2C_SendByteAndCheckACK(value[0]);
            if (AppStatus != 0)
                return 1;
            if (I2C_Ack == false)
            {
                I2C_SetStop();
                return 1;
            }

            AppStatus = I2C_SendByteAndCheckACK(value[1]);
            if (AppStatus != 0)
                return 1;
            if (I2C_Ack == false)
            {
                I2C_SetStop();
                return 1;
            }

            AppStatus = I2C_SendByteAndCheckACK(value[2]);
            if (AppStatus != 0)
                return 1;
            if (I2C_Ack == false)
            {
                I2C_SetStop();
                return 1;
            }

            AppStatus = I2C_SendByteAndCheckACK(value[3]);
            if (AppStatus != 0)
                return 1;
            if (I2C_Ack == false)
            {
                I2C_SetStop();
                return 1;
            }

            AppStatus = I2C_SetStop();
            if (AppStatus != 0)
                return 1;


            return 0;
        }


        /* I2C FUNCTIONS */

        private byte I2C_SetStart()
        {
            // START is SDA falling while SCL is high, then SCL going low ready for the address
            // byte.
            byte Counter = 0;
            byte GPPD = 0, GPPDDIR = 0;
            NumBytesToSend = 0;            /* Clear output buffer */

            // SDA hi and SCL hi
            GPPD = (byte)(I2C_Data_SDAhi_SCLhi | (GPIO_Low_Dat & 0xF8));
            GPPDDIR = (byte)(I2C_Dir_SDAout_SCLout | (GPIO_Low_Dir & 0xF8));

            // Queuing the same pin state six times holds it for six command periods before the
            // next change.
            for (Counter = 0; Counter < 6; Counter++)
            {
                MPSSEbuffer[NumBytesToSend++] = 0x80;
                MPSSEbuffer[NumBytesToSend++] = GPPD;          // SDA high and SCL high 
                MPSSEbuffer[NumBytesToSend++] = GPPDDIR;
            }

            // SDAlo and SCL hi

            GPPD = (byte)(I2C_Data_SDAlo_SCLhi | (GPIO_Low_Dat & 0xF8));
            GPPDDIR = (byte)(I2C_Dir_SDAout_SCLout | (GPIO_Low_Dir & 0xF8));

            for (Counter = 0; Counter < 6; Counter++)
            {
                MPSSEbuffer[NumBytesToSend++] = 0x80;
                MPSSEbuffer[NumBytesToSend++] = GPPD;          // SDA low and SCL high 
                MPSSEbuffer[NumBytesToSend++] = GPPDDIR;
            }

            // SDAlo and SCL lo

            GPPD = (byte)(I2C_Data_SDAlo_SCLlo | (GPIO_Low_Dat & 0xF8));
            GPPDDIR = (byte)(I2C_Dir_SDAout_SCLout | (GPIO_Low_Dir & 0xF8));

            for (Counter = 0; Counter < 6; Counter++)
            {
                MPSSEbuffer[NumBytesToSend++] = 0x80;
                MPSSEbuffer[NumBytesToSend++] = GPPD;          // SDA low and SCL low 
                MPSSEbuffer[NumBytesToSend++] = GPPDDIR;
            }

            /*As SCLlo before command changing from o/p to i/p causes issue for the I2C messaging as the SDA and SCL front edge at the same time which is interpreted as a STOP...
            So we set the signal SDAhi and SCLlo before changing to an input */
            GPPD = (byte)(I2C_Data_SDAhi_SCLlo | (GPIO_Low_Dat & 0xF8));
            MPSSEbuffer[NumBytesToSend++] = 0x80;
            MPSSEbuffer[NumBytesToSend++] = GPPD;          // SDA high and SCL low 
            MPSSEbuffer[NumBytesToSend++] = GPPDDIR;

            //send to FT2232
            I2C_Status = Send_Data(NumBytesToSend);
            if (I2C_Status != 0)
                return 1;
            else
                return 0;
        }
       

        /// <summary>
        /// Address is the 7-bit address. The shift puts it in bits 7..1 with R/W in bit 0, so 0x50
        /// becomes 0xA0 to write and 0xA1 to read. Any bit 7 of the input is dropped.
        /// </summary>
        private byte I2C_SendDeviceAddrAndCheckACK(byte Address, bool Read)
        {
            byte GPPD = 0, GPPDDIR = 0;

            NumBytesToSend = 0;            /* Clear output buffer */
            Address <<= 1;
            if (Read == true) Address |= 0x1;

            /* Clock the device address out MSB first on -ve edge of the clock*/
            MPSSEbuffer[NumBytesToSend++] = MSB_FALLING_EDGE_CLOCK_BYTE_OUT;		// Clock byte out on -ve Clock Edge MSB first
            // The length 0x0000 means one byte, because MPSSE lengths are the count minus one.
            MPSSEbuffer[NumBytesToSend++] = 0x00;
            MPSSEbuffer[NumBytesToSend++] = 0x00;
            MPSSEbuffer[NumBytesToSend++] = Address;

            /* Get an Ack bit from the I2C EEPROM */
            GPPD = (byte)(I2C_Data_SDAhi_SCLlo | (GPIO_Low_Dat & 0xF8));
            // SDA is released high before the ACK clock so the open-drain line can be pulled low
            // by the device.
            GPPDDIR = (byte)(I2C_Dir_SDAout_SCLout | (GPIO_Low_Dir & 0xF8));

            MPSSEbuffer[NumBytesToSend++] = 0x80;
            MPSSEbuffer[NumBytesToSend++] = GPPD;     //SDAhi and SCLlo
            MPSSEbuffer[NumBytesToSend++] = GPPDDIR;
            MPSSEbuffer[NumBytesToSend++] = MSB_RISING_EDGE_CLOCK_BIT_IN;		// Read device Ack bit 
            // A length of 0 means one bit.
            MPSSEbuffer[NumBytesToSend++] = 0x00;
            // This makes the chip return the sampled bit at once instead of waiting for the 16 ms
            // latency timer.
            MPSSEbuffer[NumBytesToSend++] = 0x87;// Send answer back immediate command

            I2C_Status = Send_Data(NumBytesToSend);
            if (I2C_Status != 0)
            {
                return 1;
            }

            I2C_Status = Receive_Data(1);
            if (I2C_Status != 0)
            {
                return 1;
            }

            // ACK means the device held SDA low. The sampled bit arrives in bit 0.
            if ((InputBuffer2[0] & 0x01) == 0x00)
            {
                I2C_Ack = true;
            }
            else
            {
                I2C_Ack = false;
            }
            return 0;
        }
        /// <summary>
        /// Same frame as the address version, but for a data byte. The result is left in I2C_Ack.
        /// </summary>
        private byte I2C_SendByteAndCheckACK(byte DataByteToSend)
        {
            byte GPPD = 0, GPPDDIR = 0;

            NumBytesToSend = 0;            /* Clear output buffer */

            /* Clock the data byte out MSB first on -ve edge of the clock*/
            MPSSEbuffer[NumBytesToSend++] = MSB_FALLING_EDGE_CLOCK_BYTE_OUT;		// Clock data byte out on -ve Clock Edge MSB first
            MPSSEbuffer[NumBytesToSend++] = 0x00;
            MPSSEbuffer[NumBytesToSend++] = 0x00;
            MPSSEbuffer[NumBytesToSend++] = DataByteToSend;

            /* Get an Ack bit from the I2C EEPROM */
            GPPD = (byte)(I2C_Data_SDAhi_SCLlo  | (GPIO_Low_Dat & 0xF8));
            GPPDDIR = (byte)(I2C_Dir_SDAout_SCLout | (GPIO_Low_Dir & 0xF8));

            MPSSEbuffer[NumBytesToSend++] = 0x80;
            MPSSEbuffer[NumBytesToSend++] = GPPD;         // SDAhi and SCLlo
            MPSSEbuffer[NumBytesToSend++] = GPPDDIR;
            MPSSEbuffer[NumBytesToSend++] = MSB_RISING_EDGE_CLOCK_BIT_IN;		// Read device Ack bit 
            MPSSEbuffer[NumBytesToSend++] = 0x00;

            MPSSEbuffer[NumBytesToSend++] = 0x87;// Send answer back immediate command

            I2C_Status = Send_Data(NumBytesToSend);
            if (I2C_Status != 0)
            {
                return 1;
            }

            I2C_Status = Receive_Data(1);
            if (I2C_Status != 0)
            {
                return 1;
            }

            if ((InputBuffer2[0] & 0x01) == 0x00)
            {
                I2C_Ack = true;
            }
            else
            {
                I2C_Ack = false;
            }
            return 0;
        }
        /// <summary>
        /// Clocks 8 bits in, then drives one bit out: 0 (ACK) when ACK is true and 1 (NACK) when it
        /// is false. SDA is then released. The received byte is left in InputBuffer2[0].
        /// </summary>
        private byte I2C_ReadByte(bool ACK)
        {
            byte GPPD = 0;
            byte GPPDDIR = 0;

            NumBytesToSend = 0;            /* Clear output buffer */

            /* Clock data byte in */
            MPSSEbuffer[NumBytesToSend++] = MSB_RISING_EDGE_CLOCK_BYTE_IN;	// Clock data byte in on +ve Clock Edge
            MPSSEbuffer[NumBytesToSend++] = 0x00;
            MPSSEbuffer[NumBytesToSend++] = 0x00;

            /* Stuff in an ack bit */
            MPSSEbuffer[NumBytesToSend++] = MSB_FALLING_EDGE_CLOCK_BIT_OUT;		// Set up to clock the Ack bit out
            // A length of 0 means one bit, so only the most significant bit of the next byte goes
            // out.
            MPSSEbuffer[NumBytesToSend++] = 0x00;

            if (ACK == true)
                MPSSEbuffer[NumBytesToSend++] = 0x00;	//Send Ack bit 0
            else
                MPSSEbuffer[NumBytesToSend++] = 0xFF;	//Send Ack bit 1

            /* Set SDA high and enable output */
            GPPD = (byte)(I2C_Data_SDAhi_SCLlo | (GPIO_Low_Dat & 0xF8));
            GPPDDIR = (byte)(I2C_Dir_SDAout_SCLout | (GPIO_Low_Dir & 0xF8));

            MPSSEbuffer[NumBytesToSend++] = 0x80;
            MPSSEbuffer[NumBytesToSend++] = GPPD;         // SDAhi and SCLlo
            MPSSEbuffer[NumBytesToSend++] = GPPDDIR;

            MPSSEbuffer[NumBytesToSend++] = 0x87;
            
            I2C_Status = Send_Data(NumBytesToSend);
            if (I2C_Status != 0)
            {
                return 1;
            }
            I2C_Status = Receive_Data(1);
            if (I2C_Status != 0)
            {
                return 1;
            }
            return 0;
        }

        /// <summary>
        /// STOP is SDA rising while SCL is high. Both lines go low first, so SDA changes only while
        /// SCL is low until the last step. The bus is left idle-high.
        /// </summary>
        private byte I2C_SetStop()
        {
            byte Counter = 0;
            byte GPPD = 0;
            byte GPPDDIR = 0;

            NumBytesToSend = 0;            /* Clear output buffer */

            // SDAlo and SCL lo

            GPPD = (byte)(I2C_Data_SDAlo_SCLlo | (GPIO_Low_Dat & 0xF8));

            GPPDDIR = (byte)(I2C_Dir_SDAout_SCLout | (GPIO_Low_Dir & 0xF8));

            for (Counter = 0; Counter < 6; Counter++)
            {
                MPSSEbuffer[NumBytesToSend++] = 0x80;
                MPSSEbuffer[NumBytesToSend++] = GPPD;          // SDA low and SCL low 
                MPSSEbuffer[NumBytesToSend++] = GPPDDIR;
            }

            // SDAlo and SCL hi

            GPPD = (byte)(I2C_Data_SDAlo_SCLhi | (GPIO_Low_Dat & 0xF8));
            GPPDDIR = (byte)(I2C_Dir_SDAout_SCLout | (GPIO_Low_Dir & 0xF8));

            for (Counter = 0; Counter < 6; Counter++)
            {
                MPSSEbuffer[NumBytesToSend++] = 0x80;
                MPSSEbuffer[NumBytesToSend++] = GPPD;          // SDA low and SCL high 
                MPSSEbuffer[NumBytesToSend++] = GPPDDIR;
            }

            // SDAhi and SCL hi

            GPPD = (byte)(I2C_Data_SDAhi_SCLhi | (GPIO_Low_Dat & 0xF8));
            GPPDDIR = (byte)(I2C_Dir_SDAout_SCLout | (GPIO_Low_Dir & 0xF8));

            for (Counter = 0; Counter < 6; Counter++)
            {
                MPSSEbuffer[NumBytesToSend++] = 0x80;
                MPSSEbuffer[NumBytesToSend++] = GPPD;          // SDA high and SCL high 
                MPSSEbuffer[NumBytesToSend++] = GPPDDIR;
            }

            I2C_Status = Send_Data(NumBytesToSend);
            
            if (I2C_Status != 0)
                return 1;           
            else
                return 0;
        }


        /// <summary>
        /// Reads out and discards whatever is waiting in the receive queue. Returns 1 on a driver
        /// error.
        /// </summary>
        private byte FlushBuffer()
        {
            ftStatus = myFtdiDevice.GetRxBytesAvailable(ref BytesAvailable); /* Get the number of bytes in the receive buffer */
            if (ftStatus != 0)
                return 1;

            if (BytesAvailable > 0)
            {
                ftStatus = myFtdiDevice.Read(InputBuffer, BytesAvailable, ref NumBytesRead); /* Read out the data from receive buffer */
                if (ftStatus != 0)
                    return 1;
            }
            return 0;
        }

        /// <summary>
        /// A partial write counts as failure, the same as a driver error.
        /// </summary>
        private byte Send_Data(uint BytesToSend)
        {
            NumBytesToSend = BytesToSend;
            ftStatus = myFtdiDevice.Write(MPSSEbuffer, NumBytesToSend, ref NumBytesSent);
            if ((NumBytesSent != NumBytesToSend) || (ftStatus != 0))
                return 1;

            return 0;

        }

        /// <summary>
        /// Collects at least BytesToRead bytes into InputBuffer2, starting at index 0 on every
        /// call.
        /// </summary>
        private byte Receive_Data(uint BytesToRead)
        {

            uint BytesAvailable = 0;
            uint Counter = 0;
            uint Position = 0;
            uint DataInIndex = 0;
            uint Index = 0;
            bool ErrorCondition = false;
            uint ElementsToRead = 0;

            // The loop ends when enough bytes have arrived or after 5000 polls; a poll that found
            // nothing waits at least 1 ms, so a device that never answers fails after 5 s or more.
            while ((Index < BytesToRead) && ErrorCondition == false)
            {
                ftStatus = myFtdiDevice.GetRxBytesAvailable(ref BytesAvailable);
                if (BytesAvailable > 0 && ftStatus == FTDI.FT_STATUS.FT_OK)            // Check if any error occurred
                {
                    // This takes every queued byte, which can be more than BytesToRead. Callers
                    // look only at the first ones.
                    ftStatus = myFtdiDevice.Read(InputBuffer, BytesAvailable, ref ElementsToRead);  // Read from the device, if no error occurred
                    if ((BytesAvailable == ElementsToRead) && ftStatus == FTDI.FT_STATUS.FT_OK)
                    {
                        for (Position = 0; Position < ElementsToRead; Position++)
                        {
                            InputBuffer2[DataInIndex] = InputBuffer[Position];
                            DataInIndex++;
                        }
                        Index = Index + ElementsToRead;
                    }
                    else
                        return 1;
                }
                Counter++;
                if (Counter == 5000)
                    ErrorCondition = true;
                else
                    Thread.Sleep(BytesAvailable > 0 ? 0 : 1);
            }
            NumBytesRead = Index;
            if (ErrorCondition == true)
                return 1;
            return 0;
        }

    }


}
