' The provider polls on a timer and the I2C adapter keeps its buffers in static fields: no two
' tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each PHY driver on its module: NIPM12Device (serial), FTDI_I2C_Device (i2c) and
''' EthPM_Multichannel (lan).
''' </summary>
Public Class DriverTests

    ''' <summary>
    ''' Each InlineData runs the whole test once on one kind of module, so every assertion must hold
    ''' for all three drivers.
    ''' </summary>
    <Theory>
    <InlineData("serial")>
    <InlineData("i2c")>
    <InlineData("lan")>
    Public Sub Connects_probes_and_reads_the_identity(kind As String)
        ' Using disposes the rig at the end, even when an assertion fails.
        Using rig As New ModuleRig(kind)
            Dim config As New tChannelConfiguration(rig.Channels())
            Assert.True(rig.Connected)
            Assert.True(rig.Probed)
            ' The module is expected to answer with SN 800, firmware 3.1 (checked to 5 decimals),
            ' hardware 2, PD code 12, base address 80 and pin status 1.
            Assert.Equal(800.0, CDbl(rig.PHY.ReadSNCh(config, rig.Port, 0, 0)))
            Assert.Equal(800, config.GChannels(0).SN)
            Assert.Equal(3.1, CDbl(rig.PHY.GetFW(config, rig.Port, 0, 0)), 5)
            Assert.Equal(2.0, CDbl(rig.PHY.GetHW(config, rig.Port, 0, 0)))
            Assert.Equal(12.0, CDbl(rig.PHY.ReadPD(config, rig.Port, 0, 0)))
            Assert.Equal(80.0, CDbl(rig.PHY.GetBaseAddr(config, rig.Port, 0, 0)))
            Assert.Equal(1.0, CDbl(rig.PHY.GetI2CPinStatus(config, rig.Port, 0, 0)))
            ' These check that ReadPD and GetBaseAddr store their reading in config as well as
            ' returning it.
            Assert.Equal(12, config.GChannels(0).Model)
            Assert.Equal(80, config.GChannels(0).i2cBaseAddress)
        End Using
    End Sub

    <Theory>
    <InlineData("serial")>
    <InlineData("i2c")>
    <InlineData("lan")>
    Public Sub Writes_the_configuration_and_reads_it_back(kind As String)
        Using rig As New ModuleRig(kind)
            Dim config As New tChannelConfiguration(rig.Channels())
            With config.GChannels(0)
                ' _TEMPERATURE is expected back as 2. In the same way, the _LUT feedback mode
                ' reads back as 1 and _SiPMTEMPCOEFF as 0.
                .Mode.value = tChannelConfiguration.GeneralConfiguration.tTI_ChannelMode.pTI_ChannelMode._TEMPERATURE
                .Vbias.value = 57.25
                .Ramp.value = 2
                .Vmax.value = 75
                .Imax.value = 3.5
                .PID_Enabled.value = True
                ' HV stays off for the first write; SetMainConfiguration switches it on further
                ' down.
                .Enabled.value = False
            End With
            With config.TChannels(0)
                .Tlim.value = 45
                .Calib1.value = 1.5
                .Calib2.value = -0.25
                .SiPMTempCoeff.value = 21.5
                .Mode.value = tChannelConfiguration.TemperatureConfiguration.tTI_FeedbackMode.pTI_FeedbackMode._LUT
            End With
            config.FChannels(0).AlfaVout.value = 0.5
            config.FChannels(0).AlfaTRef.value = 0.125
            rig.PHY.SetFullConfiguration(config, rig.Port, 0, 0)

            ' A fresh configuration is used, so every value asserted below comes from the module
            ' and not from config.
            Dim back As New tChannelConfiguration(rig.Channels())
            rig.PHY.GetAllConfiguration(back, rig.Port, 0, 0)
            Assert.Equal(2, CInt(back.GChannels(0).Mode.value))
            Assert.Equal(57.25, back.GChannels(0).Vbias.value, 4)
            Assert.Equal(2.0, back.GChannels(0).Ramp.value, 4)
            Assert.Equal(75.0, back.GChannels(0).Vmax.value, 4)
            Assert.Equal(3.5, back.GChannels(0).Imax.value, 4)
            Assert.True(back.GChannels(0).PID_Enabled.value)
            Assert.False(back.GChannels(0).Enabled.value)
            Assert.Equal(45.0, back.TChannels(0).Tlim.value, 4)
            Assert.Equal(1.5, back.TChannels(0).Calib1.value, 4)
            Assert.Equal(-0.25, back.TChannels(0).Calib2.value, 4)
            Assert.Equal(21.5, back.TChannels(0).SiPMTempCoeff.value, 4)
            Assert.Equal(1, CInt(back.TChannels(0).Mode.value))
            Assert.True(back.TChannels(0).SensorT_implemented.value)
            Assert.Equal(0.5, back.FChannels(0).AlfaVout.value, 4)
            ' The test never sets AlfaIout or Vref2, yet 0.3 and 1.002 are expected back.
            Assert.Equal(0.3, back.FChannels(0).AlfaIout.value, 4)
            Assert.Equal(0.125, back.FChannels(0).AlfaTRef.value, 4)
            Assert.Equal(1.002, back.CChannels(0).Vref2.value, 4)

            config.GChannels(0).Vbias.value = 58
            config.GChannels(0).Enabled.value = True
            config.TChannels(0).Mode.value = tChannelConfiguration.TemperatureConfiguration.tTI_FeedbackMode.pTI_FeedbackMode._SiPMTEMPCOEFF
            ' SetMainConfiguration must carry the new bias, the HV state and the feedback mode.
            rig.PHY.SetMainConfiguration(config, rig.Port, 0, 0)
            rig.PHY.GetAllConfiguration(back, rig.Port, 0, 0)
            Assert.Equal(58.0, back.GChannels(0).Vbias.value, 4)
            Assert.True(back.GChannels(0).Enabled.value)
            Assert.Equal(0, CInt(back.TChannels(0).Mode.value))

            With config.CChannels(0)
                .V1.value = 0.00002
                .V2.value = 0.997
                .V3.value = 0.04
                .Vout1.value = 0.00003
                .Vout2.value = 1.003
                .Vout3.value = -0.01
                .Iref1.value = 0.0004
                .Iref2.value = 0.95
                .Iref3.value = 0.002
            End With
            rig.PHY.SetCalibConfiguration(config, rig.Port, 0, 0)
            Dim calibration As New tChannelConfiguration(rig.Channels())
            rig.PHY.ReadCalibration(calibration, rig.Port, 0, 0)
            ' The first nine values follow the order written. The last three, 0.0001, 1.002 and
            ' 0.01, are the Vref values, which SetCalibConfiguration does not write. All twelve
            ' are compared to 6 decimals.
            Dim expected = {0.00002, 0.997, 0.04, 0.00003, 1.003, -0.01, 0.0004, 0.95, 0.002, 0.0001, 1.002, 0.01}
            With calibration.CChannels(0)
                Dim actual = { .V1.value, .V2.value, .V3.value, .Vout1.value, .Vout2.value, .Vout3.value, .Iref1.value, .Iref2.value, .Iref3.value, .Vref1.value, .Vref2.value, .Vref3.value}
                For i = 0 To expected.Length - 1
                    Assert.Equal(expected(i), actual(i), 6)
                Next
            End With
        End Using
    End Sub

    <Theory>
    <InlineData("serial")>
    <InlineData("i2c")>
    <InlineData("lan")>
    Public Sub Single_settings_and_readings(kind As String)
        Using rig As New ModuleRig(kind)
            Dim p = rig.PHY
            ' Every setter below is checked afterwards by its own getter or by
            ' GetAllConfiguration.
            p.SetMode(0, rig.Port, 0, 0)
            p.SetBias(58.5, rig.Port, 0, 0)
            p.SetVCompl(77, rig.Port, 0, 0)
            p.SetICompl(4, rig.Port, 0, 0)
            p.SetTCompl(42, rig.Port, 0, 0)
            p.SetSiPMTC(33, rig.Port, 0, 0)
            p.SetHVONOFF(1, rig.Port, 0, 0)
            p.SetToZero(1, rig.Port, 0, 0)
            p.SetI2CBaseAddr(81, rig.Port, 0, 0)
            p.SetLUT_addr(5, rig.Port, 0, 0)
            p.SetLUT_T(25.5, rig.Port, 0, 0)
            p.SetLUT_V(55.5, rig.Port, 0, 0)
            p.SetLUT_n(7, rig.Port, 0, 0)

            ' A one-channel data container; its channel 0 supplies the ch_phy_id that
            ' GetHVOnOffData reads.
            Dim status As New UiDATA(rig.Channels(), UiDATA.tDataContainer.VOLTAGE, 1, 1)
            Assert.Equal(58.5, CDbl(p.GetBiasVoltageData(rig.Port, 0, 0)), 4)
            Assert.Equal(1, CInt(p.GetHVOnOffData(status.Channels(0))))
            Assert.Equal(1.0, CDbl(p.GetIzero(rig.Port, 0, 0)))
            Assert.Equal(5.0, CDbl(p.GetLUT_addr(rig.Port, 0, 0)))
            Assert.Equal(25.5, CDbl(p.GetLUT_T(rig.Port, 0, 0)), 4)
            Assert.Equal(55.5, CDbl(p.GetLUT_V(rig.Port, 0, 0)), 4)
            Assert.Equal(7.0, CDbl(p.GetLUT_n(rig.Port, 0, 0)))
            Dim config As New tChannelConfiguration(rig.Channels())
            Assert.Equal(81.0, CDbl(p.GetBaseAddr(config, rig.Port, 0, 0)))
            p.GetAllConfiguration(config, rig.Port, 0, 0)
            Assert.Equal(0, CInt(config.GChannels(0).Mode.value))
            Assert.Equal(77.0, config.GChannels(0).Vmax.value, 4)
            Assert.Equal(4.0, config.GChannels(0).Imax.value, 4)
            Assert.Equal(42.0, config.TChannels(0).Tlim.value, 4)
            Assert.Equal(33.0, config.TChannels(0).SiPMTempCoeff.value, 4)
            ' GetTSensor, GetTPID and GetCurrentMode are called only on NIPM12Device, so they are
            ' checked only for the serial kind.
            If TypeOf p Is NIPM12Device Then
                Dim serial = CType(p, NIPM12Device)
                Assert.Equal(1.0, CDbl(serial.GetTSensor()))
                Assert.Equal(0, CInt(serial.GetTPID()))
                Assert.Equal(0.0, CDbl(serial.GetCurrentMode()))
            End If
        End Using
    End Sub

    <Theory>
    <InlineData("serial")>
    <InlineData("i2c")>
    <InlineData("lan")>
    Public Sub Reads_the_status_with_negative_current_clamped(kind As String)
        Using rig As New ModuleRig(kind)
            Dim status As New UiDATA(rig.Channels(), UiDATA.tDataContainer.VOLTAGE, 1, 1)
            Dim c = status.Channels(0)
            rig.PHY.GetAllStatus(c)
            Assert.Equal(56.48, c.VoltageData(0), 4)
            ' The module reports a negative current here, so 0 is expected after the clamp.
            ' Voltage compliance is expected off (0) and current compliance on (1).
            Assert.Equal(0.0, c.CurrentData(0))
            Assert.Equal(2.5, c.ReferenceVData(0), 4)
            Assert.Equal(24.8, c.TemperatureData(0), 4)
            Assert.Equal(3.3, c.TemperatureControllerData(0), 4)
            Assert.Equal(56.5, c.SetPointData(0), 4)
            Assert.Equal(0, c.ComplVData(0))
            Assert.Equal(1, c.ComplIData(0))
        End Using
    End Sub

    <Theory>
    <InlineData("serial")>
    <InlineData("i2c")>
    <InlineData("lan")>
    Public Sub System_commands_stop_save_and_rotate(kind As String)
        Using rig As New ModuleRig(kind)
            ' EmergencyStop writes 0 to register 31, SetBias writes 57.75 to register 2, and
            ' SaveOnEeprom stores them. Saved is looked up by those addresses, and the SN
            ' register, 254, is expected to hold 800.
            rig.PHY.EmergencyStop(rig.Port, 0, 0)
            rig.PHY.SetBias(57.75, rig.Port, 0, 0)
            rig.PHY.SaveOnEeprom(rig.Port, 0, 0)
            Assert.Equal(0.0, rig.Saved(31))
            Assert.Equal(57.75, rig.Saved(2), 4)
            Assert.Equal(800.0, rig.Saved(254))

            ' 82, 83, 84 hold 2.5, 50, 0.3: they are rotated once and saved, and not again.
            rig.PHY.CheckDevice(rig.Port)
            ' The second call finds 0.3 at 82, fails the above-1 check and writes nothing, so the
            ' values stay rotated only once.
            rig.PHY.CheckDevice(rig.Port)
            Assert.Equal(0.3, rig.Saved(82), 4)
            Assert.Equal(2.5, rig.Saved(83), 4)
            Assert.Equal(50.0, rig.Saved(84), 4)
        End Using
    End Sub

    <Theory>
    <InlineData("serial")>
    <InlineData("i2c")>
    <InlineData("lan")>
    Public Sub CurrentMode_is_written_and_read_only_above_serial_number_714(kind As String)
        Using rig As New ModuleRig(kind)
            Dim config As New tChannelConfiguration(rig.Channels())
            config.GChannels(0).CurrentMode.value = tChannelConfiguration.GeneralConfiguration.tTI_CurrentMode.pTI_CurrentMode._HIGH_RANGE
            ' SN 714 is not above 714, so CurrentMode is not written. back has SN 800, so
            ' CurrentMode is read and shows the module's 0.
            config.GChannels(0).SN = 714
            rig.PHY.SetFullConfiguration(config, rig.Port, 0, 0)
            Dim back As New tChannelConfiguration(rig.Channels())
            back.GChannels(0).SN = 800
            rig.PHY.GetAllConfiguration(back, rig.Port, 0, 0)
            Assert.Equal(0, CInt(back.GChannels(0).CurrentMode.value))

            ' 715 passes the gate: _HIGH_RANGE is written and read back as 1.
            config.GChannels(0).SN = 715
            rig.PHY.SetFullConfiguration(config, rig.Port, 0, 0)
            rig.PHY.GetAllConfiguration(back, rig.Port, 0, 0)
            Assert.Equal(1, CInt(back.GChannels(0).CurrentMode.value))
            ' With SN 714 the read is skipped, so CurrentMode keeps _AUTO, the value 2 that was
            ' set just before.
            back.GChannels(0).SN = 714
            back.GChannels(0).CurrentMode.value = tChannelConfiguration.GeneralConfiguration.tTI_CurrentMode.pTI_CurrentMode._AUTO
            rig.PHY.GetAllConfiguration(back, rig.Port, 0, 0)
            Assert.Equal(2, CInt(back.GChannels(0).CurrentMode.value))
        End Using
    End Sub

    <Theory>
    <InlineData("serial")>
    <InlineData("i2c")>
    <InlineData("lan")>
    Public Sub ReadCalibration_fills_the_configuration_channel_not_the_device_channel(kind As String)
        Using rig As New ModuleRig(kind)
            Dim channels = rig.Channels()
            ' The new channel sits at configuration index 1, while the read below addresses device
            ' channel 0.
            channels.Add(New Channel(1, "rig\\CH1", "CH2", "PM", rig.Port.ToString(), "", Nothing, 0))
            Dim config As New tChannelConfiguration(channels)
            rig.PHY.ReadCalibration(config, rig.Port, 1, 0)
            Assert.Equal(1.002, config.CChannels(1).Vref2.value, 4)
            ' Entry 0 is left untouched and keeps 25.0 from the new configuration.
            Assert.Equal(25.0, config.CChannels(0).Vref2.value)
        End Using
    End Sub

    <Fact>
    Public Sub A_serial_module_that_does_not_answer_leaves_the_port_to_other_threads()
        ' With "--no-firmware" the module leaves the commands below unanswered, as each
        ' Assert.Throws expects.
        Using rig As New ModuleRig("serial", "--no-firmware")
            Dim serial = CType(rig.PHY, NIPM12Device)
            ' Each unanswered command fails on this thread; the port must then be free for another.
            Dim unanswered As Action() = {Sub() serial.GetTSensor(), Sub() serial.SetBias(57, 0, 0, 0), Sub() serial.SetADCCalibrationCoefficient(0.00003D, 1, 0)}
            For Each request In unanswered
                Assert.Equal("Timeout", Assert.Throws(Of Exception)(request).Message)
                ' Task.Run moves the probe to another thread, so a lock left held by the failed
                ' call would block it. The assertion checks only that the probe finishes within 5
                ' s, not what it returns.
                Assert.True(Task.Run(Function() serial.ProbeConnection()).Wait(5000))
            Next
            Dim config As New tChannelConfiguration(rig.Channels())
            ' The same check for a full configuration read after all three failures.
            Assert.True(Task.Run(Function() serial.GetAllConfiguration(config, 0, 0, 0)).Wait(5000))
        End Using
    End Sub

    <Fact>
    Public Sub A_failed_I2C_configuration_read_leaves_the_module_to_other_threads()
        Using rig As New ModuleRig("i2c")
            ' A configuration made before any channel runs has no entry 0.
            Dim empty As New tChannelConfiguration(New List(Of Channel))
            ' ThrowsAny also accepts derived exceptions, such as ArgumentOutOfRangeException from
            ' indexing the empty configuration.
            Assert.ThrowsAny(Of ArgumentException)(Function() rig.PHY.GetAllConfiguration(empty, rig.Port, 0, 0))
            ' This read must finish on another thread within 5 s, so the failed read cannot have
            ' left the module locked.
            Assert.True(Task.Run(Function() rig.PHY.GetBiasVoltageData(rig.Port, 0, 0)).Wait(5000))
        End Using
    End Sub

    <Fact>
    Public Sub EthPM_Multichannel_keeps_its_channels_apart_and_needs_LAN()
        Using rig As New ModuleRig("lan")
            Dim config As New tChannelConfiguration(rig.Channels())
            ' Device channel 1 (the phy_id argument) is expected to answer SN 801, while ch_id and
            ' port stay 0.
            Assert.Equal(801.0, CDbl(rig.PHY.ReadSNCh(config, 0, 0, 1)))
            rig.PHY.SetBias(41.5, 0, 0, 1)
            ' A bias set on channel 1 must leave channel 0 at 56.5.
            Assert.Equal(41.5, CDbl(rig.PHY.GetBiasVoltageData(0, 0, 1)))
            Assert.Equal(56.5, CDbl(rig.PHY.GetBiasVoltageData(0, 0, 0)))
            ' A non-LAN mode returns False before the address is used, so no connection is
            ' attempted.
            Assert.False(New EthPM_Multichannel().ConnectDevice(PHYclass.ConnectMode.SERIAL_DIRECT, "127.0.0.1:1"))
        End Using
    End Sub

End Class
