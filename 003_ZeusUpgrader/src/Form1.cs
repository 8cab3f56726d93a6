/*
 * Reads a connected module's stored parameters over a serial AT-command link and saves them to a
 * recovery text file named by serial number. It then flashes a chosen hex file with an external
 * uploader process, reconnects, and writes the saved parameters back before sending a reboot
 * command. button2_Click drives the order: SaveEepromParameters (through Connect and the Read
 * helpers) fills RegistersValues, the port is closed while the uploader runs, then
 * WriteEepromParameters (through Connect and the Write helpers) sends the array back.
 * RegistersValues, serial_number and comport are shared by both phases. If the module does not
 * answer or reports serial number 1, the array is loaded from a recovery file the user picks.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.IO.Ports;
using System.Globalization;
using System.IO;
using System.Diagnostics;
using System.Threading;
using ArduinoUploader;


namespace ZeusUpgrader
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Exit codes for the uploader process; button2_Click compares the process exit code only
        /// with Success.
        /// </summary>
        private enum StatusCodes
        {
            Success = 0,
            ArduinoUploaderException = 1,
            GeneralRuntimeException = 2
        };
        string FileName = "";
        /// <summary>
        /// One port object shared by Connect, every Read and Write helper, and the Close calls in
        /// button2_Click; Connect reassigns its settings each time.
        /// </summary>
        SerialPort comport = new SerialPort();
        /// <summary>
        /// Numbers sent to or parsed from the module use the invariant culture, so the decimal
        /// point is a dot whatever the PC's regional settings are.
        /// </summary>
        System.Globalization.CultureInfo invC = System.Globalization.CultureInfo.InvariantCulture;
        
        /// <summary>
        /// Slot layout: 0–44 hold addresses 0–44, 51–86 hold addresses 51–86, and 87–90 hold
        /// addresses 251–254. Slots 45–50 are read by no loop and keep the 0 set at the start of a
        /// save. Slots hold boxed double, decimal or int depending on which reader filled them, and
        /// Convert.To* turns them back into the right type on write-back.
        /// </summary>
        object[] RegistersValues = new object[91]; 
        /// <summary>
        /// Set only by reading address 254 in SaveEepromParameters; loading a recovery file fills
        /// slot 90 but leaves this field unchanged. Values above 714 switch ReadDecimal and
        /// WriteDecimal to the scaled GETb/SETb commands.
        /// </summary>
        int serial_number;
        /// <summary>
        /// Roaming application-data subfolder; SaveEepromParameters creates it before the first
        /// write if it does not exist.
        /// </summary>
        string RecoveryFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Sample_Devices";
        string FirmwarePath = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
        /// <summary>
        /// Holds either the path just written by a save or the file the user picked in
        /// UseRecoveryFile.
        /// </summary>
        string RecoveryFilePath = "";       

        public Form1()
        {
            InitializeComponent();            
        }
                
        /// <summary>
        /// comboBox1 is a drop-down list, so the user can pick only a name added here; until a port
        /// is picked, comboBox1.Text is empty and Connect fails to open the port.
        /// </summary>
        public void SPRefresh()
        {
            comboBox1.Items.Clear();
            foreach (string s in SerialPort.GetPortNames())
            {
                comboBox1.Items.Add(s);
            }
        }        

        private void Form1_Load(object sender, EventArgs e)
        {
            // Add version
            this.Text = "Zeus Firmware Upgrader - version: " + System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion;
            // The title is set first from the executing assembly's file version, then the port
            // list is filled.
            SPRefresh(); 
        }

        private void button3_Click(object sender, EventArgs e)
        {
            SPRefresh();
        }

        /// <summary>
        /// Opens the picked file only to check that it can be read, then closes it at once. Only
        /// the path is kept in textBox1, and button2_Click later passes it to the uploader.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            Stream myStream = null;
            OpenFileDialog fd = new OpenFileDialog();
            fd.Filter = "Microcontroller Firmware (*.hex)|*.hex|All files (*.*)|*.*";            
            // FilterIndex is 1-based, so 2 selects the "All files" pair and files other than .hex
            // are listed by default.
            fd.FilterIndex = 2;
            fd.InitialDirectory = FirmwarePath;            
            fd.RestoreDirectory = true;
            if (fd.ShowDialog() == DialogResult.OK)
            {                
                try
                {
                    if ((myStream = fd.OpenFile()) != null)
                    {
                        using (myStream)
                        {
                            textBox1.Text = fd.FileName;
                            myStream.Close();
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Error: Could not read file from disk. Original error: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// The order matters: parameters are saved while the old firmware still answers, the port
        /// is released, the uploader flashes the board, and then the parameters are written back.
        /// The uploader gets the same port name, so this process must not hold the port open while
        /// it runs.
        /// </summary>
        private void button2_Click(object sender, EventArgs e)
        {
            if (textBox1.Text == "")
            {
                MessageBox.Show("Please select a firmware file.");
            }
            else
            {                
                if (SaveEepromParameters())
                {
                    try
                    {
                        comport.Close();
                    }
                    catch
                    {
                        MessageBox.Show("Can not close port");
                    }

                    ProcessStartInfo start = new ProcessStartInfo();

                    start.FileName = "ArduinoSketchUploader.exe";
                    // Example: port COM3 and file C:\fw\a.hex give -p COM3 -m UnoR3 -f
                    // "C:\fw\a.hex". Quote marks are stripped from the path so it cannot break the
                    // surrounding quoting.
                    start.Arguments = "-p " + comboBox1.Text + " -m UnoR3 -f \"" + textBox1.Text.Replace("\"", "") + "\"";
                    Process proc = Process.Start(start);
                    // Blocks the UI thread until the upload process ends.
                    proc.WaitForExit();

                    // On a nonzero exit code the saved parameters are not written back and no
                    // message is shown.
                    if (proc.ExitCode == (int)StatusCodes.Success)
                    {
                        // The port was closed before the upload, so this normally holds.
                        // WriteEepromParameters reopens the port through Connect.
                        if (!comport.IsOpen)
                        {
                            if (WriteEepromParameters())
                            {
                                MessageBox.Show("Success!");
                            }
                            // Released, so that the next Start can connect again.
                            comport.Close();
                        }
                    }
                }
                else
                {
                    // SaveEepromParameters returns false when the user cancels the recovery prompt
                    // or its file dialog, or the recovery file fails to load.
                    Application.Exit();
                }
            }
        }                

        /// <summary>
        /// Returns true when the parameters were read and saved, or when a recovery file was loaded
        /// in their place. Every slot is zeroed first, so slots that are not read hold 0 rather
        /// than values left from an earlier Start.
        /// </summary>
        private bool SaveEepromParameters()
        {
            for (int i = 0; i < 91; i++)
            {
                RegistersValues[i] = 0;
            }

            // Read EEPROM data and save into the file
            if (Connect())
            {
                // ReadInt returns 0 on a timeout or an unparsable reply. 0 is not 1, so a module
                // that goes quiet after Connect succeeds still follows the save path.
                serial_number = ReadInt(254); // Detect serial number

                // A reported serial number of 1 is handled like an unreachable module: nothing
                // more is read, and the user is asked for a recovery file.
                if (serial_number == 1)
                {
                    return UseRecoveryFile();
                }
                else
                { // Save parameters to the recovery file
                    // Read LOGIC PARAMETERS
                    for (int i = 0; i < 31; i++)
                    {
                        // Addresses 0, 29 and 30 are read as 0/1 flags, 22 as a double, and the
                        // rest of 0–30 as decimals. The non-short-circuit | acts like || here
                        // because every operand is a plain comparison.
                        if ((i == 0) | (i == 29) | (i == 30))
                        {
                            RegistersValues[i] = ReadBool(i);
                        }
                        else
                        {
                            if (i == 22)  // Reset fraction
                            {
                                RegistersValues[i] = ReadDouble(i);
                            }
                            else
                            {
                                RegistersValues[i] = ReadDecimal(i);
                            }
                        }
                    }

                    //Read ANALOG PARAMETERS
                    for (int i = 31; i < 45; i++)
                    {
                        // In the 31–44 block only address 32 is a flag.
                        if (i == 32)
                        {
                            RegistersValues[i] = ReadBool(i); // Inverting pulse flag                    
                        }
                        else
                        {
                            RegistersValues[i] = ReadDecimal(i);
                        }
                    }

                    // Read analyzer parameters
                    for (int i = 51; i < (51 + 36); i++)
                    {
                        // The offsets give addresses 65–71 and 78–81 read as integers; 51–64,
                        // 72–77 and 82–86 are read as decimals. WriteEepromParameters writes back
                        // with the same grouping.
                        if (((i >= (51 + 14)) && (i <= (51 + 20))) || ((i >= (51 + 27)) && (i <= (51 + 30)))) // Address / Module settings -> ReadInt
                        {
                            RegistersValues[i] = ReadInt(i);
                        }
                        else
                        {
                            RegistersValues[i] = ReadDecimal(i);
                        }

                    }

                    // Zeus Extended Parameters: Serial number, Module ID
                    for (int i = (51 + 200); i < (51 + 204); i++)
                    {
                        if (i == (51 + 203))
                        {
                            // Addresses 251 to 254 are stored in array slots 87 to 90, the free
                            // slots after the analyzer parameters (address - 164). Address 254,
                            // the serial number, goes to slot 90, which names the recovery file.
                            RegistersValues[i - 164] = ReadInt(i);
                        }
                        else
                        {
                            // Addresses 251, 252 and 253 are read as doubles into slots 87, 88 and
                            // 89.
                            RegistersValues[i - 164] = ReadDouble(i);
                        }
                    }

                    // Example: serial number 812 gives Recovery_812.txt in the recovery folder. A
                    // failed serial read gives Recovery_0.txt. A later save with the same serial
                    // number replaces the file.
                    RecoveryFilePath = RecoveryFolderPath + "\\Recovery_" + Convert.ToString(RegistersValues[90]) + ".txt";

                    if (!Directory.Exists(RecoveryFolderPath))
                    {
                        Directory.CreateDirectory(RecoveryFolderPath);
                    }

                    string EEPROM_Data_out = "";

                    for (int i = 0; i < 91; i++)
                    {
                        // One value per line in slot order 0–90. Convert.ToString uses the current
                        // culture, and so does Convert.ToDecimal in UseRecoveryFile, so a file
                        // reads back correctly under the same regional settings.
                        EEPROM_Data_out = EEPROM_Data_out + Convert.ToString(RegistersValues[i]) + Environment.NewLine;
                    }

                    File.WriteAllText(RecoveryFilePath, EEPROM_Data_out);

                    return true; // Saved successfully                                      
                }
            }
            else
            {
                return UseRecoveryFile();
            }
        }

        /// <summary>
        /// Returns false if the user cancels the warning or the file dialog, or if reading fails.
        /// Returns true once 91 lines have been parsed into RegistersValues.
        /// </summary>
        private bool UseRecoveryFile()
        {
            DialogResult button = MessageBox.Show(
    "The module does not respond. The selected COM port could be wrong or the module firmware is corrupted. Please check the connection. Continue and choose a recovery file?",
    "Critical Warning",
    MessageBoxButtons.OKCancel,
    MessageBoxIcon.Exclamation,
    // Set the default button:
    MessageBoxDefaultButton.Button1,
    // Place the options on the message window:
    MessageBoxOptions.DefaultDesktopOnly,
    // Show Help button:
    false);

            if (button == DialogResult.Cancel)
            {
                return false;
            }
            
            // Reading the recovery file                
            Stream myStream = null;
            OpenFileDialog fd = new OpenFileDialog();
            fd.Filter = "Microcontroller Recovery (*.txt)|*.txt|All files (*.*)|*.*";
            fd.FilterIndex = 2;
            // Starts in the folder where SaveEepromParameters writes its files.
            fd.InitialDirectory = RecoveryFolderPath;
            if (fd.ShowDialog() == DialogResult.OK)
            {
                try
                {
                    if ((myStream = fd.OpenFile()) != null)
                    {
                        RecoveryFilePath = fd.FileName;

                        using (var sr = new StreamReader(myStream, Encoding.UTF8, true, 1))
                        {  // Use StreamReader instead of system File.ReadAllLines(), pending out of memory issue
                            int NParameter = 0; // Parameters count                                                              
                            for (NParameter = 0; NParameter < 91; NParameter++)
                            {
                                if (NParameter == 90)
                                {
                                    RegistersValues[NParameter] = Convert.ToInt32(sr.ReadLine());
                                }
                                else
                                {
                                    RegistersValues[NParameter] = Convert.ToDecimal(sr.ReadLine());                                    
                                }
                            }
                        }
                    }

                    fd.Dispose();

                }
                catch (Exception ex)
                {
                    MessageBox.Show("Error: Could not read file from disk. Original error: " + ex.Message);
                    return false;
                }
            }
            else
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Opens the port picked in comboBox1 at 115200 baud, 8 data bits, no parity, one stop bit.
        /// It discards pending input, waits for start-up, sends "AT" and reads one line. It returns
        /// true only when that line contains "ERROR"; any other reply, or no bytes within 300 ms,
        /// returns false. If the port opened, it stays open after a false return.
        /// </summary>
        private bool Connect()
        {
            comport.BaudRate = 115200;
            comport.DataBits = 8;
            comport.StopBits = StopBits.One;
            comport.Parity = Parity.None;
            comport.PortName = comboBox1.Text;           

            try
            {
                comport.Open();                                
            }            
            catch(System.Exception ex)
            {
                MessageBox.Show("Connection error: portprog.Open()");
            }

            if (!comport.IsOpen)
            {
                return false;
            }

            // Drops any output that arrived since the port opened, so the next line read belongs
            // to the AT request.
            comport.ReadExisting();                
            System.Threading.Thread.Sleep(3000); // Pending board start-up
            comport.WriteLine("AT");
            System.Threading.Thread.Sleep(300);

            if (comport.BytesToRead > 0)
            {
                    // Waits for a full line using whichever ReadTimeout a helper set last.
                    string data_in = comport.ReadLine();                    
                    if (data_in.Contains("ERROR"))
                    {
                        // These two commands are sent without reading their replies. Any reply
                        // lines are dropped once they have had time to arrive, so that the next
                        // read gets the answer to its own request.
                        comport.WriteLine("AT+MACHINE");
                        comport.WriteLine("AT+NIPROGSNPD");
                        System.Threading.Thread.Sleep(300);
                        comport.ReadExisting();
                        return true;
                    }
                    else
                    {
                        return false;
                    }
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Returns 0 or 1 as a double. Only a reply containing "OK=false" gives 0, and a read
        /// timeout is treated as that reply; "OK=true" or any other text gives 1.
        /// </summary>
        private double ReadBool(int address)
        {
            comport.ReadTimeout = 300;

            if (comport.IsOpen)
            {
                // Stale input is discarded before each request so the line read is the reply to
                // this address.
                comport.ReadExisting();
                comport.WriteLine("AT+GET," + address);
                string data_in = "";

                try
                {
                    data_in = comport.ReadLine();
                }
                catch (Exception ex)
                {
                    data_in = "OK=false";
                }

                if (data_in.Contains("OK=false"))
                {
                    return 0;
                }
                else
                {
                    return 1;
                }
            }
            else
            {
                MessageBox.Show("Port closed");
                return 0;
            }
        }

        /// <summary>
        /// Strips "OK=" and parses the rest with the invariant culture: "OK=0.25" gives 0.25. A
        /// timeout or an unparsable reply returns 0, the same as a real zero.
        /// </summary>
        private double ReadDouble(int address)
        {
            double value = 0;
            if (comport.IsOpen)
            {
                comport.ReadTimeout = 300;
                comport.ReadExisting();
                comport.WriteLine("AT+GET," + address);
                string data_in;
                try
                {
                    data_in = comport.ReadLine();
                }
                catch (Exception ex)
                {
                    return value;
                }

                string RetData = data_in.Replace("OK=", "");

                try
                {
                    value = Convert.ToDouble(RetData, invC);
                }
                catch (Exception ex)
                {
                    value = 0;
                }

                return value;
            }
            else
            {
                MessageBox.Show("Port closed");
                return value;
            }
        }

        /// <summary>
        /// Same request and parsing as ReadDouble but as Int32: "OK=812" gives 812, while "OK=1.5"
        /// fails to parse and gives 0.
        /// </summary>
        private int ReadInt(int address)
        {
            int value = 0;

            if (comport.IsOpen)
            {

            comport.ReadTimeout = 300;
            comport.ReadExisting();
            comport.WriteLine("AT+GET," + address);
            string data_in;
            try
            {
                data_in = comport.ReadLine();
            }
            catch (Exception ex)
            {
                return value;
            }

            string RetData = data_in.Replace("OK=", "");

            try
            {
                value = Convert.ToInt32(RetData,invC);
            }
            catch (Exception ex)
            {
                value = 0;
            }

            return value;
            }
            else
            {
                MessageBox.Show("Port closed");
                return value;
            }
        }

        /// <summary>
        /// Above serial 714 it sends GETb and divides the reply by 10000: "OK=12345" gives 1.2345.
        /// Otherwise it sends GET and takes the number as is. A timeout or a parse failure returns
        /// 0.
        /// </summary>
        private decimal ReadDecimal(int address)
        {
            decimal value = 0;
            if (comport.IsOpen)
            {
                comport.ReadTimeout = 300;
                comport.ReadExisting();

                if (serial_number > 714)
                {
                    comport.WriteLine("AT+GETb," + address);
                }
                else
                {
                    comport.WriteLine("AT+GET," + address);
                }

                string data_in;
                try
                {
                    data_in = comport.ReadLine();
                }
                catch (Exception ex)
                {
                    return value;
                }

                string RetData = data_in.Replace("OK=", "");

                try
                {
                    if (serial_number > 714)
                    {
                        value = Convert.ToDecimal(RetData, invC) / 10000m;
                    }
                    else
                    {
                        value = Convert.ToDecimal(RetData, invC);
                    }
                }
                catch (Exception ex)
                {
                    value = 0;
                }

                return value;
            }
            else
            {
                MessageBox.Show("Port closed");
                return value;
            }
        }

        /// <summary>
        /// Sends GETALL and splits the single reply line on ';': "OK=1;2;3" gives {"1","2","3"}.
        /// The empty 30-slot array comes back only on a timeout or a closed port; otherwise the
        /// length equals the number of fields.
        /// </summary>
        private string[] ReadAll()
        {
            string[] value30 = new string[30];
            if (comport.IsOpen)
            {
                comport.ReadTimeout = 300;
                comport.ReadExisting();
                comport.WriteLine("AT+GETALL");
                string data_in;
                try
                {
                    data_in = comport.ReadLine();
                }
                catch (Exception ex)
                {
                    return value30;
                }

                string RetData = data_in.Replace("OK=", "");

                value30 = RetData.Split(';');

                return value30;
            }
            else
            {
                MessageBox.Show("Port closed");
                return value30;
            }
        }        
        
        /// <summary>
        /// Reconnects, then writes every slot group with the writer for its type, then sends the
        /// reboot command. Results of the individual writes are not checked; only the reply after
        /// the reboot decides the return value.
        /// </summary>
        private bool WriteEepromParameters()
        {
            if (Connect())
            {
                // Logic parameters                
                for (int i = 0; i < 45; i++)
                {
                    // Slots 1, 36, 39 and 40 are read as decimals but written here as integers.
                    if ((i == 0) | (i == 1) | (i == 29) | (i == 30) | (i == 32) | (i == 36) | (i == 39)| (i == 40)) // Boolean parameters
                    {
                        // Convert.ToInt32 rounds a decimal or double to the nearest integer, ties
                        // to even: 1.5 gives 2 and 2.5 gives 2.
                        WriteInt(i, Convert.ToInt32(RegistersValues[i]));
                    }
                    else // Decimal parameters    
                    {
                        if (i == 22) // Reset_GS - Reset fraction                    
                        {
                            WriteDouble(i, Convert.ToDouble(RegistersValues[i]));
                        }
                        else
                        {
                            WriteDecimal(i, Convert.ToDecimal(RegistersValues[i]));
                        }
                    }

                    
                }

                // Analog Parameters
                for (int i = 51; i < (51 + 14); i++)
                {
                    WriteDecimal(i, Convert.ToDecimal(RegistersValues[i]));                    
                }
                
                // Offsets 14–20, addresses 65–71; the upper bound is inclusive, unlike the
                // neighbouring loops.
                for (int i = (51 + 14); i <= (51 + 20); i++) // Integer board configuration parameters
                {                    
                    WriteInt(i, Convert.ToInt32(RegistersValues[i]));
                }
                
                for (int i = (51 + 21); i < (51 + 27); i++) // Decimal parameters       
                {
                    WriteDecimal(i, Convert.ToDecimal(RegistersValues[i]));                    
                }
                
                for (int i = (51 + 27); i < (51 + 31); i++) // Integer parameters
                {
                    WriteInt(i, Convert.ToInt32(RegistersValues[i]));                    
                }                

                for (int i = (51 + 31); i < (51 + 36); i++) // Analog parameters    
                {
                        WriteDecimal(i, Convert.ToDecimal(RegistersValues[i]));                    
                }

                // Zeus Extended Parameters: Serial number, Module ID
                for (int i = (51 + 200); i < (51 + 204); i++)
                {
                    // Addresses 251 and 254 are written as integers from slots 87 and 90, and 253
                    // as a double from slot 89.
                    if ((i == (51 + 200)) | (i == (51 + 203)))  // Integer parameters
                    {                        
                        WriteInt(i, Convert.ToInt32(RegistersValues[i - 164]));
                    }
                    else
                    {
                        // Address 252 (slot 88) is read during the save but is not written back.
                        if (i != (51 + 201))
                        {
                            WriteDouble(i, Convert.ToDouble(RegistersValues[i - 164]));                        
                        }
                    }
                }

                // Reboot               
                WriteInt((51 + 204), 1);                              

                // WriteInt has already used up one reply line. This read waits up to 3 s for a
                // further line and returns true only if it contains "OK".
                comport.ReadTimeout = 3000;
                string data_in ="";
                try
                {
                    data_in = comport.ReadLine();
                }
                catch (Exception ex)
                {
                    data_in = "ERROR";
                }

                if (data_in.Contains("OK"))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Sends "AT+SET,address,value" and reads one reply line within 300 ms; true if the line
        /// contains "OK". On a closed port, ReadLine throws after the message box, and the catch
        /// turns that into false.
        /// </summary>
        private bool WriteInt(int address, int value)
        {
            if (comport.IsOpen)
            {
                comport.WriteLine("AT+SET," + address + "," + value);
            }
            else
            {
                MessageBox.Show("Port closed");
            }

            comport.ReadTimeout = 300; // ms            
            string data_in;
            try
            {
                data_in = comport.ReadLine();
            }
            catch (Exception ex)
            {
                data_in = "ERROR";
            }

            if (data_in.Contains("OK"))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Rounds to 9 places, formats with the current culture, then swaps a comma for a dot, so a
        /// comma-decimal culture still sends "0.125". Example: 0.1234567891234 becomes
        /// "0.123456789".
        /// </summary>
        private bool WriteDouble(int address, double value)
        {
            string number = Convert.ToString(Math.Round(value, 9));           

            if (number.Contains(","))
            {
                number = number.Replace(",", ".");
            }

            if (comport.IsOpen)
            {
                comport.WriteLine("AT+SET," + address + "," + number);              
            }
            else
            {
                MessageBox.Show("Port closed");
            }
            comport.ReadTimeout = 300; // ms            
            string data_in;
            try
            {
                data_in = comport.ReadLine();
            }
            catch (Exception ex)
            {
                data_in = "ERROR";
            }

            if (data_in.Contains("OK"))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Above serial 714 the value is multiplied by 10000, mirroring ReadDecimal: 1.2345 is sent
        /// as "12345.00000000000000" with SETb. Otherwise it is rounded to 9 places and always
        /// printed with 14 decimals, so 0.5 is sent as "0.50000000000000". The reply is checked as
        /// in WriteInt.
        /// </summary>
        private bool WriteDecimal(int address, decimal value)
        {            
            if (comport.IsOpen)
            {
                if (serial_number > 714)
                {
                    string number = Math.Round(value * 10000m, 9).ToString("0.00000000000000", invC);
                    comport.WriteLine("AT+SETb," + address + "," + number);                    
                }
                else
                {
                    string number = Math.Round(value, 9).ToString("0.00000000000000", invC);
                    comport.WriteLine("AT+SET," + address + "," + number);
                }
            }
            else
            {
                MessageBox.Show("Port closed");
            }

            
            comport.ReadTimeout = 300; // ms            
            string data_in;
            try
            {
                data_in = comport.ReadLine();
            }
            catch (Exception ex)
            {
                data_in = "ERROR";
            }

            if (data_in.Contains("OK"))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Sends uploader log messages to the console; Error prints only the message, not the
        /// exception, and Trace discards its input.
        /// </summary>
        private class ArduinoSketchUploaderLogger : IArduinoUploaderLogger
        {
            public void Error(string message, Exception exception)
            {
                Console.WriteLine(message);
            }

            public void Warn(string message)
            {
                Console.WriteLine(message);
            }

            public void Info(string message)
            {
                Console.WriteLine(message);
            }

            public void Debug(string message)
            {
                Console.WriteLine(message);
            }

            public void Trace(string message)
            {
            }
        }
    }
}
