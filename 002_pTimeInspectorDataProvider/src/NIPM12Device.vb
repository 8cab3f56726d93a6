' Drives one connected unit over a serial line using a line-based AT text protocol. ConnectDevice
' opens the port and greets the unit. Every later operation goes through a few private helpers
' that send "AT+SET,<register>,<value>" or "AT+GET,<register>" and read one reply line. The
' integer constants are the register numbers for those commands and also the field positions in
' the semicolon-separated "AT+GETALL" reply. The public overrides map fields of
' tChannelConfiguration and ChannelData onto those registers, one exchange per value, while a
' shared mutex and the port's ReadTimeout (saved and restored around each exchange) form the state
' all helpers share.
Imports NIpTimeInspectorDataProvider

Public Class NIPM12Device
    Inherits PHYclass


    ''' <summary>
    ''' Invariant culture, used to parse reply numbers and to format Decimal values, so "." is the
    ''' decimal mark whatever the machine's regional settings.
    ''' </summary>
    Dim invC As System.Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture


    ''' <summary>
    ''' The single serial link for all traffic; it is created here but only configured and opened by
    ''' ConnectDevice.
    ''' </summary>
    Private comport As System.IO.Ports.SerialPort = New IO.Ports.SerialPort()
    ''' <summary>
    ''' Assigned only by a successful ConnectDevice and not reset by DisconnectDevice; every helper
    ''' except WriteDecimal sends nothing while it is CONNECTION_NONE.
    ''' </summary>
    Private connection_mode As ConnectMode = ConnectMode.CONNECTION_NONE
    ''' <summary>
    ''' Serializes each command and its reply line so two threads cannot interleave on the port. A
    ''' Mutex belongs to the thread that took it and that thread can take it again, which
    ''' GetAllConfiguration relies on when it calls the read helpers while already holding it. Each
    ''' WaitOne needs its own ReleaseMutex on that same thread.
    ''' </summary>
    Private mymtx As New System.Threading.Mutex()

    ''' <summary>
    ''' Register numbers sent in AT+SET and AT+GET commands; GetAllConfiguration also uses the lower
    ''' ones as field positions in the AT+GETALL reply, so field 2 is read as VBIAS.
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
    Private Const ICOMPM As Integer = 26
    Private Const ICOMPQ As Integer = 27
    Private Const SIPMTCOEF As Integer = 28
    Private Const LUT As Integer = 29
    Private Const PID As Integer = 30
    Private Const ES As Integer = 31
    Private Const IZero As Integer = 33
    Private Const ICOMPM2 As Integer = 34
    Private Const LUT_addr As Integer = 36
    Private Const LUT_T As Integer = 37
    Private Const LUT_V As Integer = 38
    Private Const LUT_n As Integer = 39
    Private Const I2Caddress As Integer = 40
    Private Const Tcal As Integer = 41
    Private Const ADCTm As Integer = 42
    Private Const DACTm As Integer = 43
    Private Const DACTq As Integer = 44
    ''' <summary>
    ''' Written and read only when the serial number stored in config is above 714.
    ''' </summary>
    Private Const CurrentMode As Integer = 81
    Private Const TSensor As Integer = 227
    Private Const NTC As Integer = 228
    Private Const LED As Integer = 229
    Private Const VIN As Integer = 230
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
    ''' <summary>
    ''' Writing 1 here is what SaveOnEeprom does, and what CheckDevice does after its rotation.
    ''' </summary>
    Private Const SAVE As Integer = 255


    ''' <summary>
    ''' Only SERIAL_DIRECT is handled: the port is opened at 115200 baud, 8 data bits, one stop bit
    ''' and no parity, followed by a one-second pause. It then sends "AT" and, if the reply line
    ''' contains "ERROR", sends "AT+MACHINE".
    ''' </summary>
    Public Overloads Overrides Function ConnectDevice(ConnectionMode As PHYclass.ConnectMode, ByVal port_name As String)
        If (ConnectionMode = ConnectMode.SERIAL_DIRECT) Then
            comport.PortName = port_name
            comport.BaudRate = 115200
            comport.DataBits = 8
            comport.StopBits = System.IO.Ports.StopBits.One
            comport.Parity = System.IO.Ports.Parity.None


            Try
                comport.Open()
                System.Threading.Thread.Sleep(1000)
            Catch ex As Exception
                ' Any failure to open is reported as the port being already open. The function
                ' returns False, and connection_mode keeps its old value, so the read and write
                ' helpers take the CONNECTION_NONE path.
                MsgBox("The " + port_name + " port is already open.")
                ConnectDevice = False
                Exit Function
            End Try
            mymtx.WaitOne()
            comport.WriteLine("AT")
            mymtx.ReleaseMutex()
            ' The reply is checked once after 500 ms and not polled; if nothing has arrived by
            ' then the greeting step is skipped and the connection still counts as made.
            System.Threading.Thread.Sleep(500)
            If (comport.BytesToRead > 0) Then
                Dim my_s As String = comport.ReadLine()
                If InStr(my_s, "ERROR") Then
                    ' This write is outside the mutex and its reply is not read here.
                    comport.WriteLine("AT+MACHINE")
                End If
            End If

            ' Set only after the port opened, so from here on the helpers use the port.
            connection_mode = ConnectionMode
            ConnectDevice = True
            Exit Function
        Else

        End If
    End Function

    ''' <summary>
    ''' Takes the mutex first so the port is not closed in the middle of another thread's exchange.
    ''' connection_mode stays SERIAL_DIRECT afterwards, so later helper calls reach their IsOpen
    ''' checks and send nothing.
    ''' </summary>
    Public Overrides Function DisconnectDevice()
        If (connection_mode = ConnectMode.SERIAL_DIRECT) Then
            mymtx.WaitOne()
            Try
                comport.Close()
            Catch ex As Exception
                MsgBox("The " + comport.PortName + " can not be closed.")
                ' Released here as well, because Exit Function skips the release below.
                mymtx.ReleaseMutex()

                DisconnectDevice = False
                Exit Function
            End Try


            mymtx.ReleaseMutex()
            DisconnectDevice = True
            Exit Function

        Else

        End If
    End Function


    ''' <summary>
    ''' Reads one reply line. When none comes, the caller's ReadTimeout is restored and the mutex
    ''' released before "Timeout" is thrown, because the Throw skips the caller's own restore and
    ''' release.
    ''' </summary>
    Private Function ReadReply(ByVal timeout As Integer) As String
        Try
            Return comport.ReadLine()
        Catch ex As Exception
            comport.ReadTimeout = timeout
            mymtx.ReleaseMutex()
            Throw New Exception("Timeout")
        End Try
    End Function

    ''' <summary>
    ''' Sends "AT+SET,&lt;address&gt;,&lt;value&gt;" and waits up to 2000 ms for one acknowledgement
    ''' line, whose content is discarded. The value is formatted in the current culture with any
    ''' comma replaced, so 1,5 under a comma-decimal culture goes out as "1.5". On a timeout
    ''' ReadReply throws "Timeout" with the lock already released, so a method making several writes
    ''' stops at the first unanswered register.
    ''' </summary>
    Private Sub WriteDouble(ByVal address As UInt32, ByVal value As Double)

        Dim timeout As Integer
        mymtx.WaitOne()
        ' The caller's timeout is saved, restored at the end, and passed to ReadReply so its error
        ' path restores it too.
        timeout = comport.ReadTimeout
        comport.ReadTimeout = 2000
        Select Case connection_mode
            Case ConnectMode.CONNECTION_NONE

                Exit Select

            Case ConnectMode.SERIAL_DIRECT
                If comport.IsOpen Then
                    comport.WriteLine("AT+SET," + address.ToString + "," + value.ToString.Replace(",", "."))
                    ReadReply(timeout)

                Else

                End If

                Exit Select
        End Select
        comport.ReadTimeout = timeout
        mymtx.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Clears pending input, sends "AT+GET,&lt;address&gt;" and parses the reply with "OK="
    ''' removed, so "OK=23.5" gives 23.5. Only 200 ms is allowed for the reply. A reply that is not
    ''' a number sets value to 0; with no connection or a closed port, value keeps whatever the
    ''' caller put in it, which is why callers start from 0.
    ''' </summary>
    Private Sub ReadDouble(ByVal address As UInt32, ByRef value As Double)

        Dim timeout As Integer
        mymtx.WaitOne()
        timeout = comport.ReadTimeout
        comport.ReadTimeout = 200
        Select Case connection_mode
            Case ConnectMode.CONNECTION_NONE

                Exit Select
            Case ConnectMode.SERIAL_DIRECT
                If comport.IsOpen Then
                    ' Discards unread input, such as a late reply to an earlier command, so the
                    ' next line read belongs to this request.
                    comport.ReadExisting()
                    comport.WriteLine("AT+GET," + address.ToString)
                    Dim temp As String = ReadReply(timeout)
                    Dim toconvert As String = Replace(temp, "OK=", "")
                    Try

                        value = Convert.ToDouble(toconvert, invC)
                    Catch ex As Exception
                        value = 0
                    End Try
                Else

                End If

                Exit Select
        End Select
        comport.ReadTimeout = timeout
        mymtx.ReleaseMutex()
    End Sub



    ''' <summary>
    ''' Same exchange as WriteDouble, but with the integer's plain text, e.g. "AT+SET,255,1".
    ''' </summary>
    Private Sub WriteInt(ByVal address As UInt32, ByVal value As Integer)
        Dim timeout As Integer
        mymtx.WaitOne()
        timeout = comport.ReadTimeout
        comport.ReadTimeout = 2000
        Select Case connection_mode
            Case ConnectMode.CONNECTION_NONE

                Exit Select

            Case ConnectMode.SERIAL_DIRECT
                If comport.IsOpen Then
                    comport.WriteLine("AT+SET," + address.ToString + "," + value.ToString)
                    ReadReply(timeout)

                Else

                End If
                Exit Select
        End Select
        comport.ReadTimeout = timeout
        mymtx.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Unlike the other helpers, this one checks only IsOpen and not connection_mode. The value is
    ''' written with exactly 14 decimals in invariant culture, so 0.0000012 goes out as
    ''' "0.00000120000000" instead of the "1.2E-06" that a Double's default text gives for such a
    ''' small number.
    ''' </summary>
    Private Sub WriteDecimal(ByVal address As UInt32, ByVal value As Decimal)

        Dim timeout As Integer
        mymtx.WaitOne()
        timeout = comport.ReadTimeout
        comport.ReadTimeout = 2000
        If comport.IsOpen Then
            Dim temp = value.ToString("0.00000000000000", invC)
            comport.WriteLine("AT+SET," + address.ToString + "," + temp)

            ReadReply(timeout)
        Else

        End If


        comport.ReadTimeout = timeout
        mymtx.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' A reply containing "=false" gives 0, and any other reply, including an error text, gives 1.
    ''' With no connection or a closed port, value keeps the caller's value.
    ''' </summary>
    Private Sub ReadBool(ByVal address As UInt32, ByRef value As Integer)

        Dim timeout As Integer
        mymtx.WaitOne()
        timeout = comport.ReadTimeout
        comport.ReadTimeout = 200
        Select Case connection_mode
            Case ConnectMode.CONNECTION_NONE

                Exit Select

            Case ConnectMode.SERIAL_DIRECT
                If comport.IsOpen Then

                    comport.ReadExisting()
                    comport.WriteLine("AT+GET," + address.ToString)
                    Dim temp As String = ReadReply(timeout)
                    If InStr(temp, "=false") Then
                        value = 0
                    Else
                        value = 1
                    End If
                Else

                End If
                Exit Select
        End Select
        comport.ReadTimeout = timeout
        mymtx.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Reads registers 82, 83 and 84 through ReadDouble; the port argument is not used.
    ''' </summary>
    Public Overrides Sub CheckDevice(ByVal port As Integer)
        Dim GNFast As Double = 0
        ReadDouble(82, GNFast)
        Dim GNSlow As Double = 0
        ReadDouble(83, GNSlow)
        Dim Tr As Double = 0
        ReadDouble(84, Tr)
        ' The values at 82, 83 and 84 are rotated by one position only when this exact range
        ' pattern holds, and the result is then stored with a save.
        If ((GNFast > 1) And (GNSlow < 100) And ((Tr > 0) And (Tr < 1))) Then
            ' With 82=5, 83=50 and 84=0.3, the writes leave 82=0.3, 83=5 and 84=50. Since 82 is
            ' then not above 1, the test fails on the next call, so the rotation happens once. The
            ' Double values are sent in WriteDecimal's 14-decimal form.
            WriteDecimal(82, Tr)
            WriteDecimal(83, GNFast)
            WriteDecimal(84, GNSlow)
            WriteInt(SAVE, 1)
        End If
    End Sub


    ''' <summary>
    ''' Pushes one channel's settings from config as separate register writes, each waiting for its
    ''' own acknowledgement. A timeout throws out part way, leaving earlier registers written and
    ''' later ones not. Boolean settings and the temperature feedback mode become 1 or 0, and port
    ''' and phy_id are not used.
    ''' </summary>
    Public Overrides Sub SetFullConfiguration(config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteInt(MODE, config.GChannels(ch_id).Mode.value)
        WriteDouble(VBIAS, config.GChannels(ch_id).Vbias.value)
        WriteDouble(RAMP, config.GChannels(ch_id).Ramp.value)
        WriteDouble(MAXV, config.GChannels(ch_id).Vmax.value)
        WriteDouble(MAXI, config.GChannels(ch_id).Imax.value)
        WriteDouble(MAXT, config.TChannels(ch_id).Tlim.value)
        WriteDouble(CTEMPM, config.TChannels(ch_id).Calib1.value)
        WriteDouble(CTEMPQ, config.TChannels(ch_id).Calib2.value)

        WriteDouble(SIPMTCOEF, config.TChannels(ch_id).SiPMTempCoeff.value)
        WriteDouble(ALFAVOUT, config.FChannels(ch_id).AlfaVout.value)
        WriteDouble(ALFAIOUT, config.FChannels(ch_id).AlfaIout.value)
        WriteDouble(ALFAVREF, config.FChannels(ch_id).AlfaVRef.value)
        WriteDouble(ALFATREF, config.FChannels(ch_id).AlfaTRef.value)

        If config.GChannels(ch_id).PID_Enabled.value = True Then
            WriteInt(PID, 1)
        Else
            WriteInt(PID, 0)
        End If

        If config.TChannels(ch_id).Mode.value = tChannelConfiguration.TemperatureConfiguration.tTI_FeedbackMode.pTI_FeedbackMode._LUT Then
            WriteInt(LUT, 1)
        Else
            WriteInt(LUT, 0)
        End If

        ' HVONOFF is written after every limit and calibration value, so the on/off state changes
        ' only once those have been sent.
        If config.GChannels(ch_id).Enabled.value = True Then
            WriteInt(HVONOFF, 1)
        Else
            WriteInt(HVONOFF, 0)
        End If

        ' SN is taken from config, where ReadSNCh stores it; at 714 or below, the unit's
        ' CurrentMode register is not written.
        If config.GChannels(ch_id).SN > 714 Then
            WriteInt(CurrentMode, config.GChannels(ch_id).CurrentMode.value)
        End If
    End Sub

    ''' <summary>
    ''' Writes three coefficient triplets from CChannels: V1 to V3 go to VM2, VM and VQ, Vout1 to
    ''' Vout3 go to VOUTM2, VOUTM and VOUTQ, and Iref1 to Iref3 go to IOUTM2, IOUTM and IOUTQ. Vref1
    ''' to Vref3 are read by ReadCalibration and GetAllConfiguration but not written here.
    ''' </summary>
    Public Overrides Sub SetCalibConfiguration(config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
        SetDACCalibrationCoefficient(config.CChannels(ch_id).V1.value, config.CChannels(ch_id).V2.value, config.CChannels(ch_id).V3.value)
        SetADCCalibrationCoefficient(config.CChannels(ch_id).Vout1.value, config.CChannels(ch_id).Vout2.value, config.CChannels(ch_id).Vout3.value)
        SetICalibrationCoefficient(config.CChannels(ch_id).Iref1.value, config.CChannels(ch_id).Iref2.value, config.CChannels(ch_id).Iref3.value)
    End Sub


    Public Sub SetDACCalibrationCoefficient(ByVal m2 As Double, ByVal m As Double, ByVal q As Double)
        WriteDouble(VM2, m2)
        WriteDouble(VM, m)
        WriteDouble(VQ, q)
    End Sub


    ''' <summary>
    ''' m2 goes through WriteDecimal, matching GetAllConfiguration reading Vout1 with
    ''' Convert.ToDecimal.
    ''' </summary>
    Public Sub SetADCCalibrationCoefficient(ByVal m2 As Decimal, ByVal m As Double, ByVal q As Double)
        WriteDecimal(VOUTM2, m2)
        WriteDouble(VOUTM, m)
        WriteDouble(VOUTQ, q)
    End Sub


    ''' <summary>
    ''' q goes through WriteDecimal, matching GetAllConfiguration reading Iref3 with
    ''' Convert.ToDecimal.
    ''' </summary>
    Public Sub SetICalibrationCoefficient(ByVal m2 As Double, ByVal m As Double, ByVal q As Decimal)
        WriteDouble(IOUTM2, m2)
        WriteDouble(IOUTM, m)
        WriteDecimal(IOUTQ, q)
    End Sub


    ''' <summary>
    ''' Returns 0 when there is no connection; GetAllConfiguration calls this while already holding
    ''' the mutex.
    ''' </summary>
    Public Function GetTSensor()
        Dim output As Double
        ReadDouble(TSensor, output)
        Return output
    End Function

    ''' <summary>
    ''' Returns 0 or 1 from ReadBool on the PID register.
    ''' </summary>
    Public Function GetTPID()
        Dim output As Integer
        ReadBool(PID, output)
        Return output
    End Function


    ''' <summary>
    ''' Read back as a Double, although the register is written with WriteInt.
    ''' </summary>
    Public Function GetCurrentMode()
        Dim output As Double
        ReadDouble(CurrentMode, output)
        Return output
    End Function

    ''' <summary>
    ''' Same sequence as SetFullConfiguration without ramp, temperature calibration, the alfa
    ''' coefficients and CurrentMode, again with HVONOFF written last.
    ''' </summary>
    Public Overrides Sub SetMainConfiguration(config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteInt(MODE, config.GChannels(ch_id).Mode.value)

        WriteDouble(VBIAS, config.GChannels(ch_id).Vbias.value)
        WriteDouble(MAXV, config.GChannels(ch_id).Vmax.value)
        WriteDouble(MAXI, config.GChannels(ch_id).Imax.value)
        WriteDouble(MAXT, config.TChannels(ch_id).Tlim.value)
        WriteDouble(SIPMTCOEF, config.TChannels(ch_id).SiPMTempCoeff.value)


        If config.GChannels(ch_id).PID_Enabled.value = True Then
            WriteInt(PID, 1)
        Else
            WriteInt(PID, 0)
        End If

        If config.TChannels(ch_id).Mode.value = tChannelConfiguration.TemperatureConfiguration.tTI_FeedbackMode.pTI_FeedbackMode._LUT Then
            WriteInt(LUT, 1)
        Else
            WriteInt(LUT, 0)
        End If

        If config.GChannels(ch_id).Enabled.value = True Then
            WriteInt(HVONOFF, 1)
        Else
            WriteInt(HVONOFF, 0)
        End If

    End Sub

    ''' <summary>
    ''' v is narrowed to Integer for WriteInt, which in VB rounds halves to even, so 2.5 becomes 2
    ''' and 3.5 becomes 4. These setters assign no result, and port, ch_id and phy_id are not used.
    ''' </summary>
    Public Overrides Function SetMode(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteInt(MODE, v)
    End Function

    Public Overrides Function SetBias(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteDouble(VBIAS, v)
    End Function

    Public Overrides Function SetVCompl(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteDouble(MAXV, v)
    End Function

    Public Overrides Function SetICompl(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteDouble(MAXI, v)
    End Function

    Public Overrides Function SetTCompl(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteDouble(MAXT, v)
    End Function

    Public Overrides Function SetSiPMTC(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteDouble(SIPMTCOEF, v)
    End Function

    Public Overrides Function SetLUT_T(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteDouble(LUT_T, v)
    End Function
    Public Overrides Function SetLUT_V(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteDouble(LUT_V, v)
    End Function
    Public Overrides Function SetLUT_addr(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
        ' CShort rounds the same way and throws OverflowException outside -32768 to 32767, before
        ' anything is sent.
        WriteInt(LUT_addr, CShort(v))
    End Function
    Public Overrides Function SetLUT_n(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
        WriteInt(LUT_n, CShort(v))
    End Function

    ''' <summary>
    ''' Fetches the whole register set with one "AT+GETALL" and fills config at ch_id from the
    ''' semicolon-separated reply, where field n holds register n. On success config is returned. On
    ''' a timeout, a short reply or a field that does not parse, the exception is swallowed, config
    ''' may be partly filled, and the function ends without a result after the timeout and lock are
    ''' restored.
    ''' </summary>
    Public Overrides Function GetAllConfiguration(ByRef config As NIpTimeInspectorDataProvider.tChannelConfiguration, ByVal port As Integer, ByVal ch_id As Integer, ByVal phy_id As Integer)
        Dim timeout As Integer
        mymtx.WaitOne()
        ' The reply gets 2000 ms, as a write acknowledgement does.
        timeout = comport.ReadTimeout
        comport.ReadTimeout = 2000

        Select Case connection_mode
            Case ConnectMode.CONNECTION_NONE
                Exit Select
            Case ConnectMode.SERIAL_DIRECT
                Try

                    If comport.IsOpen Then
                        comport.ReadExisting()
                        comport.WriteLine("AT+GETALL")
                        ' ReadLine is called directly instead of through ReadReply, so a timeout
                        ' reaches the outer Catch with the lock still held and is released by the
                        ' common end.
                        Dim temp As String = comport.ReadLine()

                        Dim toconvert As String = Replace(temp, "OK=", "")

                        Try
                            ' A reply "OK=true;1;30.5;..." loses its prefix and splits so that
                            ' strArray(0) is "true" and strArray(VBIAS) is "30.5".
                            Dim strArray As String() = toconvert.Split(";")

                            If (InStr(strArray(0), "false")) Then
                                config.GChannels(ch_id).Enabled.value = False
                            Else
                                config.GChannels(ch_id).Enabled.value = True
                            End If
                            config.GChannels(ch_id).Mode.value = Convert.ToDouble(strArray(MODE), invC)

                            config.GChannels(ch_id).Vbias.value = Convert.ToDouble(strArray(VBIAS), invC)
                            config.GChannels(ch_id).Ramp.value = Convert.ToDouble(strArray(RAMP), invC)
                            config.GChannels(ch_id).Vmax.value = Convert.ToDouble(strArray(MAXV), invC)
                            config.GChannels(ch_id).Imax.value = Convert.ToDouble(strArray(MAXI), invC)
                            config.TChannels(ch_id).Tlim.value = Convert.ToDouble(strArray(MAXT), invC)


                            config.TChannels(ch_id).Calib1.value = Convert.ToDouble(strArray(CTEMPM), invC)
                            config.TChannels(ch_id).Calib2.value = Convert.ToDouble(strArray(CTEMPQ), invC)
                            config.FChannels(ch_id).AlfaVout.value = Convert.ToDouble(strArray(ALFAVOUT), invC)
                            config.FChannels(ch_id).AlfaIout.value = Convert.ToDouble(strArray(ALFAIOUT), invC)
                            config.FChannels(ch_id).AlfaVRef.value = Convert.ToDouble(strArray(ALFAVREF), invC)
                            config.FChannels(ch_id).AlfaTRef.value = Convert.ToDouble(strArray(ALFATREF), invC)


                            config.CChannels(ch_id).Vref1.value = Convert.ToDouble(strArray(VREFM2), invC)
                            config.CChannels(ch_id).Vref2.value = Convert.ToDouble(strArray(VREFM), invC)
                            config.CChannels(ch_id).Vref3.value = Convert.ToDouble(strArray(VREFQ), invC)
                            config.CChannels(ch_id).Iref1.value = Convert.ToDouble(strArray(IOUTM2), invC)
                            config.CChannels(ch_id).Iref2.value = Convert.ToDouble(strArray(IOUTM), invC)
                            ' Iref3 here and Vout1 below are parsed as Decimal, the same registers
                            ' SetCalibConfiguration writes with WriteDecimal.
                            config.CChannels(ch_id).Iref3.value = Convert.ToDecimal(strArray(IOUTQ), invC)
                            config.CChannels(ch_id).V1.value = Convert.ToDouble(strArray(VM2), invC)
                            config.CChannels(ch_id).V2.value = Convert.ToDouble(strArray(VM), invC)
                            config.CChannels(ch_id).V3.value = Convert.ToDouble(strArray(VQ), invC)
                            config.CChannels(ch_id).Vout1.value = Convert.ToDecimal(strArray(VOUTM2), invC)
                            config.CChannels(ch_id).Vout2.value = Convert.ToDouble(strArray(VOUTM), invC)
                            config.CChannels(ch_id).Vout3.value = Convert.ToDouble(strArray(VOUTQ), invC)

                            config.TChannels(ch_id).SiPMTempCoeff.value = Convert.ToDouble(strArray(SIPMTCOEF), invC)
                            If (InStr(strArray(LUT), "false")) Then
                                config.TChannels(ch_id).Mode.value = tChannelConfiguration.TemperatureConfiguration.tTI_FeedbackMode.pTI_FeedbackMode._SiPMTEMPCOEFF
                            Else
                                config.TChannels(ch_id).Mode.value = tChannelConfiguration.TemperatureConfiguration.tTI_FeedbackMode.pTI_FeedbackMode._LUT
                            End If
                            ' These nested reads set ReadTimeout to 200 and restore it to this
                            ' method's 2000. If one times out, ReadReply releases only the nested
                            ' lock count and the inner Catch sends control to the final release.
                            config.TChannels(ch_id).SensorT_implemented.value = GetTSensor()
                            ' Fixed capability flags, not read from the unit.
                            config.TChannels(ch_id).Peltier_implemented.value = False
                            config.TChannels(ch_id).MaxT_implemented.value = True
                            config.TChannels(ch_id).LUT_implemented.value = False
                            config.GChannels(ch_id).PID_Enabled.value = GetTPID()

                            If config.GChannels(ch_id).SN > 714 Then
                                config.GChannels(ch_id).CurrentMode.value = GetCurrentMode()
                            End If

                            comport.ReadTimeout = timeout
                            mymtx.ReleaseMutex()
                            GetAllConfiguration = (config)
                            Exit Function
                        Catch Ex As Exception
                        End Try
                    Else

                    End If
                Catch ex As Exception
                End Try

                Exit Select

        End Select
        comport.ReadTimeout = timeout
        mymtx.ReleaseMutex()
    End Function

    ''' <summary>
    ''' read the pD active channel status
    ''' </summary>
    ''' <param name="data_ch"></param>
    ''' <returns></returns>
    Public Overrides Function GetAllStatus(ByRef data_ch As NIpTimeInspectorDataProvider.UiDATA.ChannelData)
        ' Sends "AT+GETSTATUS" and maps the reply fields: 0 output voltage, 1 current, 2 reference
        ' voltage, 3 to 5 temperature, controller output and setpoint, and 6 and 7 the voltage and
        ' current compliance flags. A reply timeout is rethrown by ReadReply. Parsing happens
        ' after the lock is released, so a malformed reply also throws to the caller without
        ' holding it.
        Dim timeout As Integer
        mymtx.WaitOne()
        timeout = comport.ReadTimeout
        comport.ReadTimeout = 1000
        Dim strArray As String() = Nothing
        Select Case connection_mode
            Case ConnectMode.CONNECTION_NONE
                Exit Select
            Case ConnectMode.SERIAL_DIRECT
                If comport.IsOpen Then
                    comport.ReadExisting()
                    comport.WriteLine("AT+GETSTATUS")

                    Dim temp As String = ReadReply(timeout)

                    Dim toconvert As String = Replace(temp, "OK=", "")

                    strArray = toconvert.Split(";")
                    comport.ReadTimeout = timeout
                    mymtx.ReleaseMutex()
                    ' A negative current is clamped, so "-0.002" is stored as 0.
                    If Convert.ToDouble(strArray(1), invC) < 0 Then
                        strArray(1) = 0.ToString
                    End If
                    data_ch.CurrentData(0) = Convert.ToDouble(strArray(1), invC)
                    data_ch.VoltageData(0) = Convert.ToDouble(strArray(0), invC) 'VOut
                    data_ch.TemperatureData(0) = Convert.ToDouble(strArray(3), invC) 'Tout
                    data_ch.TemperatureControllerData(0) = Convert.ToDouble(strArray(4), invC) 'Peltier_out
                    data_ch.SetPointData(0) = Convert.ToDouble(strArray(5), invC) 'SetpointTOut
                    data_ch.ReferenceVData(0) = Convert.ToDouble(strArray(2), invC) 'Vref   
                    ' Flag fields containing "false" give 0; any other text gives 1.
                    If (InStr(strArray(6), "false")) Then
                        data_ch.ComplVData(0) = 0
                    Else
                        data_ch.ComplVData(0) = 1
                    End If
                    If (InStr(strArray(7), "false")) Then
                        data_ch.ComplIData(0) = 0
                    Else
                        data_ch.ComplIData(0) = 1
                    End If
                    GetAllStatus = (data_ch)
                    Exit Function
                End If

                Exit Select
        End Select
        mymtx.ReleaseMutex()
    End Function
    ''' <summary>
    ''' At power on this function will probe whether is an NIPM device connected TRUE / not connected FALSE
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ProbeConnection() As Boolean
        ' Sends "AT+GET,0" and reports True if any line arrives within 1000 ms; the reply text is
        ' not checked. A closed port gives False, and with CONNECTION_NONE control reaches the end
        ' unassigned, where a Boolean function returns False.
        mymtx.WaitOne()
        Dim timeout As Integer
        timeout = comport.ReadTimeout
        comport.ReadTimeout = 1000

        Select Case connection_mode
            Case ConnectMode.CONNECTION_NONE


                Exit Select
            Case ConnectMode.SERIAL_DIRECT
                If comport.IsOpen Then

                    comport.ReadExisting()
                    comport.WriteLine("AT+GET,0")
                    Dim temp As String

                    Try
                        temp = comport.ReadLine()
                    Catch ex As Exception
                        comport.ReadTimeout = timeout
                        mymtx.ReleaseMutex()
                        ProbeConnection = False

                        Exit Function
                    End Try

                    comport.ReadTimeout = timeout
                    mymtx.ReleaseMutex()
                    ProbeConnection = True
                    Exit Function

                Else

                    comport.ReadTimeout = timeout
                    mymtx.ReleaseMutex()
                    ProbeConnection = False
                    Exit Function
                End If
        End Select

        comport.ReadTimeout = timeout

        mymtx.ReleaseMutex()


    End Function


    Public Overrides Sub SetHVONOFF(v As Integer, port As Integer, ch_id As Integer, phy_id As Integer)
        ' v is written unchanged, while SetFullConfiguration and SetMainConfiguration only ever
        ' send 0 or 1 to this register.
        WriteInt(HVONOFF, v)
    End Sub

    Public Overrides Sub SetI2CBaseAddr(v As Integer, port As Integer, ch_id As Integer, phy_id As Integer)
        ' Writes the register that GetBaseAddr reads back into config.
        WriteInt(I2Caddress, v)
    End Sub


    Public Overrides Sub EmergencyStop(port As Integer, ch_id As Integer, phy_id As Integer)
        ' Writes 0 to ES; the arguments are not used.
        WriteInt(ES, 0)
    End Sub


    Public Overrides Sub SetToZero(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)

        ' v is rounded to Integer as in SetMode before it is written to IZero, the register
        ' GetIzero reads.
        WriteInt(IZero, v)
    End Sub

    Public Overrides Function GetBiasVoltageData(port As Integer, ch_id As Integer, phy_id As Integer)
        Dim result As Double
        ReadDouble(VBIAS, result)
        Return result
    End Function


    Public Overrides Function GetHVOnOffData(ByRef data_ch As NIpTimeInspectorDataProvider.UiDATA.ChannelData)
        ' data_ch is not touched; the result is 0 or 1 from ReadBool.
        Dim output As Integer
        ReadBool(HVONOFF, output)
        Return output
    End Function

    Public Overrides Function ReadCalibration(ByRef config As NIpTimeInspectorDataProvider.tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
        ' Reads the twelve calibration registers one by one, each as its own locked exchange with
        ' a 200 ms reply limit, instead of GetAllConfiguration's single request. temp is shared:
        ' it starts at 0 and ReadDouble leaves it alone when there is no connection, so every
        ' field then gets 0. A timeout throws part way, with earlier fields already set.
        Dim temp As Double
        ReadDouble(VREFM2, temp)
        config.CChannels(ch_id).Vref1.value = temp
        ReadDouble(VREFM, temp)
        config.CChannels(ch_id).Vref2.value = temp
        ReadDouble(VREFQ, temp)
        config.CChannels(ch_id).Vref3.value = temp
        ReadDouble(IOUTM2, temp)
        config.CChannels(ch_id).Iref1.value = temp
        ReadDouble(IOUTM, temp)
        config.CChannels(ch_id).Iref2.value = temp
        ReadDouble(IOUTQ, temp)
        config.CChannels(ch_id).Iref3.value = temp
        ReadDouble(VM2, temp)
        config.CChannels(ch_id).V1.value = temp
        ReadDouble(VM, temp)
        config.CChannels(ch_id).V2.value = temp
        ReadDouble(VQ, temp)
        config.CChannels(ch_id).V3.value = temp


        ReadDouble(VOUTM2, temp)
        config.CChannels(ch_id).Vout1.value = temp
        ReadDouble(VOUTM, temp)
        config.CChannels(ch_id).Vout2.value = temp
        ReadDouble(VOUTQ, temp)
        config.CChannels(ch_id).Vout3.value = temp

        Return (config)
    End Function


    Public Overrides Function GetIzero(port As Integer, ch_id As Integer, phy_id As Integer)
        Dim output As Double
        ReadDouble(IZero, output)
        Return output
    End Function

    Public Overrides Sub SaveOnEeprom(port As Integer, ch_id As Integer, phy_id As Integer)
        ' Writes 1 to SAVE, the same step CheckDevice takes after its rotation.
        WriteInt(SAVE, 1)
    End Sub

    Public Overrides Sub GetDeviceInfo(ByVal device As pTI_Device)

    End Sub


    Public Overrides Function GetFW(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
        ' Stores the firmware register in config as well as returning it; it stays 0 when there is
        ' no connection.
        Dim fv As Double
        ReadDouble(FW, fv)
        config.GChannels(ch_id).FirmwareVersion = fv
        Return fv
    End Function

    Public Overrides Function GetHW(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
        ' Same pattern as GetFW for the HW register.
        Dim hv As Double
        ReadDouble(HW, hv)
        config.GChannels(ch_id).HardwareVersion = hv
        Return hv
    End Function

    Public Overrides Function ReadSNCh(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
        ' Stores the serial number in config, where SetFullConfiguration and GetAllConfiguration
        ' compare it with 714 to decide whether CurrentMode is handled.
        Dim ch0sn As Double = 0
        ReadDouble(SN, ch0sn)
        config.GChannels(ch_id).SN = ch0sn
        Return ch0sn
    End Function
    Public Overrides Function ReadPD(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
        ' Stores the PD_CODE register in config as Model and returns it.
        Dim ch0model As Double = 0
        ReadDouble(PD_CODE, ch0model)
        config.GChannels(ch_id).Model = ch0model
        Return ch0model
    End Function

    Public Overrides Function GetBaseAddr(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
        ' Reads back the register written by SetI2CBaseAddr and stores it in config.
        Dim result As Double = 0
        ReadDouble(I2Caddress, result)
        config.GChannels(ch_id).i2cBaseAddress = result
        Return result
    End Function

    Public Overrides Function GetI2CPinStatus(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
        ' Reads register LED as a Double; config is not changed.
        Dim result As Double = 0
        ReadDouble(LED, result)
        Return result
    End Function

    Public Overrides Function GetLUT_T(port As Integer, ch_id As Integer, phy_id As Integer)
        ' Each LUT getter reads one register through ReadDouble, including LUT_addr and LUT_n,
        ' which the setters write as integers.
        Dim result As Double = 0
        ReadDouble(LUT_T, result)
        Return result
    End Function

    Public Overrides Function GetLUT_V(port As Integer, ch_id As Integer, phy_id As Integer)
        Dim result As Double = 0
        ReadDouble(LUT_V, result)
        Return result
    End Function

    Public Overrides Function GetLUT_addr(port As Integer, ch_id As Integer, phy_id As Integer)
        Dim result As Double = 0
        ReadDouble(LUT_addr, result)
        Return result
    End Function

    Public Overrides Function GetLUT_n(port As Integer, ch_id As Integer, phy_id As Integer)
        Dim result As Double = 0
        ReadDouble(LUT_n, result)
        Return result
    End Function

End Class
