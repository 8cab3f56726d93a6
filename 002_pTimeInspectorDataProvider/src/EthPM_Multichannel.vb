''' <summary>
''' Drives the Ethernet multichannel bias module over a TCP connection with the AT text protocol
''' that NIPM12Device speaks. Every command names the device channel, phy_id, first:
''' "AT+GET,phy_id,address" is answered "OK=value" and "AT+SET,phy_id,address,value" "OK".
''' Register addresses and value formats are NIPM12Device's; flags read as true/false.
''' </summary>
Public Class EthPM_Multichannel
    Inherits PHYclass

    ''' <summary>
    ''' Invariant culture gives "." as the decimal separator, both when values are written and when
    ''' replies are parsed, whatever the machine's locale.
    ''' </summary>
    Dim invC As System.Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    ''' <summary>
    ''' Set by ConnectDevice; every command and reply then goes through stream.
    ''' </summary>
    Private client As Net.Sockets.TcpClient
    Private stream As Net.Sockets.NetworkStream
    ''' <summary>
    ''' Serialises every command and its reply on the connection.
    ''' </summary>
    Private mymtx As New System.Threading.Mutex()

    ''' <summary>
    ''' These numbers go in the address field of the AT commands; the channel field before them
    ''' selects the device channel.
    ''' </summary>
    Private Const HVONOFF As Integer = 0
    Private Const MODE As Integer = 1
    Private Const VBIAS As Integer = 2
    Private Const RAMP As Integer = 3
    Private Const MAXV As Integer = 4
    Private Const MAXI As Integer = 5
    Private Const MAXT As Integer = 6
    Private Const CTEMPM As Integer = 8
    Private Const CTEMPQ As Integer = 9
    Private Const ALFAVOUT As Integer = 10
    Private Const ALFAIOUT As Integer = 11
    Private Const ALFAVREF As Integer = 12
    Private Const ALFATREF As Integer = 13
    Private Const VREFM2 As Integer = 14
    Private Const VREFM As Integer = 15
    Private Const VREFQ As Integer = 16
    Private Const IOUTM2 As Integer = 17
    Private Const IOUTM As Integer = 18
    Private Const IOUTQ As Integer = 19
    Private Const VM2 As Integer = 20
    Private Const VM As Integer = 21
    Private Const VQ As Integer = 22
    Private Const VOUTM2 As Integer = 23
    Private Const VOUTM As Integer = 24
    Private Const VOUTQ As Integer = 25
    Private Const SIPMTCOEF As Integer = 28
    Private Const LUT As Integer = 29
    Private Const PID As Integer = 30
    Private Const ES As Integer = 31
    Private Const IZero As Integer = 33
    Private Const LUT_addr As Integer = 36
    Private Const LUT_T As Integer = 37
    Private Const LUT_V As Integer = 38
    Private Const LUT_n As Integer = 39
    Private Const I2Caddress As Integer = 40
    Private Const CurrentMode As Integer = 81
    Private Const TSensor As Integer = 227
    Private Const NTC As Integer = 228
    Private Const LED As Integer = 229
    Private Const VOUT As Integer = 231
    Private Const IOUT As Integer = 232
    Private Const VREF As Integer = 233
    Private Const TREF As Integer = 234
    Private Const VTARGET As Integer = 235
    Private Const VCOMPL As Integer = 249
    Private Const ICOMPL As Integer = 250
    Private Const PD_CODE As Integer = 251
    Private Const FW As Integer = 252
    Private Const HW As Integer = 253
    Private Const SN As Integer = 254
    Private Const SAVE As Integer = 255

    ''' <summary>
    ''' Opens the connection to "host:port" in LAN mode. Any other mode, or a connection that
    ''' fails, returns False.
    ''' </summary>
    Public Overrides Function ConnectDevice(ConnectionMode As ConnectMode, ByVal address As String) As Object
        ' Only LAN is accepted; any other mode returns False without looking at the address.
        If ConnectionMode <> ConnectMode.LAN Then
            Return False
        End If
        ' "host:port" splits into two parts. A missing port makes parts(1) throw, and a
        ' non-numeric port makes Integer.Parse throw; both happen inside the Try, so ConnectDevice
        ' returns False.
        Dim parts As String() = address.Split(":")
        Try
            client = New Net.Sockets.TcpClient(parts(0), Integer.Parse(parts(1)))
            stream = client.GetStream()
            ' A read that waits more than 1000 ms throws IOException, which Exchange turns into
            ' the "Timeout" exception.
            stream.ReadTimeout = 1000
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Overrides Function DisconnectDevice() As Object
        ' Taking the mutex makes DisconnectDevice wait for any command in progress, so the socket
        ' is not closed in the middle of a reply.
        mymtx.WaitOne()
        ' Returns True only when there was a connection to close; a second call returns False.
        Dim fout As Boolean = client IsNot Nothing
        If fout Then
            client.Close()
            client = Nothing
        End If
        mymtx.ReleaseMutex()
        Return fout
    End Function

    ''' <summary>
    ''' Sends one command and returns its reply line without "OK=". Stale input is dropped first.
    ''' No connection or no reply throws "Timeout", as the serial driver does. The SAVE command is
    ''' answered by a second line as the module restarts, which is read too.
    ''' </summary>
    Private Function Exchange(command As String, Optional lines As Integer = 1) As String
        ' The mutex is held from the drain through the last reply byte, so the commands and
        ' replies of concurrent callers cannot interleave.
        mymtx.WaitOne()
        Dim reply As String = ""
        Try
            ' Bytes already waiting, such as a late reply to an earlier command that timed out,
            ' are dropped so that the line read next answers this command.
            While stream.DataAvailable
                stream.ReadByte()
            End While
            ' Each command ends with a single LF, and replies are read up to LF as well.
            Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(command + vbLf)
            stream.Write(bytes, 0, bytes.Length)
            ' For lines = 2 only the last line is returned, because reply is reset at the start of
            ' each line.
            For i = 1 To lines
                reply = ""
                Dim b As Integer = stream.ReadByte()
                ' Reads one byte at a time until LF (10) and skips CR (13), so "OK=57.25" followed
                ' by CR LF yields "OK=57.25".
                While b <> 10
                    ' ReadByte gives -1 once the remote end has closed; without this check the
                    ' loop would never see LF and would spin.
                    If b < 0 Then Throw New IO.IOException("Connection closed")
                    If b <> 13 Then reply += ChrW(b)
                    b = stream.ReadByte()
                End While
            Next
        Catch ex As Exception
            mymtx.ReleaseMutex()
            Throw New Exception("Timeout")
        End Try
        mymtx.ReleaseMutex()
        ' Strips "OK=" from a GET reply, so "OK=3.1" becomes "3.1"; a plain SET reply "OK" is
        ' returned unchanged.
        Return Replace(reply, "OK=", "")
    End Function

    Private Function ReadDouble(ch As Integer, address As Integer) As Double
        Try
            ' A reply that is not a number, such as an error line, becomes 0 through the
            ' FormatException catch. The "Timeout" exception is not caught here and reaches the
            ' caller.
            Return Convert.ToDouble(Exchange("AT+GET," & ch & "," & address), invC)
        Catch ex As FormatException
            Return 0
        End Try
    End Function

    Private Function ReadBool(ch As Integer, address As Integer) As Boolean
        ' Any reply without "false" counts as true: "OK=true" gives True, "OK=false" gives False,
        ' and an error line also gives True.
        Return Not Exchange("AT+GET," & ch & "," & address).Contains("false")
    End Function

    Private Sub WriteValue(ch As Integer, address As Integer, value As Double)
        ' With invariant formatting, writing 57.25 to channel 0's bias sends "AT+SET,0,2,57.25". A
        ' write to SAVE waits for two reply lines instead of one.
        Exchange("AT+SET," & ch & "," & address & "," & value.ToString(invC), If(address = SAVE, 2, 1))
    End Sub

    Private Sub WriteBool(ch As Integer, address As Integer, value As Boolean)
        ' Flags are written as 1 or 0, while reads of them come back as true or false.
        WriteValue(ch, address, If(value, 1, 0))
    End Sub

    Public Overrides Function ProbeConnection() As Boolean
        Try
            ' "AT+GET,0" carries no address. Any reply line counts as success, and only a missing
            ' connection or a missing reply gives False.
            Exchange("AT+GET,0")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' port names the channel. The values at 82, 83 and 84 are rotated by one position when the
    ''' same range pattern as on the other drivers holds, and then saved.
    ''' </summary>
    Public Overrides Sub CheckDevice(port As Integer)
        ' Here port, not a phy_id, is sent as the channel.
        Dim GNFast As Double = ReadDouble(port, 82)
        Dim GNSlow As Double = ReadDouble(port, 83)
        Dim Tr As Double = ReadDouble(port, 84)
        ' Example: 82, 83 and 84 holding 2.5, 50 and 0.3 pass all three checks and become 0.3, 2.5
        ' and 50. A second call then finds 0.3 at 82, which is not above 1, so nothing is
        ' rewritten.
        If ((GNFast > 1) And (GNSlow < 100) And ((Tr > 0) And (Tr < 1))) Then
            WriteValue(port, 82, Tr)
            WriteValue(port, 83, GNFast)
            WriteValue(port, 84, GNSlow)
            ' Writing 1 to SAVE stores the rotated values, and WriteValue waits for the second
            ' reply line that SAVE produces.
            WriteValue(port, SAVE, 1)
        End If
    End Sub

    ''' <summary>
    ''' ch_id indexes the configuration arrays and phy_id addresses the device channel; port is not
    ''' used.
    ''' </summary>
    Public Overrides Sub SetFullConfiguration(config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteValue(phy_id, MODE, config.GChannels(ch_id).Mode.value)
        WriteValue(phy_id, VBIAS, config.GChannels(ch_id).Vbias.value)
        WriteValue(phy_id, RAMP, config.GChannels(ch_id).Ramp.value)
        WriteValue(phy_id, MAXV, config.GChannels(ch_id).Vmax.value)
        WriteValue(phy_id, MAXI, config.GChannels(ch_id).Imax.value)
        WriteValue(phy_id, MAXT, config.TChannels(ch_id).Tlim.value)
        WriteValue(phy_id, CTEMPM, config.TChannels(ch_id).Calib1.value)
        WriteValue(phy_id, CTEMPQ, config.TChannels(ch_id).Calib2.value)
        WriteValue(phy_id, SIPMTCOEF, config.TChannels(ch_id).SiPMTempCoeff.value)
        WriteValue(phy_id, ALFAVOUT, config.FChannels(ch_id).AlfaVout.value)
        WriteValue(phy_id, ALFAIOUT, config.FChannels(ch_id).AlfaIout.value)
        WriteValue(phy_id, ALFAVREF, config.FChannels(ch_id).AlfaVRef.value)
        WriteValue(phy_id, ALFATREF, config.FChannels(ch_id).AlfaTRef.value)
        WriteBool(phy_id, PID, config.GChannels(ch_id).PID_Enabled.value)
        ' The LUT flag is written as 1 only when the feedback mode is _LUT; any other mode writes
        ' 0.
        WriteBool(phy_id, LUT, config.TChannels(ch_id).Mode.value = tChannelConfiguration.TemperatureConfiguration.tTI_FeedbackMode.pTI_FeedbackMode._LUT)
        ' The output is switched last, after mode, bias and all limits have been written.
        WriteBool(phy_id, HVONOFF, config.GChannels(ch_id).Enabled.value)
        ' The gate uses the SN held in config, not one read from the module: SN 714 skips
        ' CurrentMode and SN 715 writes it.
        If config.GChannels(ch_id).SN > 714 Then
            WriteValue(phy_id, CurrentMode, config.GChannels(ch_id).CurrentMode.value)
        End If
    End Sub

    Public Overrides Sub SetCalibConfiguration(config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
        ' Each triple is written in the order m2, m, q: V1 to V3 go to the DAC registers, Vout1 to
        ' Vout3 to the ADC registers, and Iref1 to Iref3 to the current registers.
        SetDACCalibrationCoefficient(phy_id, config.CChannels(ch_id).V1.value, config.CChannels(ch_id).V2.value, config.CChannels(ch_id).V3.value)
        SetADCCalibrationCoefficient(phy_id, config.CChannels(ch_id).Vout1.value, config.CChannels(ch_id).Vout2.value, config.CChannels(ch_id).Vout3.value)
        SetICalibrationCoefficient(phy_id, config.CChannels(ch_id).Iref1.value, config.CChannels(ch_id).Iref2.value, config.CChannels(ch_id).Iref3.value)
    End Sub

    ''' <summary>
    ''' Takes the device channel directly and needs no configuration object.
    ''' </summary>
    Public Sub SetDACCalibrationCoefficient(phy_id As Integer, m2 As Double, m As Double, q As Double)
        WriteValue(phy_id, VM2, m2)
        WriteValue(phy_id, VM, m)
        WriteValue(phy_id, VQ, q)
    End Sub

    Public Sub SetADCCalibrationCoefficient(phy_id As Integer, m2 As Double, m As Double, q As Double)
        WriteValue(phy_id, VOUTM2, m2)
        WriteValue(phy_id, VOUTM, m)
        WriteValue(phy_id, VOUTQ, q)
    End Sub

    Public Sub SetICalibrationCoefficient(phy_id As Integer, m2 As Double, m As Double, q As Double)
        WriteValue(phy_id, IOUTM2, m2)
        WriteValue(phy_id, IOUTM, m)
        WriteValue(phy_id, IOUTQ, q)
    End Sub

    ''' <summary>
    ''' A shorter write than SetFullConfiguration: ramp, temperature calibration, the Alfa
    ''' coefficients and CurrentMode are left as the module holds them. HV is still switched last.
    ''' </summary>
    Public Overrides Sub SetMainConfiguration(config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteValue(phy_id, MODE, config.GChannels(ch_id).Mode.value)
        WriteValue(phy_id, VBIAS, config.GChannels(ch_id).Vbias.value)
        WriteValue(phy_id, MAXV, config.GChannels(ch_id).Vmax.value)
        WriteValue(phy_id, MAXI, config.GChannels(ch_id).Imax.value)
        WriteValue(phy_id, MAXT, config.TChannels(ch_id).Tlim.value)
        WriteValue(phy_id, SIPMTCOEF, config.TChannels(ch_id).SiPMTempCoeff.value)
        WriteBool(phy_id, PID, config.GChannels(ch_id).PID_Enabled.value)
        WriteBool(phy_id, LUT, config.TChannels(ch_id).Mode.value = tChannelConfiguration.TemperatureConfiguration.tTI_FeedbackMode.pTI_FeedbackMode._LUT)
        WriteBool(phy_id, HVONOFF, config.GChannels(ch_id).Enabled.value)
    End Sub

    Public Overrides Function SetMode(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        ' CInt rounds to the nearest integer with halves going to even, so 2.5 is sent as 2.
        WriteValue(phy_id, MODE, CInt(v))
    End Function

    Public Overrides Function SetBias(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        WriteValue(phy_id, VBIAS, v)
    End Function

    Public Overrides Function SetVCompl(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        WriteValue(phy_id, MAXV, v)
    End Function

    Public Overrides Function SetICompl(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        WriteValue(phy_id, MAXI, v)
    End Function

    Public Overrides Function SetTCompl(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        WriteValue(phy_id, MAXT, v)
    End Function

    Public Overrides Function SetSiPMTC(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        WriteValue(phy_id, SIPMTCOEF, v)
    End Function

    Public Overrides Function SetLUT_addr(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        ' CShort rounds to a 16-bit integer; a value outside -32768 to 32767 throws
        ' OverflowException before anything is sent.
        WriteValue(phy_id, LUT_addr, CShort(v))
    End Function

    Public Overrides Function SetLUT_T(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        WriteValue(phy_id, LUT_T, v)
    End Function

    Public Overrides Function SetLUT_V(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        WriteValue(phy_id, LUT_V, v)
    End Function

    Public Overrides Function SetLUT_n(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        WriteValue(phy_id, LUT_n, CShort(v))
    End Function

    Public Overrides Sub SetToZero(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
        ' The value is rounded to an integer with CInt before it is written to IZero.
        WriteValue(phy_id, IZero, CInt(v))
    End Sub

    Public Overrides Sub SetHVONOFF(v As Integer, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteValue(phy_id, HVONOFF, v)
    End Sub

    Public Overrides Sub SetI2CBaseAddr(v As Integer, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteValue(phy_id, I2Caddress, v)
    End Sub

    ''' <summary>
    ''' Reads every configuration register of the channel phy_id into config at ch_id, one
    ''' register at a time, and returns the same object.
    ''' </summary>
    Public Overrides Function GetAllConfiguration(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        ' Each field costs its own round trip under the mutex, about thirty exchanges for a full
        ' read. Commands from another thread can run between them.
        config.GChannels(ch_id).Enabled.value = ReadBool(phy_id, HVONOFF)
        config.GChannels(ch_id).Mode.value = ReadDouble(phy_id, MODE)
        config.GChannels(ch_id).Vbias.value = ReadDouble(phy_id, VBIAS)
        config.GChannels(ch_id).Ramp.value = ReadDouble(phy_id, RAMP)
        config.GChannels(ch_id).Vmax.value = ReadDouble(phy_id, MAXV)
        config.GChannels(ch_id).Imax.value = ReadDouble(phy_id, MAXI)
        config.GChannels(ch_id).PID_Enabled.value = ReadBool(phy_id, PID)

        config.TChannels(ch_id).Tlim.value = ReadDouble(phy_id, MAXT)
        config.TChannels(ch_id).Calib1.value = ReadDouble(phy_id, CTEMPM)
        config.TChannels(ch_id).Calib2.value = ReadDouble(phy_id, CTEMPQ)
        config.FChannels(ch_id).AlfaVout.value = ReadDouble(phy_id, ALFAVOUT)
        config.FChannels(ch_id).AlfaIout.value = ReadDouble(phy_id, ALFAIOUT)
        config.FChannels(ch_id).AlfaVRef.value = ReadDouble(phy_id, ALFAVREF)
        config.FChannels(ch_id).AlfaTRef.value = ReadDouble(phy_id, ALFATREF)
        ' Fills CChannels at the same ch_id, read from the same device channel.
        ReadCalibration(config, port, ch_id, phy_id)

        config.TChannels(ch_id).SiPMTempCoeff.value = ReadDouble(phy_id, SIPMTCOEF)
        If ReadBool(phy_id, LUT) Then
            config.TChannels(ch_id).Mode.value = tChannelConfiguration.TemperatureConfiguration.tTI_FeedbackMode.pTI_FeedbackMode._LUT
        Else
            config.TChannels(ch_id).Mode.value = tChannelConfiguration.TemperatureConfiguration.tTI_FeedbackMode.pTI_FeedbackMode._SiPMTEMPCOEFF
        End If
        ' The sensor counts as present when the TSensor reading is nonzero; a non-numeric reply
        ' parses as 0 and so reads as absent.
        config.TChannels(ch_id).SensorT_implemented.value = (ReadDouble(phy_id, TSensor) <> 0)
        ' These capability flags are fixed for this module rather than read from it.
        config.TChannels(ch_id).Peltier_implemented.value = False
        config.TChannels(ch_id).MaxT_implemented.value = True
        config.TChannels(ch_id).LUT_implemented.value = False
        ' Same SN gate as SetFullConfiguration: SN must already be in config (ReadSNCh).
        If config.GChannels(ch_id).SN > 714 Then
            config.GChannels(ch_id).CurrentMode.value = ReadDouble(phy_id, CurrentMode)
        End If
        Return config
    End Function

    ''' <summary>
    ''' Reads the channel's status registers one at a time into index 0 of each data array.
    ''' </summary>
    Public Overrides Function GetAllStatus(ByRef data_ch As UiDATA.ChannelData) As Object
        ' The device channel is taken from data_ch itself; this method has no separate phy_id
        ' argument.
        Dim ch As Integer = data_ch.ch_phy_id
        data_ch.VoltageData(0) = ReadDouble(ch, VOUT)
        ' A negative current reading is clamped to zero.
        data_ch.CurrentData(0) = Math.Max(ReadDouble(ch, IOUT), 0)
        ' TemperatureData comes from TREF and TemperatureControllerData from NTC.
        data_ch.TemperatureData(0) = ReadDouble(ch, TREF)
        data_ch.TemperatureControllerData(0) = ReadDouble(ch, NTC)
        data_ch.SetPointData(0) = ReadDouble(ch, VTARGET)
        data_ch.ReferenceVData(0) = ReadDouble(ch, VREF)
        ' The compliance flags are stored as 1 or 0 in the numeric data arrays.
        data_ch.ComplVData(0) = If(ReadBool(ch, VCOMPL), 1, 0)
        data_ch.ComplIData(0) = If(ReadBool(ch, ICOMPL), 1, 0)
        Return data_ch
    End Function

    Public Overrides Function GetBiasVoltageData(port As Integer, ch_id As Integer, phy_id As Integer) As Object
        Return ReadDouble(phy_id, VBIAS)
    End Function

    ''' <summary>
    ''' Returns 1 or 0 rather than a Boolean, as the compliance flags do.
    ''' </summary>
    Public Overrides Function GetHVOnOffData(ByRef data_ch As UiDATA.ChannelData) As Object
        Return If(ReadBool(data_ch.ch_phy_id, HVONOFF), 1, 0)
    End Function

    Public Overrides Function GetIzero(port As Integer, ch_id As Integer, phy_id As Integer) As Object
        Return ReadDouble(phy_id, IZero)
    End Function

    Public Overrides Function ReadCalibration(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        ' Vref1 to Vref3 come from the VREF registers, which no method of this class writes. Iref,
        ' V and Vout come back from the registers that SetCalibConfiguration writes.
        config.CChannels(ch_id).Vref1.value = ReadDouble(phy_id, VREFM2)
        config.CChannels(ch_id).Vref2.value = ReadDouble(phy_id, VREFM)
        config.CChannels(ch_id).Vref3.value = ReadDouble(phy_id, VREFQ)
        config.CChannels(ch_id).Iref1.value = ReadDouble(phy_id, IOUTM2)
        config.CChannels(ch_id).Iref2.value = ReadDouble(phy_id, IOUTM)
        config.CChannels(ch_id).Iref3.value = ReadDouble(phy_id, IOUTQ)
        config.CChannels(ch_id).V1.value = ReadDouble(phy_id, VM2)
        config.CChannels(ch_id).V2.value = ReadDouble(phy_id, VM)
        config.CChannels(ch_id).V3.value = ReadDouble(phy_id, VQ)
        config.CChannels(ch_id).Vout1.value = ReadDouble(phy_id, VOUTM2)
        config.CChannels(ch_id).Vout2.value = ReadDouble(phy_id, VOUTM)
        config.CChannels(ch_id).Vout3.value = ReadDouble(phy_id, VOUTQ)
        Return config
    End Function

    Public Overrides Sub GetDeviceInfo(device As pTI_Device)

    End Sub

    Public Overrides Function GetFW(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        ' Each identity getter stores the reading in config and returns the stored field, so the
        ' result has that field's type.
        config.GChannels(ch_id).FirmwareVersion = ReadDouble(phy_id, FW)
        Return config.GChannels(ch_id).FirmwareVersion
    End Function

    Public Overrides Function GetHW(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        config.GChannels(ch_id).HardwareVersion = ReadDouble(phy_id, HW)
        Return config.GChannels(ch_id).HardwareVersion
    End Function

    Public Overrides Function ReadSNCh(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        config.GChannels(ch_id).SN = ReadDouble(phy_id, SN)
        Return config.GChannels(ch_id).SN
    End Function

    Public Overrides Function ReadPD(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        config.GChannels(ch_id).Model = ReadDouble(phy_id, PD_CODE)
        Return config.GChannels(ch_id).Model
    End Function

    Public Overrides Function GetBaseAddr(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        config.GChannels(ch_id).i2cBaseAddress = ReadDouble(phy_id, I2Caddress)
        Return config.GChannels(ch_id).i2cBaseAddress
    End Function

    ''' <summary>
    ''' Reads the LED register and leaves config unchanged.
    ''' </summary>
    Public Overrides Function GetI2CPinStatus(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        Return ReadDouble(phy_id, LED)
    End Function

    Public Overrides Sub SaveOnEeprom(port As Integer, ch_id As Integer, phy_id As Integer)
        ' Through WriteValue, this waits for both reply lines of a save.
        WriteValue(phy_id, SAVE, 1)
    End Sub

    Public Overrides Sub EmergencyStop(port As Integer, ch_id As Integer, phy_id As Integer)
        ' The value written to ES is always 0, whatever the caller passes.
        WriteValue(phy_id, ES, 0)
    End Sub

    Public Overrides Function GetLUT_addr(port As Integer, ch_id As Integer, phy_id As Integer) As Object
        ' The LUT getters return the raw Double, whereas the setters for addr and n round with
        ' CShort before writing.
        Return ReadDouble(phy_id, LUT_addr)
    End Function

    Public Overrides Function GetLUT_T(port As Integer, ch_id As Integer, phy_id As Integer) As Object
        Return ReadDouble(phy_id, LUT_T)
    End Function

    Public Overrides Function GetLUT_V(port As Integer, ch_id As Integer, phy_id As Integer) As Object
        Return ReadDouble(phy_id, LUT_V)
    End Function

    Public Overrides Function GetLUT_n(port As Integer, ch_id As Integer, phy_id As Integer) As Object
        Return ReadDouble(phy_id, LUT_n)
    End Function

End Class
