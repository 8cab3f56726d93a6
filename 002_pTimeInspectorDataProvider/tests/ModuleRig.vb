''' <summary>
''' A connected PHY driver on a module: NIPM12Device on the module stand-in's pseudo-terminal
''' ("serial"), FTDI_I2C_Device on the cable stand-in ("i2c", the register file written into module
''' 80) or EthPM_Multichannel on the module stand-in's TCP port ("lan", channel 0). Every module
''' starts from stubs/Module/module800.txt, and is probed after connecting.
''' </summary>
Public Class ModuleRig
    Implements IDisposable

    Public PHY As PHYclass
    Public Port As Integer = 0
    Public Connected As Boolean
    Public Probed As Boolean
    Public RegisterFile As String = Path.GetTempFileName()
    Public Shared ReadOnly Root As String = FindRoot()
    Private socat As Process
    Private link As String

    Public Sub New(kind As String, Optional options As String = "")
        File.Copy(Path.Combine(Root, "stubs", "Module", "module800.txt"), RegisterFile, True)
        Select Case kind
            Case "serial"
                link = Path.Combine(Path.GetTempPath(), "ttyModule" & Guid.NewGuid().ToString("N").Substring(0, 8))
                StartModule(link, options)
                While Not File.Exists(link)
                    Threading.Thread.Sleep(50)
                End While
                PHY = New NIPM12Device
                Connected = PHY.ConnectDevice(PHYclass.ConnectMode.SERIAL_DIRECT, link)
            Case "lan"
                Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
                listener.Start()
                Dim tcp = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
                listener.Stop()
                StartModule(tcp.ToString(), options)
                WaitForListener(tcp)
                PHY = New EthPM_Multichannel
                Connected = PHY.ConnectDevice(PHYclass.ConnectMode.LAN, "127.0.0.1:" & tcp)
            Case Else
                Dim cable = "RIG" & Guid.NewGuid().ToString("N").Substring(0, 8)
                Environment.SetEnvironmentVariable("FTD2XX_CABLES", cable & "=C232HM-EDHSL-0")
                Environment.SetEnvironmentVariable("FTD2XX_MODULES", "80")
                Dim i2c As New FTDI_I2C_Device
                Connected = i2c.ConnectDevice(PHYclass.ConnectMode.I2C, cable)
                Port = 80
                For Each register In FileRegisters()
                    i2c.FDC.RegisterModuleWrite(80, CUShort(register.Key), i2c.GetBytesSingle(register.Value))
                Next
                PHY = i2c
        End Select
        ' As the program does: probe the module once it is connected, when the serial module's
        ' answer to the AT+MACHINE that ConnectDevice leaves unread has arrived.
        Threading.Thread.Sleep(300)
        Probed = PHY.ProbeConnection()
    End Sub

    Private Shared Function FindRoot() As String
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "stubs", "module.sh"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function

    Private Sub StartModule(port As String, options As String)
        Dim start As New ProcessStartInfo("bash", """" & Path.Combine(Root, "stubs", "module.sh") & """ " & port & " """ & RegisterFile & """ " & options)
        start.UseShellExecute = False
        socat = Process.Start(start)
    End Sub

    Private Shared Sub WaitForListener(port As Integer)
        For i = 1 To 100
            Try
                Using probe As New Net.Sockets.TcpClient("127.0.0.1", port)
                End Using
                Return
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(50)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' A register as the module keeps it: from the register file after a SAVE on a module
    ''' stand-in, straight from the module on the cable stand-in, which has no EEPROM of its own.
    ''' </summary>
    Public Function Saved(address As Integer) As Double
        If TypeOf PHY Is FTDI_I2C_Device Then
            Dim i2c = CType(PHY, FTDI_I2C_Device)
            Return i2c.BAToSingle(i2c.FDC.RegisterModuleRead(80, address), 0)
        End If
        Dim value As Double = 0
        FileRegisters().TryGetValue(address, value)
        Return value
    End Function

    ''' <summary>
    ''' Channel 0's registers in the register file; flags (true/false) as 1 and 0.
    ''' </summary>
    Private Function FileRegisters() As Dictionary(Of Integer, Double)
        Dim registers As New Dictionary(Of Integer, Double)
        For Each entry In File.ReadAllLines(RegisterFile)
            Dim kv = entry.Split("="c)
            If Not kv(0).Contains(",") Then
                registers(Integer.Parse(kv(0))) = If(kv(1) = "true", 1, If(kv(1) = "false", 0, Double.Parse(kv(1), Globalization.CultureInfo.InvariantCulture)))
            End If
        Next
        Return registers
    End Function

    ''' <summary>
    ''' A one-channel configuration and status container, as the provider builds them.
    ''' </summary>
    Public Function Channels() As List(Of Channel)
        Return New List(Of Channel) From {New Channel(0, "rig\\CH0", "CH1", "PM", Port.ToString(), "", Nothing, 0)}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The module goes first, so that a read still waiting on it ends.
        If socat IsNot Nothing Then
            socat.Kill()
            socat.WaitForExit()
        End If
        PHY.DisconnectDevice()
        If link IsNot Nothing Then
            File.Delete(link)
        End If
    End Sub
End Class
