''' <summary>
''' NIpTimeInspectorDataProvider as the program joins it to its devices: polled devices are modules
''' behind the cable stand-in, found and connected as the example does.
''' </summary>
Public Class ProviderTests
    Implements IDisposable

    ''' <summary>
    ''' Every provider a test creates is kept here so that Dispose can stop its polling afterwards.
    ''' </summary>
    Private ReadOnly providers As New List(Of NIpTimeInspectorDataProvider)

    Private Function NewProvider() As NIpTimeInspectorDataProvider
        Dim provider As New NIpTimeInspectorDataProvider()
        providers.Add(provider)
        Return provider
    End Function

    ' Stops the polling of every provider made here before the next test uses the adapter.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removing each provider's running channels ends its polling. Taking the paths from
        ' EnumerateConnectedChannels covers channels the test connected itself as well as those
        ' ConnectI2C added.
        For Each provider In providers
            provider.RemoveVritualChannels(provider.EnumerateConnectedChannels().Select(Function(c) c.fullPath).ToList())
        Next
        ' The pause lets a poll already under way finish before the next test resets the cable
        ' environment variables.
        Threading.Thread.Sleep(200)
    End Sub

    ''' <summary>
    ''' Lists, connects and runs an I2C module with 56.25 V out and its output on.
    ''' </summary>
    Private Function ConnectI2C(provider As NIpTimeInspectorDataProvider) As pTI_Device
        ' A fresh cable name on each call keeps this test's cable apart from any earlier one.
        ' FTD2XX_CABLES maps the name to a cable model, and FTD2XX_MODULES puts a module at
        ' address 80, which matches the address passed to EnumerateHardware.
        Dim cable = "PROV" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Environment.SetEnvironmentVariable("FTD2XX_CABLES", cable & "=C232HM-DDHSL-0")
        Environment.SetEnvironmentVariable("FTD2XX_MODULES", "80")
        provider.EnumerateHardware("PM-I2C", pTI_DeviceModel._DEVICE_PM_I2C, "PM-I2C", cable, "", 80, 1)
        ' EnumerateHardware appends, so the device just listed is the last one, even when a test
        ' listed others before it.
        Dim device = provider.ListHardware().Last()
        Dim i2c = CType(device.PHY, FTDI_I2C_Device)
        ' The test connects the cable itself and writes the module's state before handing the
        ' device to the provider. This way the first poll already sees a bias of 55.5, the output
        ' on, and 56.25 in register &HE7.
        Assert.True(i2c.ConnectDevice(PHYclass.ConnectMode.I2C, cable))
        i2c.SetBias(55.5, 80, 0, 0)
        i2c.SetHVONOFF(1, 80, 0, 0)
        ' The polled voltage and the recorded Vout are expected to be this 56.25, not the 55.5
        ' bias, which shows up as Vset.
        i2c.FDC.RegisterModuleWrite(80, &HE7, i2c.GetBytesSingle(56.25))
        provider.ConnectDevice(device)
        provider.ConnectVritualChannels(device.channels.Select(Function(c) c.fullPath).ToList())
        Return device
    End Function

    ''' <summary>
    ''' Waits up to five seconds for the next NewDataAvailable and returns Nothing if none comes.
    ''' Tests use that Nothing to prove that no poll produced data.
    ''' </summary>
    Private Shared Function NextData(provider As NIpTimeInspectorDataProvider) As UiDATA
        Dim received As UiDATA = Nothing
        Dim arrived As New Threading.ManualResetEvent(False)
        Dim handler As NIpTimeInspectorDataProvider.NewDataAvailableEventHandler = Sub(d)
                                                                                      received = d
                                                                                      arrived.Set()
                                                                                  End Sub
        AddHandler provider.NewDataAvailable, handler
        arrived.WaitOne(5000)
        ' The handler is removed so that a later call starts clean, without an earlier handler
        ' still writing into its own variables.
        RemoveHandler provider.NewDataAvailable, handler
        Return received
    End Function

    <Fact>
    Public Sub Hardware_list_keeps_serial_and_I2C_devices()
        Dim provider = NewProvider()
        provider.EnumerateHardware("A", pTI_DeviceModel._DEVICE_PMI_1_CHANNEL, "PM12", "/dev/ttyUSB5", "1", 0, 1)
        provider.EnumerateHardware("B", pTI_DeviceModel._DEVICE_PM_I2C, "PM-I2C", "FT01", "2", 80, 1)
        provider.EnumerateHardware("C", pTI_DeviceModel._DEVICE_PM_ETH, "PM-ETH", "localhost:5025", "3", 0, 2)
        provider.EnumerateHardware("D", pTI_DeviceModel._DEVICE_PMI_4_CHANNEL, "PM4", "/dev/ttyUSB6", "4", 0, 4)
        Dim listed = provider.ListHardware()
        ' The ETH and four-channel entries are expected to stay off the list; only the serial
        ' one-channel and I2C models are kept, each with its own PHY type.
        Assert.Equal({"A", "B"}, listed.Select(Function(d) d.Name))
        Assert.IsType(Of NIPM12Device)(listed(0).PHY)
        Assert.IsType(Of FTDI_I2C_Device)(listed(1).PHY)
        Assert.Equal("/dev/ttyUSB5\\CH0", listed(0).channels(0).fullPath)
        provider.ClearHardware()
        Assert.Empty(provider.ListHardware())
    End Sub

    <Fact>
    Public Sub Connecting_a_device_adds_its_virtual_channels_and_removing_takes_them()
        Dim provider = NewProvider()
        Dim eth As New pTI_Device("ETH", pTI_DeviceModel._DEVICE_PM_ETH, "PM-ETH", "eth", "", "0", 2)
        provider.EnumerateHardware("I2C", pTI_DeviceModel._DEVICE_PM_I2C, "PM-I2C", "cable", "", 80, 1)
        Dim i2c = provider.ListHardware()(0)
        provider.ConnectDevice(eth)
        provider.ConnectDevice(i2c)
        ' This second device has the same port "eth", so it is expected to add nothing: the count
        ' stays at three channels.
        provider.ConnectDevice(New pTI_Device("again", pTI_DeviceModel._DEVICE_PM_ETH, "PM-ETH", "eth", "", "0", 2))
        Assert.Equal(pTI_BoardStatus._IDLE_UNCONFIGURED, eth.Status)
        Assert.IsType(Of EthPM_Multichannel)(eth.PHY)
        ' Channel names run across the whole provider (CH1 to CH3), while phy_id restarts at 0 on
        ' each device.
        Assert.Equal({"CH1", "CH2", "CH3"}, provider.EnumerateChannels().Select(Function(c) c.Name))
        Assert.Equal({0, 1, 0}, provider.EnumerateChannels().Select(Function(c) c.phy_id))

        provider.RemoveDevice(eth)
        Assert.Equal(pTI_BoardStatus._DISCONNECTED, eth.Status)
        Assert.Equal({"cable\\CH0"}, provider.EnumerateChannels().Select(Function(c) c.fullPath))
        Assert.Equal(1, provider.ListHardware().Count)
    End Sub

    <Fact>
    Public Sub Chosen_channels_are_the_running_ones()
        Dim provider = NewProvider()
        provider.ConnectDevice(New pTI_Device("ETH", pTI_DeviceModel._DEVICE_PM_ETH, "PM-ETH", "eth", "", "0", 2))
        Assert.Empty(provider.EnumerateConnectedChannels())
        ' The unknown path and the repeated one are expected to be ignored, which leaves a single
        ' running channel.
        provider.ConnectVritualChannels(New List(Of String) From {"eth\\CH1", "unknown", "eth\\CH1"})
        Dim running = provider.EnumerateConnectedChannels()
        Assert.Equal({"eth\\CH1"}, running.Select(Function(c) c.fullPath))
        Assert.Equal(1, running(0).phy_id)
        provider.RemoveVritualChannels(New List(Of String) From {"eth\\CH1"})
        Assert.Empty(provider.EnumerateConnectedChannels())
        Assert.Equal(2, provider.EnumerateChannels().Count)
    End Sub

    <Fact>
    Public Sub Configuration_objects_follow_the_running_channels()
        Dim provider = NewProvider()
        provider.ConnectDevice(New pTI_Device("ETH", pTI_DeviceModel._DEVICE_PM_ETH, "PM-ETH", "eth", "", "0", 2))
        provider.ConnectVritualChannels(New List(Of String) From {"eth\\CH0", "eth\\CH1"})
        Dim config = provider.GetEmptyConfiguration()
        Assert.Equal({"eth\\CH0", "eth\\CH1"}, config.GChannels.Select(Function(g) g.FullPath))
        Assert.Equal(2, config.CChannels.Count)
        ' An empty configuration gets one entry per running channel, with a Vbias default of 50.0.
        Assert.Equal(50.0, config.GChannels(1).Vbias.value)
        provider.SetConfiguration(config)
        ' Assert.Same requires that the provider keeps the very object it was given.
        Assert.Same(config, provider.GetConfiguration())
    End Sub

    <Fact>
    Public Sub Polling_reads_each_running_channel_and_raises_NewDataAvailable()
        Dim provider = NewProvider()
        ConnectI2C(provider)
        Dim data = NextData(provider)
        Assert.NotNull(data)
        Assert.Equal("CH1", data.Channels(0).ChannelName)
        ' 56.25 is the value written to register &HE7 in ConnectI2C, and the 1 is from SetHVONOFF.
        Assert.Equal(56.25, data.Channels(0).VoltageData(0))
        Assert.Equal(1, data.Channels(0).HVOnOffData(0))
    End Sub

    <Fact>
    Public Sub A_channel_that_cannot_be_read_is_left_out_and_the_others_are_polled()
        Dim provider = NewProvider()
        ' A serial module whose port was never opened: its reading fails on every poll.
        provider.EnumerateHardware("PM12", pTI_DeviceModel._DEVICE_PMI_1_CHANNEL, "PM12", "/dev/ttyNONE", "", 0, 1)
        ' Connecting and choosing this channel succeeds even though the port does not exist; the
        ' failure only shows up when the channel is read.
        provider.ConnectDevice(provider.ListHardware()(0))
        provider.ConnectVritualChannels(New List(Of String) From {"/dev/ttyNONE\\CH0"})
        Dim i2c = ConnectI2C(provider)
        Dim data = NextData(provider)
        Assert.NotNull(data)
        ' The data carries only the I2C channel: the unreadable one is dropped from the data, and
        ' the poll still completes.
        Assert.Equal({i2c.channels(0).fullPath}, data.Channels.Select(Function(c) c.fullpath))
        Assert.Equal(56.25, data.Channels(0).VoltageData(0))
    End Sub

    <Fact>
    Public Sub AcquisitionStart_runs_with_running_channels_only()
        Dim provider = NewProvider()
        Dim changes As New List(Of tAcquisitionStatus)
        AddHandler provider.AcquisitionStatusChanged, Sub(s) changes.Add(s)
        ' With no running channels, the start is expected to raise no status change.
        provider.AcquisitionStart(UiDATA.tDataContainer.VOLTAGE)
        Assert.Empty(changes)

        ConnectI2C(provider)
        provider.AcquisitionStart(UiDATA.tDataContainer.VOLTAGE)
        Assert.Equal(1, changes.Count)
        Assert.Equal(tAcquisitionStatus.tAcqStatus._RUNNING, changes(0).AcqStatus)
        Assert.Equal(2, changes(0).ICR.Length)
        Assert.InRange(changes(0).StartTime, Now.AddSeconds(-5), Now)
    End Sub

    <Fact>
    Public Sub Recording_writes_a_header_and_a_row_a_poll_until_stopped()
        Dim provider = NewProvider()
        Dim file = Path.GetTempFileName()
        ' GetTempFileName creates the file, so it is deleted here. StartRecording then makes it
        ' anew, and the header is its first line.
        IO.File.Delete(file)
        ConnectI2C(provider)
        provider.StartRecording(file)
        Assert.StartsWith("Vset[CH1], Vout[CH1], ON_OFF[CH1],", IO.File.ReadAllText(file))
        Assert.NotNull(NextData(provider))
        ' After StopRecording the next poll still raises data, but the file is expected to hold
        ' only the header and the one row from the poll before.
        provider.StopRecording()
        Assert.NotNull(NextData(provider))
        Dim lines = IO.File.ReadAllLines(file)
        Assert.Equal(2, lines.Length)
        ' Row columns follow the header order, Vset, Vout and ON_OFF, and the row has as many
        ' comma-separated fields as the header.
        Assert.StartsWith("55.5, 56.25, 1, ", lines(1))
        Assert.Equal(lines(0).Split(","c).Length, lines(1).Split(","c).Length)
    End Sub

    <Fact>
    Public Sub A_device_that_times_out_is_dropped_from_polling()
        ' The rig's module is started with --no-firmware, and the test expects this device's reads
        ' to time out.
        Using rig As New ModuleRig("serial", "--no-firmware")
            Dim provider = NewProvider()
            Dim device As New pTI_Device("PM12", pTI_DeviceModel._DEVICE_PMI_1_CHANNEL, "PM12", "serial", "", "0", 1)
            ' The device takes the rig's already connected and probed PHY, so the provider polls
            ' through the rig's pseudo-terminal. The path "serial" only names the channel.
            device.PHY = rig.PHY
            provider.ConnectDevice(device)
            provider.ConnectVritualChannels(New List(Of String) From {"serial\\CH0"})
            ' The device gives no data within five seconds, and its channel is no longer running
            ' afterwards.
            Assert.Null(NextData(provider))
            Assert.Empty(provider.EnumerateConnectedChannels())
        End Using
    End Sub

    <Fact>
    Public Sub comportConfig_sets_115200_8N1_and_the_port()
        ' The port is never opened; comportConfig is expected to set only its properties.
        Dim port As New Ports.SerialPort()
        NewProvider().comportConfig(port, "/dev/ttyUSB3")
        Assert.Equal(115200, port.BaudRate)
        Assert.Equal(8, port.DataBits)
        Assert.Equal(Ports.StopBits.One, port.StopBits)
        Assert.Equal(Ports.Parity.None, port.Parity)
        Assert.Equal("/dev/ttyUSB3", port.PortName)
    End Sub
End Class
