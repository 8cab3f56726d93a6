' Drives one device channel through an I2C adapter by reading and writing numbered registers that
' carry configuration, calibration, live readings and identity data. Every register value travels
' as the four bytes of a Single: GetBytesSingle encodes values before FDC.RegisterModuleWrite, and
' BAToSingle decodes what FDC.RegisterModuleRead returns. The PHYclass overrides either push
' fields of a tChannelConfiguration entry at ch_id to the device, or pull device values back into
' that entry or into a UiDATA.ChannelData. Register access is wrapped in WaitOne and ReleaseMutex
' on the shared mymtx, so a multi-register sequence runs as a block against other callers. The
' CurrentMode register is touched only when GChannels(ch_id).SN, which ReadSNCh fills, exceeds
' 714.
Imports System.Text
Imports System
Imports FTDI_I2C
Imports NIpTimeInspectorDataProvider

Public Class FTDI_I2C_Device
    Inherits PHYclass
    ''' <summary>
    ''' Single adapter instance used by every method; each call passes a port and one of the
    ''' register address constants below.
    ''' </summary>
    Public FDC As New FTDI_IIC_ADAPTER

    Dim invC As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
    Private connection_mode As ConnectMode = ConnectMode.CONNECTION_NONE

    ''' <summary>
    ''' Configuration register addresses, each holding one Single; the configuration and
    ''' single-value setters write them, and GetAllConfiguration and the getters read them back.
    ''' </summary>
    Const HVONOFF As Integer = &H0
    Const MODE As Integer = &H1
    Const VBIAS As Integer = &H2
    Const RAMP As Integer = &H3
    Const MAXV As Integer = &H4
    Const MAXI As Integer = &H5
    Const MAXT As Integer = &H6
    Const CTEMPM As Integer = &H8
    Const CTEMPQ As Integer = &H9
    Const ALFAVOUT As Integer = &HA
    Const ALFAIOUT As Integer = &HB
    Const ALFAVREF As Integer = &HC
    Const ALFATREF As Integer = &HD
    ''' <summary>
    ''' VREFM2, VREFM and VREFQ are read into Vref1 to Vref3 by ReadCalibration and
    ''' GetAllConfiguration, but no method here writes them.
    ''' </summary>
    Const VREFM2 As Integer = &HE
    Const VREFM As Integer = &HF
    Const VREFQ As Integer = &H10
    Const IOUTM2 As Integer = &H11
    Const IOUTM As Integer = &H12
    Const IOUTQ As Integer = &H13
    Const VM2 As Integer = &H14
    Const VM As Integer = &H15
    Const VQ As Integer = &H16
    Const VOUTM2 As Integer = &H17
    Const VOUTM As Integer = &H18
    Const VOUTQ As Integer = &H19
    Const ICOMPM As Integer = &H1A
    Const ICOMPQ As Integer = &H1B
    Const SIPMTCOEF As Integer = &H1C
    Const LUT As Integer = &H1D
    Const PID As Integer = &H1E
    Const ES As Integer = &H1F
    Const IZero As Integer = &H21
    Const ICOMPM2 As Integer = &H22
    Const LUT_addr As Integer = &H24
    Const LUT_T As Integer = &H25
    Const LUT_V As Integer = &H26
    Const LUT_n As Integer = &H27
    Const I2Caddress As Integer = &H28
    Const Tcal As Integer = &H29
    Const ADCTm As Integer = &H2A
    Const DACTm As Integer = &H2B
    Const DACTq As Integer = &H2C
    ''' <summary>
    ''' Written by SetFullConfiguration and read by GetAllConfiguration only when the channel's SN
    ''' exceeds 714.
    ''' </summary>
    Const CurrentMode As Integer = &H51

    ''' <summary>
    ''' Live reading registers that this class only reads: GetAllStatus polls most of them, TSensor
    ''' feeds SensorT_implemented, and LED is returned by GetI2CPinStatus.
    ''' </summary>
    Const TSensor As Integer = &HE3
    Const NTC As Integer = &HE4
    Const LED As Integer = &HE5
    Const VIN As Integer = &HE6
    Const VOUT As Integer = &HE7
    Const IOUT As Integer = &HE8
    Const VREF As Integer = &HE9
    Const TREF As Integer = &HEA
    Const VTARGET As Integer = &HEB
    Const VCOMPL As Integer = &HF9
    Const ICOMPL As Integer = &HFA

    ''' <summary>
    ''' Identity registers read by ReadPD, GetFW, GetHW and ReadSNCh, plus SAVE, which gets 1.0 from
    ''' SaveOnEeprom and at the end of CheckDevice.
    ''' </summary>
    Const PD_CODE As Integer = &HFB
    Const FW As Integer = &HFC
    Const HW As Integer = &HFD
    Const SN As Integer = &HFE
    Const SAVE As Integer = &HFF

    ''' <summary>
    ''' Encodes a Single as its four IEEE 754 bytes in machine byte order. Callers pass Double,
    ''' Decimal or Integer values, which are narrowed to Single first, so 1 becomes bytes 00 00 80
    ''' 3F on a little-endian host.
    ''' </summary>
    Public Function GetBytesSingle(ByVal argument As Single) As Byte()

        Return BitConverter.GetBytes(argument)

    End Function

    ''' <summary>
    ''' Decodes four bytes starting at index back into a Single. Every caller here passes index 0,
    ''' and BitConverter throws if fewer than four bytes remain after index.
    ''' </summary>
    Public Function BAToSingle(bytes As Byte(), index As Integer) As Single

        Return BitConverter.ToSingle(bytes, index)

    End Function


    ''' <summary>
    ''' Only I2C mode opens the cable; the adapter's Initialization then runs, and ConnectCable's
    ''' result is returned boxed. Any other mode touches nothing and returns False.
    ''' </summary>
    Public Overrides Function ConnectDevice(ConnectionMode As ConnectMode, ByVal cable_name As String) As Object
        mymtx.WaitOne()
        If (ConnectionMode = ConnectMode.I2C) Then
            Dim fout As Boolean
            fout = FDC.ConnectCable(cable_name)
            FDC.Initialization()
            mymtx.ReleaseMutex()
            Return fout
        End If
        mymtx.ReleaseMutex()
        Return False
    End Function

    ''' <summary>
    ''' Waits on the lock so that any register sequence another thread holds finishes before the
    ''' cable closes, then returns the adapter's result boxed.
    ''' </summary>
    Public Overrides Function DisconnectDevice() As Object
        mymtx.WaitOne()
        Dim fout As Boolean = FDC.DisconnectCable()
        mymtx.ReleaseMutex()
        Return fout
    End Function

    ''' <summary>
    ''' Reads the Single values at registers &amp;H52, &amp;H53 and &amp;H54, taking and releasing
    ''' the lock around each read, so another thread can run between the three reads.
    ''' </summary>
    Public Overrides Sub CheckDevice(port As Integer)
        mymtx.WaitOne()
        Dim GNFastBytes = FDC.RegisterModuleRead(port, &H52)
        Dim GNFast = BAToSingle(GNFastBytes, &H0)
        mymtx.ReleaseMutex()

        mymtx.WaitOne()
        Dim GNSlowBytes = FDC.RegisterModuleRead(port, &H53)
        Dim GNSlow = BAToSingle(GNSlowBytes, &H0)
        mymtx.ReleaseMutex()

        mymtx.WaitOne()
        Dim TrBytes = FDC.RegisterModuleRead(port, &H54)
        Dim Tr = BAToSingle(TrBytes, &H0)
        mymtx.ReleaseMutex()


        ' If all four range checks pass, for example &H52 = 2.0, &H53 = 50.0 and &H54 = 0.5, the
        ' values are written back rotated: &H54's bytes go to &H52, &H52's go to &H53 and &H53's
        ' go to &H54, and then SAVE gets 1.0. Afterwards &H52 reads 0.5, which fails GNFast > 1,
        ' so a second call changes nothing. Any value out of range, such as &H54 = 1.0, leaves
        ' every register untouched.
        If (GNFast > 1.0F) And (GNSlow < 100.0F) And (Tr > 0.0F) And (Tr < 1.0F) Then
            mymtx.WaitOne()
            FDC.RegisterModuleWrite(port, &H52, TrBytes)
            FDC.RegisterModuleWrite(port, &H53, GNFastBytes)
            FDC.RegisterModuleWrite(port, &H54, GNSlowBytes)
            FDC.RegisterModuleWrite(port, SAVE, GetBytesSingle(1))
            mymtx.ReleaseMutex()

        End If
    End Sub

    ''' <summary>
    ''' Pushes one channel's full configuration from the GChannels, TChannels and FChannels entries
    ''' at ch_id, all under a single lock hold; phy_id is not used.
    ''' </summary>
    Public Overrides Sub SetFullConfiguration(ByVal config As tChannelConfiguration, port As Integer, ByVal ch_id As Integer, ByVal phy_id As Integer)
        mymtx.WaitOne()

        FDC.RegisterModuleWrite(port, MODE, GetBytesSingle(config.GChannels(ch_id).Mode.value))
        FDC.RegisterModuleWrite(port, VBIAS, GetBytesSingle(config.GChannels(ch_id).Vbias.value))
        FDC.RegisterModuleWrite(port, RAMP, GetBytesSingle(config.GChannels(ch_id).Ramp.value))
        FDC.RegisterModuleWrite(port, MAXV, GetBytesSingle(config.GChannels(ch_id).Vmax.value))
        FDC.RegisterModuleWrite(port, MAXI, GetBytesSingle(config.GChannels(ch_id).Imax.value))
        FDC.RegisterModuleWrite(port, MAXT, GetBytesSingle(config.TChannels(ch_id).Tlim.value))
        FDC.RegisterModuleWrite(port, PID, GetBytesSingle(config.GChannels(ch_id).PID_Enabled.value))


        ' CTEMPM and CTEMPQ are written only here; SetMainConfiguration skips them.
        FDC.RegisterModuleWrite(port, CTEMPM, GetBytesSingle(config.TChannels(ch_id).Calib1.value))
        FDC.RegisterModuleWrite(port, CTEMPQ, GetBytesSingle(config.TChannels(ch_id).Calib2.value))
        FDC.RegisterModuleWrite(port, SIPMTCOEF, GetBytesSingle(config.TChannels(ch_id).SiPMTempCoeff.value))

        ' The four ALFA registers are likewise written only by this method.
        FDC.RegisterModuleWrite(port, ALFAVOUT, GetBytesSingle(config.FChannels(ch_id).AlfaVout.value))
        FDC.RegisterModuleWrite(port, ALFAIOUT, GetBytesSingle(config.FChannels(ch_id).AlfaIout.value))
        FDC.RegisterModuleWrite(port, ALFAVREF, GetBytesSingle(config.FChannels(ch_id).AlfaVRef.value))
        FDC.RegisterModuleWrite(port, ALFATREF, GetBytesSingle(config.FChannels(ch_id).AlfaTRef.value))


        ' The feedback mode collapses to a flag: 1.0 for _LUT and 0.0 for any other mode.
        If ((config.TChannels(ch_id).mode.value = tChannelConfiguration.TemperatureConfiguration.tTI_FeedbackMode.pTI_FeedbackMode._LUT)) Then
            FDC.RegisterModuleWrite(port, LUT, GetBytesSingle(1))
        Else

            FDC.RegisterModuleWrite(port, LUT, GetBytesSingle(0))
        End If

        ' HVONOFF is written after mode, bias, limits and calibration, so every other register
        ' already holds its new value when the enable flag lands.
        If (config.GChannels(ch_id).Enabled.value) Then
            FDC.RegisterModuleWrite(port, HVONOFF, GetBytesSingle(1))
        Else

            FDC.RegisterModuleWrite(port, HVONOFF, GetBytesSingle(0))
        End If
        ' SN is the value ReadSNCh last stored: 714 or below skips CurrentMode, and 715 writes it.
        If (config.GChannels(ch_id).SN > 714) Then
            FDC.RegisterModuleWrite(port, CurrentMode, GetBytesSingle(config.GChannels(ch_id).CurrentMode.value))
        End If

        mymtx.ReleaseMutex()
    End Sub


    ''' <summary>
    ''' Copies three coefficient triples from CChannels(ch_id): V1 to V3 into VM2, VM and VQ; Vout1
    ''' to Vout3 into VOUTM2, VOUTM and VOUTQ; Iref1 to Iref3 into IOUTM2, IOUTM and IOUTQ. Each
    ''' helper takes the lock on its own, so another thread can run between the three groups.
    ''' </summary>
    Public Overrides Sub SetCalibConfiguration(ByVal config As tChannelConfiguration, port As Integer, ByVal ch_id As Integer, ByVal phy_id As Integer)
        SetDACCalibrationCoefficient(port, config.CChannels(ch_id).V1.value, config.CChannels(ch_id).V2.value, config.CChannels(ch_id).V3.value)
        SetADCCalibrationCoefficient(port, config.CChannels(ch_id).Vout1.value, config.CChannels(ch_id).Vout2.value, config.CChannels(ch_id).Vout3.value)
        SetICalibrationCoefficient(port, config.CChannels(ch_id).Iref1.value, config.CChannels(ch_id).Iref2.value, config.CChannels(ch_id).Iref3.value)
    End Sub

    ''' <summary>
    ''' Writes m2, m and q to the consecutive registers &amp;H14 to &amp;H16. Each Double is
    ''' narrowed to Single, so 0.1 is stored as about 0.100000001.
    ''' </summary>
    Public Sub SetDACCalibrationCoefficient(port As Integer, m2 As Double, m As Double, q As Double)
        mymtx.WaitOne()
        FDC.RegisterModuleWrite(port, VM2, GetBytesSingle(m2))
        FDC.RegisterModuleWrite(port, VM, GetBytesSingle(m))
        FDC.RegisterModuleWrite(port, VQ, GetBytesSingle(q))
        mymtx.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' m2 is Decimal while m and q are Double; all three become Single before encoding.
    ''' </summary>
    Public Sub SetADCCalibrationCoefficient(port As Integer, m2 As Decimal, m As Double, q As Double)
        mymtx.WaitOne()
        FDC.RegisterModuleWrite(port, VOUTM2, GetBytesSingle(m2))
        FDC.RegisterModuleWrite(port, VOUTM, GetBytesSingle(m))
        FDC.RegisterModuleWrite(port, VOUTQ, GetBytesSingle(q))
        mymtx.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Writes to the same registers that GetAllConfiguration and ReadCalibration decode into Iref1
    ''' to Iref3, so a write followed by a read round-trips within Single precision.
    ''' </summary>
    Public Sub SetICalibrationCoefficient(port As Integer, m2 As Double, m As Double, q As Double)
        mymtx.WaitOne()
        FDC.RegisterModuleWrite(port, IOUTM2, GetBytesSingle(m2))
        FDC.RegisterModuleWrite(port, IOUTM, GetBytesSingle(m))
        FDC.RegisterModuleWrite(port, IOUTQ, GetBytesSingle(q))
        mymtx.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Writes a subset of what SetFullConfiguration writes: RAMP, CTEMPM, CTEMPQ, the ALFA
    ''' registers and CurrentMode keep whatever the device already holds.
    ''' </summary>
    Public Overrides Sub SetMainConfiguration(ByVal config As tChannelConfiguration, port As Integer, ByVal ch_id As Integer, ByVal phy_id As Integer)
        mymtx.WaitOne()
        FDC.RegisterModuleWrite(port, MODE, GetBytesSingle(config.GChannels(ch_id).Mode.value))
        FDC.RegisterModuleWrite(port, VBIAS, GetBytesSingle(config.GChannels(ch_id).Vbias.value))
        FDC.RegisterModuleWrite(port, MAXV, GetBytesSingle(config.GChannels(ch_id).Vmax.value))
        FDC.RegisterModuleWrite(port, MAXI, GetBytesSingle(config.GChannels(ch_id).Imax.value))
        FDC.RegisterModuleWrite(port, PID, GetBytesSingle(config.GChannels(ch_id).PID_Enabled.value))
        FDC.RegisterModuleWrite(port, MAXT, GetBytesSingle(config.TChannels(ch_id).Tlim.value))
        FDC.RegisterModuleWrite(port, SIPMTCOEF, GetBytesSingle(config.TChannels(ch_id).SiPMTempCoeff.value))
        If ((config.TChannels(ch_id).mode.value = tChannelConfiguration.TemperatureConfiguration.tTI_FeedbackMode.pTI_FeedbackMode._LUT)) Then
            FDC.RegisterModuleWrite(port, LUT, GetBytesSingle(1))
        Else

            FDC.RegisterModuleWrite(port, LUT, GetBytesSingle(0))
        End If
        If (config.GChannels(ch_id).Enabled.value) Then
            FDC.RegisterModuleWrite(port, HVONOFF, GetBytesSingle(1))
        Else

            FDC.RegisterModuleWrite(port, HVONOFF, GetBytesSingle(0))
        End If

        mymtx.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Every single-register setter follows this pattern: narrow v to Single, write its bytes under
    ''' the lock, and return the byte RegisterModuleWrite gave back, boxed. ch_id and phy_id are not
    ''' used.
    ''' </summary>
    Public Overrides Function SetMode(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim outb As Byte = FDC.RegisterModuleWrite(port, MODE, GetBytesSingle(v))
        mymtx.ReleaseMutex()

        Return outb

    End Function
    Public Overrides Function SetBias(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim outb As Byte = FDC.RegisterModuleWrite(port, VBIAS, GetBytesSingle(v))
        mymtx.ReleaseMutex()

        Return outb

    End Function

    Public Overrides Function SetVCompl(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim outb As Byte = FDC.RegisterModuleWrite(port, MAXV, GetBytesSingle(v))
        mymtx.ReleaseMutex()

        Return outb

    End Function

    Public Overrides Function SetICompl(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim outb As Byte = FDC.RegisterModuleWrite(port, MAXI, GetBytesSingle(v))
        mymtx.ReleaseMutex()

        Return outb

    End Function

    Public Overrides Function SetTCompl(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim outb As Byte = FDC.RegisterModuleWrite(port, MAXT, GetBytesSingle(v))
        mymtx.ReleaseMutex()

        Return outb

    End Function

    Public Overrides Function SetSiPMTC(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim outb As Byte = FDC.RegisterModuleWrite(port, SIPMTCOEF, GetBytesSingle(v))
        mymtx.ReleaseMutex()

        Return outb

    End Function

    ''' <summary>
    ''' The four LUT setters write LUT_addr, LUT_T, LUT_V and LUT_n, the registers the matching
    ''' GetLUT functions read back.
    ''' </summary>
    Public Overrides Function SetLUT_addr(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim outb As Byte = FDC.RegisterModuleWrite(port, LUT_addr, GetBytesSingle(v))
        mymtx.ReleaseMutex()

        Return outb

    End Function

    Public Overrides Function SetLUT_T(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim outb As Byte = FDC.RegisterModuleWrite(port, LUT_T, GetBytesSingle(v))
        mymtx.ReleaseMutex()

        Return outb

    End Function

    Public Overrides Function SetLUT_V(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim outb As Byte = FDC.RegisterModuleWrite(port, LUT_V, GetBytesSingle(v))
        mymtx.ReleaseMutex()

        Return outb

    End Function

    Public Overrides Function SetLUT_n(v As Double, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim outb As Byte = FDC.RegisterModuleWrite(port, LUT_n, GetBytesSingle(v))
        mymtx.ReleaseMutex()

        Return outb

    End Function

    ''' <summary>
    ''' Unlike the setters above, this one returns nothing, so the adapter's result is dropped.
    ''' </summary>
    Public Overrides Sub SetToZero(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
        mymtx.WaitOne()
        FDC.RegisterModuleWrite(port, IZero, GetBytesSingle(v))

        mymtx.ReleaseMutex()

    End Sub


    ''' <summary>
    ''' Integer v converts exactly, so 1 is written as 1.0F and 0 as 0.0F.
    ''' </summary>
    Public Overrides Sub SetHVONOFF(v As Integer, port As Integer, ch_id As Integer, phy_id As Integer)
        mymtx.WaitOne()
        FDC.RegisterModuleWrite(port, HVONOFF, GetBytesSingle(v))

        mymtx.ReleaseMutex()

    End Sub

    ''' <summary>
    ''' Writes the I2Caddress register, which GetBaseAddr reads back.
    ''' </summary>
    Public Overrides Sub SetI2CBaseAddr(v As Integer, port As Integer, ch_id As Integer, phy_id As Integer)

        mymtx.WaitOne()
        FDC.RegisterModuleWrite(port, I2Caddress, GetBytesSingle(v))

        mymtx.ReleaseMutex()
    End Sub


    ''' <summary>
    ''' One mutex shared by every register method. A Mutex belongs to the thread that acquired it,
    ''' so each ReleaseMutex must run on the thread that called WaitOne, and that thread can call
    ''' WaitOne again without blocking. Its place below the methods does not matter, because field
    ''' initializers run when the object is constructed.
    ''' </summary>
    Dim mymtx As New Threading.Mutex()
    Dim cntr = 0
    ''' <summary>
    ''' Reads every configuration and calibration register into the GChannels, TChannels, FChannels
    ''' and CChannels entries at ch_id, then returns config itself.
    ''' </summary>
    Public Overrides Function GetAllConfiguration(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        ' The lock is released however the reads end, also when one of them throws.
        Try
            Console.WriteLine(cntr)
            ' Flags stored as Single become booleans by comparison with zero: 1.0 gives True and
            ' 0.0 gives False.
            config.GChannels(ch_id).Enabled.value = (BAToSingle(FDC.RegisterModuleRead(port, HVONOFF), &H0) <> 0)
            config.GChannels(ch_id).Mode.value = BAToSingle(FDC.RegisterModuleRead(port, MODE), &H0)
            config.GChannels(ch_id).Vbias.value = BAToSingle(FDC.RegisterModuleRead(port, VBIAS), &H0)
            config.GChannels(ch_id).Ramp.value = BAToSingle(FDC.RegisterModuleRead(port, RAMP), &H0)
            config.GChannels(ch_id).Vmax.value = BAToSingle(FDC.RegisterModuleRead(port, MAXV), &H0)
            config.GChannels(ch_id).Imax.value = BAToSingle(FDC.RegisterModuleRead(port, MAXI), &H0)
            config.GChannels(ch_id).PID_Enabled.value = (BAToSingle(FDC.RegisterModuleRead(port, PID), &H0) <> 0)

            config.TChannels(ch_id).Tlim.value = BAToSingle(FDC.RegisterModuleRead(port, MAXT), &H0)
            config.TChannels(ch_id).Calib1.value = BAToSingle(FDC.RegisterModuleRead(port, CTEMPM), &H0)
            config.TChannels(ch_id).Calib2.value = BAToSingle(FDC.RegisterModuleRead(port, CTEMPQ), &H0)
            config.FChannels(ch_id).AlfaVout.value = BAToSingle(FDC.RegisterModuleRead(port, ALFAVOUT), &H0)
            config.FChannels(ch_id).AlfaIout.value = BAToSingle(FDC.RegisterModuleRead(port, ALFAIOUT), &H0)
            config.FChannels(ch_id).AlfaVRef.value = BAToSingle(FDC.RegisterModuleRead(port, ALFAVREF), &H0)
            config.FChannels(ch_id).AlfaTRef.value = BAToSingle(FDC.RegisterModuleRead(port, ALFATREF), &H0)
            ' Uses the same register-to-field pairing as ReadCalibration; for V, Vout and Iref
            ' this is the inverse of what SetCalibConfiguration writes.
            config.CChannels(ch_id).Vref1.value = BAToSingle(FDC.RegisterModuleRead(port, VREFM2), &H0)
            config.CChannels(ch_id).Vref2.value = BAToSingle(FDC.RegisterModuleRead(port, VREFM), &H0)
            config.CChannels(ch_id).Vref3.value = BAToSingle(FDC.RegisterModuleRead(port, VREFQ), &H0)
            config.CChannels(ch_id).Iref1.value = BAToSingle(FDC.RegisterModuleRead(port, IOUTM2), &H0)
            config.CChannels(ch_id).Iref2.value = BAToSingle(FDC.RegisterModuleRead(port, IOUTM), &H0)
            config.CChannels(ch_id).Iref3.value = BAToSingle(FDC.RegisterModuleRead(port, IOUTQ), &H0)
            config.CChannels(ch_id).V1.value = BAToSingle(FDC.RegisterModuleRead(port, VM2), &H0)
            config.CChannels(ch_id).V2.value = BAToSingle(FDC.RegisterModuleRead(port, VM), &H0)
            config.CChannels(ch_id).V3.value = BAToSingle(FDC.RegisterModuleRead(port, VQ), &H0)
            config.CChannels(ch_id).Vout1.value = BAToSingle(FDC.RegisterModuleRead(port, VOUTM2), &H0)
            config.CChannels(ch_id).Vout2.value = BAToSingle(FDC.RegisterModuleRead(port, VOUTM), &H0)
            config.CChannels(ch_id).Vout3.value = BAToSingle(FDC.RegisterModuleRead(port, VOUTQ), &H0)

            config.TChannels(ch_id).SiPMTempCoeff.value = BAToSingle(FDC.RegisterModuleRead(port, SIPMTCOEF), &H0)
            ' The Single in the LUT flag register is assigned directly to the feedback-mode value.
            config.TChannels(ch_id).mode.value = BAToSingle(FDC.RegisterModuleRead(port, LUT), &H0)
            config.TChannels(ch_id).SensorT_implemented.value = (BAToSingle(FDC.RegisterModuleRead(port, TSensor), &H0) <> 0)
            ' These three capability flags are fixed here, not read from the device.
            config.TChannels(ch_id).Peltier_implemented.value = False
            config.TChannels(ch_id).MaxT_implemented.value = True
            config.TChannels(ch_id).LUT_implemented.value = False
            ' Depends on SN having been set earlier, for example by ReadSNCh; this method does not
            ' read the SN register itself.
            If (config.GChannels(ch_id).SN > 714) Then
                config.GChannels(ch_id).CurrentMode.value = BAToSingle(FDC.RegisterModuleRead(port, CurrentMode), &H0)
            End If
        Finally
            mymtx.ReleaseMutex()
        End Try
        Return config

    End Function
    ''' <summary>
    ''' Polls the live registers at data_ch.port into slot 0 of each ChannelData array under one
    ''' lock hold, then returns data_ch.
    ''' </summary>
    Public Overrides Function GetAllStatus(ByRef data_ch As UiDATA.ChannelData) As Object

        mymtx.WaitOne()

        data_ch.VoltageData(0) = BAToSingle(FDC.RegisterModuleRead(data_ch.port, VOUT), &H0)
        Dim tmpo = BAToSingle(FDC.RegisterModuleRead(data_ch.port, IOUT), &H0)
        ' Negative current readings are clamped, so -0.02 is stored as 0 while 0.35 passes
        ' unchanged.
        If (tmpo < 0.0F) Then
            tmpo = 0
        End If
        data_ch.CurrentData(0) = tmpo

        data_ch.TemperatureData(0) = BAToSingle(FDC.RegisterModuleRead(data_ch.port, TREF), &H0)

        data_ch.TemperatureControllerData(0) = BAToSingle(FDC.RegisterModuleRead(data_ch.port, NTC), &H0)


        data_ch.SetPointData(0) = BAToSingle(FDC.RegisterModuleRead(data_ch.port, VTARGET), &H0)
        data_ch.ReferenceVData(0) = BAToSingle(FDC.RegisterModuleRead(data_ch.port, VREF), &H0)

        data_ch.ComplVData(0) = BAToSingle(FDC.RegisterModuleRead(data_ch.port, VCOMPL), &H0)
        data_ch.ComplIData(0) = BAToSingle(FDC.RegisterModuleRead(data_ch.port, ICOMPL), &H0)
        mymtx.ReleaseMutex()
        Return data_ch

    End Function

    ''' <summary>
    ''' Reads back the VBIAS setpoint register rather than a measurement, and returns the Single
    ''' boxed.
    ''' </summary>
    Public Overrides Function GetBiasVoltageData(port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim output As Single
        output = BAToSingle(FDC.RegisterModuleRead(port, VBIAS), &H0)
        mymtx.ReleaseMutex()

        Return output
    End Function

    ''' <summary>
    ''' Takes the port from data_ch instead of a port argument; after SetHVONOFF(1) this returns
    ''' 1.0.
    ''' </summary>
    Public Overrides Function GetHVOnOffData(ByRef data_ch As UiDATA.ChannelData) As Object
        mymtx.WaitOne()
        Dim output As Single
        output = BAToSingle(FDC.RegisterModuleRead(data_ch.port, HVONOFF), &H0)
        mymtx.ReleaseMutex()
        Return output
    End Function

    ''' <summary>
    ''' Reads IZero, the register that SetToZero writes.
    ''' </summary>
    Public Overrides Function GetIzero(port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim output As Single
        output = BAToSingle(FDC.RegisterModuleRead(port, IZero), &H0)
        mymtx.ReleaseMutex()
        Return output
    End Function


    ''' <summary>
    ''' Each LUT getter reads its register under the lock and returns the Single boxed.
    ''' </summary>
    Public Overrides Function GetLUT_addr(port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim output As Single
        output = BAToSingle(FDC.RegisterModuleRead(port, LUT_addr), &H0)
        mymtx.ReleaseMutex()
        Return output
    End Function

    Public Overrides Function GetLUT_T(port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim output As Single
        output = BAToSingle(FDC.RegisterModuleRead(port, LUT_T), &H0)
        mymtx.ReleaseMutex()
        Return output
    End Function

    Public Overrides Function GetLUT_V(port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim output As Single
        output = BAToSingle(FDC.RegisterModuleRead(port, LUT_V), &H0)
        mymtx.ReleaseMutex()
        Return output
    End Function

    Public Overrides Function GetLUT_n(port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim output As Single
        output = BAToSingle(FDC.RegisterModuleRead(port, LUT_n), &H0)
        mymtx.ReleaseMutex()
        Return output
    End Function

    ''' <summary>
    ''' Returns True without touching the adapter or the lock.
    ''' </summary>
    Public Overrides Function ProbeConnection() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Writes 1.0 to SAVE, the same write that ends a successful CheckDevice.
    ''' </summary>
    Public Overrides Sub SaveOnEeprom(port As Integer, ch_id As Integer, phy_id As Integer)
        mymtx.WaitOne()
        FDC.RegisterModuleWrite(port, SAVE, GetBytesSingle(1))

        mymtx.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Writes 0.0 to the ES register under the lock.
    ''' </summary>
    Public Overrides Sub EmergencyStop(port As Integer, ch_id As Integer, phy_id As Integer)
        mymtx.WaitOne()
        FDC.RegisterModuleWrite(port, ES, GetBytesSingle(0))

        mymtx.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' The lock covers only the register read; the value is stored into config after release and is
    ''' also returned boxed. GetHW, ReadSNCh, ReadPD and GetBaseAddr follow the same pattern.
    ''' </summary>
    Public Overrides Function GetFW(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim v As Single
        v = BAToSingle(FDC.RegisterModuleRead(port, FW), &H0)
        mymtx.ReleaseMutex()
        config.GChannels(ch_id).FirmwareVersion = v
        Return v
    End Function

    Public Overrides Function GetHW(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim v As Single
        v = BAToSingle(FDC.RegisterModuleRead(port, HW), &H0)

        mymtx.ReleaseMutex()
        config.GChannels(ch_id).HardwareVersion = v
        Return v
    End Function

    ''' <summary>
    ''' The SN stored here is the value that SetFullConfiguration and GetAllConfiguration compare
    ''' with 714.
    ''' </summary>
    Public Overrides Function ReadSNCh(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim v As Single
        v = BAToSingle(FDC.RegisterModuleRead(port, SN), &H0)
        mymtx.ReleaseMutex()
        config.GChannels(ch_id).SN = v
        Return v
    End Function

    ''' <summary>
    ''' The PD_CODE register's Single is stored as the channel's Model.
    ''' </summary>
    Public Overrides Function ReadPD(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim v As Single
        v = BAToSingle(FDC.RegisterModuleRead(port, PD_CODE), &H0)
        mymtx.ReleaseMutex()
        config.GChannels(ch_id).Model = v
        Return v
    End Function

    Public Overrides Sub GetDeviceInfo(ByVal device As pTI_Device)
        mymtx.WaitOne()

        mymtx.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Reads the twelve calibration coefficients into CChannels at index ch_id and returns the
    ''' same config object.
    ''' </summary>
    Public Overrides Function ReadCalibration(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        ' Reads the same twelve registers, in the same order, as the calibration part of
        ' GetAllConfiguration, under one lock hold.
        mymtx.WaitOne()

        config.CChannels(ch_id).Vref1.value = BAToSingle(FDC.RegisterModuleRead(port, VREFM2), &H0)
        config.CChannels(ch_id).Vref2.value = BAToSingle(FDC.RegisterModuleRead(port, VREFM), &H0)
        config.CChannels(ch_id).Vref3.value = BAToSingle(FDC.RegisterModuleRead(port, VREFQ), &H0)
        config.CChannels(ch_id).Iref1.value = BAToSingle(FDC.RegisterModuleRead(port, IOUTM2), &H0)
        config.CChannels(ch_id).Iref2.value = BAToSingle(FDC.RegisterModuleRead(port, IOUTM), &H0)
        config.CChannels(ch_id).Iref3.value = BAToSingle(FDC.RegisterModuleRead(port, IOUTQ), &H0)
        config.CChannels(ch_id).V1.value = BAToSingle(FDC.RegisterModuleRead(port, VM2), &H0)
        config.CChannels(ch_id).V2.value = BAToSingle(FDC.RegisterModuleRead(port, VM), &H0)
        config.CChannels(ch_id).V3.value = BAToSingle(FDC.RegisterModuleRead(port, VQ), &H0)
        config.CChannels(ch_id).Vout1.value = BAToSingle(FDC.RegisterModuleRead(port, VOUTM2), &H0)
        config.CChannels(ch_id).Vout2.value = BAToSingle(FDC.RegisterModuleRead(port, VOUTM), &H0)
        config.CChannels(ch_id).Vout3.value = BAToSingle(FDC.RegisterModuleRead(port, VOUTQ), &H0)

        mymtx.ReleaseMutex()
        Return config
    End Function


    ''' <summary>
    ''' The I2Caddress register's Single is stored in i2cBaseAddress; SetI2CBaseAddr writes the same
    ''' register.
    ''' </summary>
    Public Overrides Function GetBaseAddr(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim v As Single
        v = BAToSingle(FDC.RegisterModuleRead(port, I2Caddress), &H0)
        mymtx.ReleaseMutex()
        config.GChannels(ch_id).i2cBaseAddress = v
        Return v
    End Function

    ''' <summary>
    ''' Reads the LED register and returns it boxed; unlike GetFW, it leaves config unchanged.
    ''' </summary>
    Public Overrides Function GetI2CPinStatus(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer) As Object
        mymtx.WaitOne()
        Dim v As Single
        v = BAToSingle(FDC.RegisterModuleRead(port, LED), &H0)
        mymtx.ReleaseMutex()

        Return v
    End Function

End Class
