' Does the part of the program that loads the data provider, on one module:
'   Example serial <port-name> <record-file>   a serial module (NIPM12Device)
'   Example i2c <record-file>                  a module behind a C232HM cable (FTDI_I2C_Device)
'   Example lan <host:port> <record-file>      an Ethernet multichannel module (EthPM_Multichannel)
Module Program
    ''' <summary>
    ''' Counts the NewDataAvailable callbacks. OnData raises it, and Main waits for it to reach 2
    ''' before it stops the recording.
    ''' </summary>
    Private ticks As Integer = 0

    Sub Main(args As String())
        Dim provider As New NIpTimeInspectorDataProvider()
        Dim device As pTI_Device
        Dim connected As Boolean
        ' args(0) picks the PHY: only "serial" and "i2c" are matched, and any other word takes the
        ' LAN branch. The record file is always the last argument, so serial and lan take three
        ' arguments and i2c takes two.
        Select Case args(0)
            Case "serial"
                provider.EnumerateHardware("PM12", pTI_DeviceModel._DEVICE_PMI_1_CHANNEL, "PM12", args(1), "", 0, 1)
                ' ListHardware()(0) takes the first listed device, so the enumeration just above
                ' must have added one.
                device = provider.ListHardware()(0)
                connected = device.PHY.ConnectDevice(PHYclass.ConnectMode.SERIAL_DIRECT, args(1))
            Case "i2c"
                Dim finder As New FTDI_I2C_Device
                Dim cables As New List(Of String)
                Dim modules As New List(Of String)
                ' The first cable found is opened only to list the modules behind it. It is then
                ' released before the listed device's own PHY connects to that same cable below.
                finder.FDC.DiscoveryCable(cables)
                finder.ConnectDevice(PHYclass.ConnectMode.I2C, cables(0))
                finder.FDC.DiscoveryDevice(modules)
                finder.DisconnectDevice()
                Console.WriteLine("Cables: " & String.Join(", ", cables) & "; modules on " & cables(0) & ": " & String.Join(", ", modules))
                ' cables(0) and modules(0) are the first cable and the first module found on it;
                ' if none was found, the indexing throws.
                provider.EnumerateHardware("PM-I2C", pTI_DeviceModel._DEVICE_PM_I2C, "PM-I2C", cables(0), "", modules(0), 1)
                device = provider.ListHardware()(0)
                connected = device.PHY.ConnectDevice(PHYclass.ConnectMode.I2C, cables(0))
            Case Else
                ' EnumerateHardware keeps no Ethernet device, so it is made here.
                device = New pTI_Device("PM-ETH", pTI_DeviceModel._DEVICE_PM_ETH, "PM-ETH", args(1), "", "0", 2)
                ' args(1) is "host:port", which EthPM_Multichannel.ConnectDevice splits at the
                ' colon.
                connected = device.PHY.ConnectDevice(PHYclass.ConnectMode.LAN, args(1))
        End Select
        ' In the LAN branch the count leaves this device out, since it was built directly rather
        ' than enumerated.
        Console.WriteLine("Hardware: " & provider.ListHardware().Count & " listed; " & device.Name & " at " & device.fullPath & ", PHY " & device.PHY.GetType().Name)
        Console.WriteLine("PHY connected: " & connected & ", probe: " & device.ProbeConnection())

        provider.ConnectDevice(device)
        Console.WriteLine("Device status: " & device.Status.ToString())
        Dim paths As New List(Of String)
        ' The same path list connects the channels here and removes them again at the end.
        For Each c In provider.EnumerateChannels()
            Console.WriteLine("Channel " & c.Name & " (" & c.fullPath & ", PHY channel " & c.phy_id & ")")
            paths.Add(c.fullPath)
        Next
        provider.ConnectVritualChannels(paths)

        Dim config = provider.GetEmptyConfiguration()
        Dim running = provider.EnumerateConnectedChannels()
        For i = 0 To running.Count - 1
            Dim ch = running(i)
            ' Channel i gets 55.25 + i volts: 55.25 V for the first channel and 56.25 V for the
            ' second.
            config.GChannels(i).Vbias.value = 55.25 + i
            config.GChannels(i).Vmax.value = 70
            config.GChannels(i).Imax.value = 2.5
            config.GChannels(i).Enabled.value = True
            device.PHY.SetFullConfiguration(config, device.port, i, ch.phy_id)
            ' ReadSNCh stores the serial number in config before GetAllConfiguration runs. There
            ' the serial number decides whether CurrentMode is read: on EthPM_Multichannel, only
            ' above 714.
            Console.WriteLine(ch.Name & ": SN " & device.PHY.ReadSNCh(config, device.port, i, ch.phy_id) & ", firmware " & device.PHY.GetFW(config, device.port, i, ch.phy_id))
            device.PHY.GetAllConfiguration(config, device.port, i, ch.phy_id)
            Console.WriteLine(ch.Name & ": Vbias " & config.GChannels(i).Vbias.value & " V, Vmax " & config.GChannels(i).Vmax.value &
                              " V, Imax " & config.GChannels(i).Imax.value & " mA, HV on " & config.GChannels(i).Enabled.value)
        Next
        provider.SetConfiguration(config)

        ' Both handlers are attached before AcquisitionStart so that the first updates reach them.
        AddHandler provider.AcquisitionStatusChanged, Sub(s) Console.WriteLine("Acquisition " & s.AcqStatus.ToString() & " at " & s.StartTime.ToString("HH:mm:ss"))
        AddHandler provider.NewDataAvailable, AddressOf OnData
        provider.AcquisitionStart(UiDATA.tDataContainer.VOLTAGE)
        provider.StartRecording(args(args.Length - 1))
        ' Polls every 100 ms with no time limit; if no data ever arrives, the loop does not end.
        While ticks < 2
            Threading.Thread.Sleep(100)
        End While
        provider.StopRecording()
        Console.WriteLine("Recorded to " & args(args.Length - 1))

        ' Teardown runs in reverse order: channels first, then the device, then the PHY.
        provider.RemoveVritualChannels(paths)
        provider.RemoveDevice(device)
        Console.WriteLine("Removed: " & provider.EnumerateChannels().Count & " channels left, device status " & device.Status.ToString() & ", PHY disconnected: " & device.PHY.DisconnectDevice())
    End Sub

    Private Sub OnData(data As UiDATA)
        For Each c In data.Channels
            ' Only index 0 of each data array is printed.
            Console.WriteLine("Data " & c.ChannelName & ": Vout " & c.VoltageData(0) & " V, Iout " & c.CurrentData(0) & " mA, T " & c.TemperatureData(0) & ", HV " & c.HVOnOffData(0))
        Next
        ' Interlocked keeps the increment whole when the callback runs on a thread other than
        ' Main's.
        Threading.Interlocked.Increment(ticks)
    End Sub
End Module
