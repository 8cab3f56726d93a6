' Keeps the registry of found hardware, the connected devices, each device's channels and the
' subset being polled, then polls that subset once a second and passes each reading to subscribers
' and an optional CSV recorder. A caller registers hardware with EnumerateHardware and connects it
' with ConnectDevice, which expands each device into virtual channels numbered across all devices.
' ConnectVritualChannels then picks channels for polling by full path. The timer started in the
' constructor calls DataTimer, which builds a fresh UiDATA from the polled list, asks each
' channel's PHY object for its readings and raises NewDataAvailable. Per-channel settings live in
' tChannelConfiguration, which GetEmptyConfiguration builds with one entry per polled channel and
' SetConfiguration stores.
Imports System.IO.Ports
Imports Newtonsoft.Json
Imports System.IO
Imports System.Threading


''' <summary>
''' Status, the device lists and the channel lists are read and changed both by caller methods and
''' by DataTimer on a timer thread, and nothing in this class locks around them.
''' </summary>
Public Class NIpTimeInspectorDataProvider
    Dim invC As Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture ' Define the invariant culture.
    ''' <summary>
    ''' Nothing until AcquisitionStart runs with at least one polled channel; each such start
    ''' replaces it.
    ''' </summary>
    Private CurrentAcquisitionState As tAcquisitionStatus
    Private ChannelConfiguration As tChannelConfiguration
    ''' <summary>
    ''' Rebuilt on every DataTimer tick, so it always holds only the latest tick's data.
    ''' </summary>
    Private UDATA As UiDATA
    ''' <summary>
    ''' No SynchronizingObject is set, so Elapsed runs on a thread-pool thread; DataTimer switches
    ''' the timer off while it works.
    ''' </summary>
    Private _timerData As Timers.Timer
    ''' <summary>
    ''' Exists from construction but writes nothing until StartRecording passes it a file name.
    ''' </summary>
    Private RecorderData As New RecorderS

    ''' <summary>
    ''' A setting with its limits and display text. The value is stored as given and nothing here
    ''' clamps it to min and max. As a Structure it is copied on assignment, so editing a copy read
    ''' out of a configuration leaves the configuration unchanged.
    ''' </summary>
    Public Structure niInteger
        Dim value As Integer
        Dim min As Integer
        Dim max As Integer
        Dim default_value As Integer
        Dim units As String
        Dim label As String
        Dim description As String
    End Structure

    ''' <summary>
    ''' Same shape as niInteger with a precision count added; every niDouble built in this file uses
    ''' a precision of 3.
    ''' </summary>
    Public Structure niDouble
        Dim value As Double
        Dim min As Double
        Dim max As Double
        Dim default_value As Double
        Dim precision As Integer
        Dim units As String
        Dim label As String
        Dim description As String
    End Structure
    ''' <summary>
    ''' A Structure too, so the copy-on-assignment rule of niInteger applies here as well.
    ''' </summary>
    Public Structure niBoolean
        Dim value As Boolean
        Dim default_value As Boolean
        Dim label As String
        Dim description As String
    End Structure
    ''' <summary>
    ''' One entry of a list_of_value. Its id equals the integer value of the matching enum member,
    ''' so a chosen id can be cast straight back to that enum.
    ''' </summary>
    Public Class niIcList
        Public id As Integer
        Public description As String
        Public Sub New(_id As Integer, _description As String)
            id = _id
            description = _description
        End Sub
    End Class

    Public Enum pTI_ConnectionBus
        _USB
        _ETHERNET
        _PCIE
        _I2C
    End Enum

    ''' <summary>
    ''' Only _DEVICE_PMI_1_CHANNEL and _DEVICE_PM_I2C get past EnumerateHardware. The two pTI_Device
    ''' constructors each handle a different subset of these models.
    ''' </summary>
    Public Enum pTI_DeviceModel
        _DEVICE_PMI_1_CHANNEL
        _DEVICE_PMI_2_CHANNEL
        _DEVICE_PMI_4_CHANNEL
        _DEVICE_PMI_8_CHANNEL
        _DEVICE_PM_ETH
        _DEVICE_PM_I2C
    End Enum

    Public Enum pTI_ActivationState
        _ACTIVATE
        _DEMO_GRACE
        _DEMO_EXPIRED
    End Enum

    ''' <summary>
    ''' Used both for the provider-wide Status field and for each pTI_Device's own Status.
    ''' </summary>
    Public Enum pTI_BoardStatus
        _DISCONNECTED
        _IDLE_UNCONFIGURED
        _IDLE_CONFIGURED
        _ERROR
        _BUSY
        _RUNNING
    End Enum

    Public Class tAcquisitionStatus
        Enum tAcqStatus
            _IDLE
            _STARTING
            _RUNNING
            _PAUSE
            _STOPPING
            _STOPPED
        End Enum
        Public AcqStatus As tAcqStatus
        Public Progress As Double
        Public TimeS As Double
        Public RealTimeS As Double
        Public DeadTimeS As Double
        Public ICR() As Double
        Public OCR() As Double
        Public DeadTime() As Double
        Public FrameTimeS() As Double
        Public StartTime As Date
        Public EndTime As Date

        ''' <summary>
        ''' channelCount has no type, so it arrives as Object and is converted when used as a bound.
        ''' ReDim takes an upper bound, so each array gets channelCount + 1 elements: 4 channels
        ''' give indexes 0 to 4.
        ''' </summary>
        Public Sub New(channelCount)
            ReDim ICR(channelCount)
            ReDim OCR(channelCount)
            ReDim DeadTime(channelCount)
            ReDim FrameTimeS(channelCount)
        End Sub
    End Class

    ''' <summary>
    ''' Four parallel lists, one entry per channel in the order of the list given to the
    ''' constructor. Index i of GChannels, TChannels, CChannels and FChannels therefore describes
    ''' the same channel.
    ''' </summary>
    Class tChannelConfiguration

        Public Class GeneralConfiguration

            ''' <summary>
            ''' The enum values are set to match the list ids: Analog is 1, Digital 0, Temperature
            ''' 2. The list order is not the enum order, so a position in list_of_value is not the
            ''' enum value.
            ''' </summary>
            Public Class tTI_ChannelMode
                Enum pTI_ChannelMode
                    _ANALOG = 1
                    _DIGITAL = 0
                    _TEMPERATURE = 2
                End Enum
                Public value As pTI_ChannelMode
                Public default_value As pTI_ChannelMode
                Public list_of_value As New List(Of niIcList)
                Public description As String
                Sub New()
                    list_of_value.Add(New niIcList(1, "Analog"))
                    list_of_value.Add(New niIcList(0, "Digital"))
                    list_of_value.Add(New niIcList(2, "Temperature"))

                End Sub
            End Class

            ''' <summary>
            ''' As with the channel mode, list ids equal the enum values (High Range 1, High
            ''' Resolution 0, Automatic 2). The constructor of GeneralConfiguration picks _AUTO as
            ''' the default.
            ''' </summary>
            Public Class tTI_CurrentMode
                Enum pTI_CurrentMode
                    _HIGH_RANGE = 1
                    _HIGH_RES = 0
                    _AUTO = 2
                End Enum
                Public value As pTI_CurrentMode
                Public default_value As pTI_CurrentMode
                Public list_of_value As New List(Of niIcList)
                Public description As String
                Sub New()
                    list_of_value.Add(New niIcList(1, "High Range"))
                    list_of_value.Add(New niIcList(0, "High Resolution"))
                    list_of_value.Add(New niIcList(2, "Automatic"))

                End Sub
            End Class
            Public Model As Integer
            Public SN As Integer
            Public FirmwareVersion As Double
            Public HardwareVersion As Double
            Public i2cBaseAddress As Integer
            Public Mode As tTI_ChannelMode
            Public CurrentMode As tTI_CurrentMode
            Public Enabled As niBoolean
            Public isToBeConfig As niBoolean
            Public Vbias As niDouble
            Public Vmax As niDouble
            Public Imax As niDouble
            Public Imax_Enabled As niBoolean
            Public Izero_Enabled As niBoolean
            Public PID_Enabled As niBoolean
            Public Ramp As niDouble
            Public Name As String
            Public FullPath As String
            Public RecorderEnable As Boolean = False

            ''' <summary>
            ''' Each setting starts with value equal to default_value. Model, SN, the two versions
            ''' and i2cBaseAddress stay zero until a caller fills them.
            ''' </summary>
            Public Sub New(_Name As String, _fullPath As String)
                Name = _Name
                FullPath = _fullPath

                Model = 0
                SN = 0
                FirmwareVersion = 0
                HardwareVersion = 0
                i2cBaseAddress = 0

                Enabled.default_value = True
                Enabled.description = "Enable Channel"
                Enabled.value = Enabled.default_value

                isToBeConfig.default_value = False
                isToBeConfig.description = "All Channel"
                isToBeConfig.value = isToBeConfig.default_value

                Vbias.default_value = 50
                Vbias.value = 50
                Vbias.min = 0
                Vbias.max = 100.0
                Vbias.precision = 3
                Vbias.units = "V"
                Vbias.description = "Output Voltage"

                Vmax.default_value = 80
                Vmax.value = 80
                Vmax.min = 0
                Vmax.max = 100.0
                Vmax.precision = 3
                Vmax.units = "V"
                Vmax.description = "Maximum Voltage"

                Imax.default_value = 10
                Imax.value = 10
                Imax.min = 0
                Imax.max = 10
                Imax.precision = 3
                Imax.units = "mA"
                Imax.description = "Maximum Current"

                Imax_Enabled.default_value = True
                Imax_Enabled.description = "Enable Channel I max"
                Imax_Enabled.value = Imax_Enabled.default_value

                Izero_Enabled.default_value = False
                Izero_Enabled.description = "Enable Current Set to Zero"
                Izero_Enabled.value = Izero_Enabled.default_value

                PID_Enabled.default_value = False
                PID_Enabled.description = "Enable PID"
                PID_Enabled.value = PID_Enabled.default_value

                Ramp.default_value = 5
                Ramp.value = 5
                Ramp.min = 0
                Ramp.max = 10.0
                Ramp.precision = 3
                Ramp.units = "V/s"
                Ramp.description = "Ramp"


                ' Mode and CurrentMode are classes, so they must be created here; the niBoolean
                ' and niDouble fields above are structures and exist without New.
                Mode = New tTI_ChannelMode
                Mode.default_value = tTI_ChannelMode.pTI_ChannelMode._ANALOG
                Mode.value = Mode.default_value
                Mode.description = "Channel operation mode"

                CurrentMode = New tTI_CurrentMode
                CurrentMode.default_value = tTI_CurrentMode.pTI_CurrentMode._AUTO
                CurrentMode.value = CurrentMode.default_value
                CurrentMode.description = "Current operation mode"
            End Sub

        End Class
        Public Class TemperatureConfiguration

            ''' <summary>
            ''' Ids 0 and 1 in list_of_value match the two enum values, in the same order.
            ''' </summary>
            Public Class tTI_FeedbackMode
                Enum pTI_FeedbackMode
                    _SiPMTEMPCOEFF = 0
                    _LUT = 1
                End Enum
                Public value As pTI_FeedbackMode
                Public default_value As pTI_FeedbackMode
                Public list_of_value As New List(Of niIcList)
                Public description As String
                Sub New()
                    list_of_value.Add(New niIcList(0, "SiPM Temperature Coefficient"))
                    list_of_value.Add(New niIcList(1, "Lookup Table"))
                End Sub
            End Class

            Public Mode As tTI_FeedbackMode
            Public LUT_implemented As niBoolean
            Public MaxT_implemented As niBoolean
            Public SensorT_implemented As niBoolean
            Public Peltier_implemented As niBoolean
            Public Calib1 As niDouble
            Public Calib2 As niDouble
            Public SiPMTempCoeff As niDouble
            Public Tref As niDouble
            Public Tlim As niDouble
            Public Tlim_Enabled As niBoolean
            Public TCSetPoint As niDouble
            Public TC_Enabled As niBoolean
            Public Name As String
            Public FullPath As String

            ''' <summary>
            ''' Every feature flag starts off, and the calibration slope and intercept start at
            ''' zero.
            ''' </summary>
            Public Sub New(_Name As String, _fullPath As String)
                Name = _Name
                FullPath = _fullPath

                SensorT_implemented.default_value = False
                SensorT_implemented.description = "Temperature Sensor Connected"
                SensorT_implemented.value = SensorT_implemented.default_value

                Peltier_implemented.default_value = False
                Peltier_implemented.description = "Peltier Controller Connected"
                Peltier_implemented.value = Peltier_implemented.default_value


                LUT_implemented.default_value = False
                LUT_implemented.description = "LUT implemented"
                LUT_implemented.value = LUT_implemented.default_value

                MaxT_implemented.default_value = False
                MaxT_implemented.description = "Max T implemented"
                MaxT_implemented.value = MaxT_implemented.default_value

                Tlim_Enabled.default_value = False
                Tlim_Enabled.description = "Enable Channel T limit"
                Tlim_Enabled.value = Tlim_Enabled.default_value

                TC_Enabled.default_value = False
                TC_Enabled.description = "Enable Channel T Control"
                TC_Enabled.value = TC_Enabled.default_value

                Calib1.default_value = 0
                Calib1.value = 0
                Calib1.min = 0
                Calib1.max = 100.0
                Calib1.precision = 3
                Calib1.units = "°C/V"
                Calib1.description = "Temperature Calibration Angular Coefficient"

                Calib2.default_value = 0
                Calib2.value = 0
                Calib2.min = 0
                Calib2.max = 100.0
                Calib2.precision = 3
                Calib2.units = "°C"
                Calib2.description = "Temperature Calibration Intercept"

                SiPMTempCoeff.default_value = 50
                SiPMTempCoeff.value = 50
                SiPMTempCoeff.min = 0
                SiPMTempCoeff.max = 100.0
                SiPMTempCoeff.precision = 3
                SiPMTempCoeff.units = "mV/°C"
                SiPMTempCoeff.description = "SiPM Temperature Coefficient"

                Tlim.default_value = 25
                Tlim.value = 25
                Tlim.min = 0
                Tlim.max = 100.0
                Tlim.precision = 3
                Tlim.units = "°C"
                Tlim.description = "Temperature Limit"

                TCSetPoint.default_value = 25
                TCSetPoint.value = 25
                TCSetPoint.min = 0
                TCSetPoint.max = 100.0
                TCSetPoint.precision = 3
                TCSetPoint.units = "°C"
                TCSetPoint.description = "Temperature Set Point"


                Mode = New tTI_FeedbackMode
                Mode.default_value = tTI_FeedbackMode.pTI_FeedbackMode._SiPMTEMPCOEFF
                Mode.value = Mode.default_value
                Mode.description = "Channel Temperature Feedback Mmode"
            End Sub

        End Class
        ''' <summary>
        ''' Holds twelve numeric calibration points per channel, each with range 0 to 100, empty
        ''' units and empty descriptions.
        ''' </summary>
        Public Class CalibrationConfiguration

            Public V1 As niDouble
            Public V2 As niDouble
            Public V3 As niDouble
            Public Vout1 As niDouble
            Public Vout2 As niDouble
            Public Vout3 As niDouble
            Public Vref1 As niDouble
            Public Vref2 As niDouble
            Public Vref3 As niDouble
            Public Iref1 As niDouble
            Public Iref2 As niDouble
            Public Iref3 As niDouble
            Public Name As String
            Public FullPath As String
            Public Sub New(_Name As String, _fullPath As String)
                Name = _Name
                FullPath = _fullPath

                V1.default_value = 70
                V1.value = 70
                V1.min = 0
                V1.max = 100.0
                V1.precision = 3
                V1.units = ""
                V1.description = ""

                V2.default_value = 100
                V2.value = 100
                V2.min = 0
                V2.max = 100.0
                V2.precision = 3
                V2.units = ""
                V2.description = ""

                V3.default_value = 50
                V3.value = 50
                V3.min = 0
                V3.max = 100.0
                V3.precision = 3
                V3.units = ""
                V3.description = ""

                Vout1.default_value = 25
                Vout1.value = 25
                Vout1.min = 0
                Vout1.max = 100.0
                Vout1.precision = 3
                Vout1.units = ""
                Vout1.description = ""

                Vout2.default_value = 25
                Vout2.value = 25
                Vout2.min = 0
                Vout2.max = 100.0
                Vout2.precision = 3
                Vout2.units = ""
                Vout2.description = ""


                Vout3.default_value = 50
                Vout3.value = 50
                Vout3.min = 0
                Vout3.max = 100.0
                Vout3.precision = 3
                Vout3.units = ""
                Vout3.description = ""

                Vref1.default_value = 25
                Vref1.value = 25
                Vref1.min = 0
                Vref1.max = 100.0
                Vref1.precision = 3
                Vref1.units = ""
                Vref1.description = ""

                Vref2.default_value = 25
                Vref2.value = 25
                Vref2.min = 0
                Vref2.max = 100.0
                Vref2.precision = 3
                Vref2.units = ""
                Vref2.description = ""


                Vref3.default_value = 50
                Vref3.value = 50
                Vref3.min = 0
                Vref3.max = 100.0
                Vref3.precision = 3
                Vref3.units = ""
                Vref3.description = ""

                Iref1.default_value = 25
                Iref1.value = 25
                Iref1.min = 0
                Iref1.max = 100.0
                Iref1.precision = 3
                Iref1.units = ""
                Iref1.description = ""


                Iref2.default_value = 25
                Iref2.value = 25
                Iref2.min = 0
                Iref2.max = 100.0
                Iref2.precision = 3
                Iref2.units = ""
                Iref2.description = ""

                Iref3.default_value = 50
                Iref3.value = 50
                Iref3.min = 0
                Iref3.max = 100.0
                Iref3.precision = 3
                Iref3.units = ""
                Iref3.description = ""

            End Sub

        End Class
        ''' <summary>
        ''' Four coefficients, each limited to 0 through 1 by its min and max. AlfaVRef and AlfaTRef
        ''' default to 0.
        ''' </summary>
        Public Class FilterConfiguration

            Public FullPath As String
            Public Name As String
            Public AlfaVout As niDouble
            Public AlfaIout As niDouble
            Public AlfaVRef As niDouble
            Public AlfaTRef As niDouble
            Public Sub New(_Name As String, _fullPath As String)
                Name = _Name
                FullPath = _fullPath


                AlfaVout.default_value = 0.84
                AlfaVout.value = 0.84
                AlfaVout.min = 0
                AlfaVout.max = 1
                AlfaVout.precision = 3
                AlfaVout.units = ""
                AlfaVout.description = ""


                AlfaIout.default_value = 0.3
                AlfaIout.value = 0.3
                AlfaIout.min = 0
                AlfaIout.max = 1
                AlfaIout.precision = 3
                AlfaIout.units = ""
                AlfaIout.description = ""

                AlfaVRef.default_value = 0
                AlfaVRef.value = 0
                AlfaVRef.min = 0
                AlfaVRef.max = 1
                AlfaVRef.precision = 3
                AlfaVRef.units = ""
                AlfaVRef.description = ""

                AlfaTRef.default_value = 0
                AlfaTRef.value = 0
                AlfaTRef.min = 0
                AlfaTRef.max = 1
                AlfaTRef.precision = 3
                AlfaTRef.units = ""
                AlfaTRef.description = ""

            End Sub
        End Class

        Public GChannels As New List(Of GeneralConfiguration)
        Public TChannels As New List(Of TemperatureConfiguration)
        Public CChannels As New List(Of CalibrationConfiguration)
        Public FChannels As New List(Of FilterConfiguration)

        Public isAll As New niBoolean
        ''' <summary>
        ''' Name and fullPath are copied from each Channel, so entries can be matched back to the
        ''' polled channels by path. An empty list gives four empty lists.
        ''' </summary>
        Public Sub New(virtualChannels As List(Of Channel))
            isAll.default_value = False
            isAll.description = "All Channel"
            isAll.value = isAll.default_value
            For Each c As Channel In virtualChannels
                GChannels.Add(New GeneralConfiguration(c.Name, c.fullPath))
                TChannels.Add(New TemperatureConfiguration(c.Name, c.fullPath))
                CChannels.Add(New CalibrationConfiguration(c.Name, c.fullPath))
                FChannels.Add(New FilterConfiguration(c.Name, c.fullPath))
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Holds the result of the last call that set it, not a combined state of all devices.
    ''' RemoveDevice sets _DISCONNECTED even while other devices stay connected.
    ''' </summary>
    Private Status As pTI_BoardStatus
    ''' <summary>
    ''' Devices passed to ConnectDevice, with at most one per fullPath.
    ''' </summary>
    Public ConnectedDevices As List(Of pTI_Device)
    ''' <summary>
    ''' Registry filled by EnumerateHardware. It is separate from ConnectedDevices, and a device can
    ''' be in one list without the other.
    ''' </summary>
    Private deviceList As New List(Of pTI_Device)
    ''' <summary>
    ''' Channels being polled. Each entry is a new Channel copied from VirtualChannels with its own
    ''' id and name.
    ''' </summary>
    Private ConnectedVirtualChannels As New List(Of Channel)
    ''' <summary>
    ''' Every channel of every connected device, with ids and names that continue across devices.
    ''' </summary>
    Private VirtualChannels As New List(Of Channel)

    ''' <summary>
    ''' Polling starts here, before any device exists. With no polled channels each tick builds an
    ''' empty UDATA and stops there.
    ''' </summary>
    Public Sub New()

        Status = pTI_BoardStatus._DISCONNECTED
        ChannelConfiguration = Nothing
        ConnectedDevices = New List(Of pTI_Device)
        _timerData = New Timers.Timer(1000)
        AddHandler _timerData.Elapsed, AddressOf DataTimer
        _timerData.Start()
        Status = pTI_BoardStatus._RUNNING

    End Sub

    ''' <summary>
    ''' The parameters have no types, so they are Object and the model comparisons are late bound.
    ''' Other models are dropped without notice, and the same hardware reported twice is added
    ''' twice.
    ''' </summary>
    Public Sub EnumerateHardware(name, model, model_name, address, serial_number, port, nch)

        If model = pTI_DeviceModel._DEVICE_PMI_1_CHANNEL Then
            Dim tmp_dev As New pTI_Device(name, model, model_name, address, serial_number, port.ToString, nch)
            deviceList.Add(tmp_dev)
        End If

        If model = pTI_DeviceModel._DEVICE_PM_I2C Then
            Dim tmp_dev As New pTI_Device(name, model, model_name, address, serial_number, port.ToString, nch)
            deviceList.Add(tmp_dev)
        End If

    End Sub

    ''' <summary>
    ''' Empties only the registry. Connected devices and their channels are left as they are.
    ''' </summary>
    Public Sub ClearHardware()

        deviceList.Clear()

    End Sub

    ''' <summary>
    ''' Returns the internal list itself, so a caller that changes the result changes the registry.
    ''' </summary>
    Public Function ListHardware() As List(Of pTI_Device)
        Return (deviceList)
    End Function

    ''' <summary>
    ''' Duplicates are detected by fullPath only, not by object identity.
    ''' </summary>
    Public Sub ConnectDevice(ByRef device As pTI_Device)

        ' Check if device is already connected
        For Each d In ConnectedDevices
            If d.fullPath = device.fullPath Then
                ' Device is already connected. Forget about this.
                Return
            End If
        Next

        ' Connect throws when the device's Status is not _DISCONNECTED. It runs before any list
        ' changes, so a failure leaves ConnectedDevices and VirtualChannels untouched.
        device.Connect()
        ConnectedDevices.Add(device)
        CreateDeviceVirtualChannels(device)
        Status = pTI_BoardStatus._IDLE_UNCONFIGURED

    End Sub

    ''' <summary>
    ''' Finds the device by fullPath, but the steps after that act on the object passed in.
    ''' </summary>
    Public Sub RemoveDevice(device As pTI_Device)
        ' Check if device is already disconnected
        Dim error_flag As Boolean = True

        For Each d In ConnectedDevices
            If d.fullPath = device.fullPath Then
                ' Device present in list. Disconnect it.
                error_flag = False
                Exit For
            End If
        Next

        If Not error_flag Then
            device.Disconnect()

            Dim remove_list_id As New List(Of Integer)

            ' Indexes are collected first and removed back to front, which keeps the lower indexes
            ' valid. For indexes 1 and 3, removing 3 first leaves 1 in place; removing 1 first
            ' would shift the old element 3 down to 2.
            For i = 0 To VirtualChannels.Count - 1
                If VirtualChannels(i).device.fullPath = device.fullPath Then
                    remove_list_id.Add(i)
                End If
            Next

            For j = (remove_list_id.Count - 1) To 0 Step -1
                VirtualChannels.RemoveAt(remove_list_id(j))

            Next
            ' List.Remove compares by reference because pTI_Device does not override Equals, so
            ' only the instance that was connected is removed. ConnectedVirtualChannels is not
            ' touched here.
            ConnectedDevices.Remove(device)
            deviceList.Remove(device)

            Status = pTI_BoardStatus._DISCONNECTED
        Else
            ' Device not present among connected devices
        End If

    End Sub

    ''' <summary>
    ''' A Function with no return type or Return gives back Nothing. The counter continues from the
    ''' channels already present: with 2 present, a 4-channel device gets ids 2 to 5 and names CH3
    ''' to CH6. After removals the count shrinks, so a later device can get names that are still in
    ''' use.
    ''' </summary>
    Public Function CreateDeviceVirtualChannels(device As pTI_Device)

        Dim counter As Integer = VirtualChannels.Count
        For Each c In device.channels
            VirtualChannels.Add(New Channel(counter, c.fullPath, "CH" + (counter + 1).ToString, c.Model, c.port_name, c.SN_name, device, c.phy_id))
            counter += 1
        Next

    End Function

    Public Function ConnectVritualChannels(connected_ch As List(Of String)) As List(Of Channel)
        ' The counter starts at zero on every call, so ids and names restart at CH1 each time,
        ' even when earlier calls already added channels with those names. Returns the running
        ' channels, as EnumerateConnectedChannels does.
        Dim counter As Integer = 0

        ' Paths that match no virtual channel are skipped without notice. A path listed twice is
        ' added once, because on the second pass it is already in the polled list.
        For Each c In connected_ch
            For Each v_c In VirtualChannels
                If v_c.fullPath = c Then
                    ' Now check if channel is present in list of running channels
                    Dim is_present As Boolean = False

                    ' Scans the whole polled list with no early exit; the flag only needs one
                    ' match.
                    For Each cc In ConnectedVirtualChannels
                        If cc.fullPath = c Then
                            is_present = True
                        End If
                    Next

                    If Not is_present Then
                        ' This channel is not present in the list of available channels. Add it.
                        ConnectedVirtualChannels.Add(New Channel(counter, v_c.fullPath, "CH" + (counter + 1).ToString, v_c.Model, v_c.port_name, v_c.SN_name, v_c.device, v_c.phy_id))
                        counter += 1
                    End If
                End If
            Next
        Next
        Return (ConnectedVirtualChannels)

    End Function

    ''' <summary>
    ''' Matches are collected and removed in a second loop, because removing from
    ''' ConnectedVirtualChannels inside a For Each over it would throw InvalidOperationException.
    ''' Returns Nothing.
    ''' </summary>
    Public Function RemoveVritualChannels(connected_ch As List(Of String))
        Dim to_remove As New List(Of Channel)

        For Each c In connected_ch
            For Each v_c In ConnectedVirtualChannels
                If v_c.fullPath = c Then
                    to_remove.Add(v_c)
                End If
            Next
        Next
        For Each t In to_remove
            ConnectedVirtualChannels.Remove(t)
        Next
    End Function

    ''' <summary>
    ''' Returns a new list, so adding or removing entries in it does not change VirtualChannels. The
    ''' Channel objects inside are shared, though.
    ''' </summary>
    Public Function EnumerateChannels() As List(Of Channel)
        Dim ch_available As New List(Of Channel)

        ch_available.Clear()
        For Each d In VirtualChannels
            ch_available.Add(d)
        Next
        Return (ch_available)

    End Function

    Public Function EnumerateConnectedChannels() As List(Of Channel)
        ' Returns the internal ConnectedVirtualChannels list itself, the running channels. A caller
        ' that changes it changes what DataTimer polls and what StartRecording writes.
        Return (ConnectedVirtualChannels)

    End Function

    ''' <summary>
    ''' With no polled channels only the local flag is set: the state is not replaced and no event
    ''' is raised.
    ''' </summary>
    Public Sub AcquisitionStart(data_type As UiDATA.tDataContainer)
        Dim Chs As List(Of Channel)
        Dim error_flag As Boolean

        Chs = EnumerateConnectedChannels()
        If Chs.Count = 0 Then
            error_flag = True
        Else
            ' tAcquisitionStatus sizes its arrays to Count + 1 elements.
            CurrentAcquisitionState = New tAcquisitionStatus(Chs.Count)
            CurrentAcquisitionState.AcqStatus = tAcquisitionStatus.tAcqStatus._RUNNING
            CurrentAcquisitionState.StartTime = Now
            ' The timer has run since construction; Start only sets Enabled to True.
            _timerData.Start()
            RaiseEvent AcquisitionStatusChanged(CurrentAcquisitionState)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the caller's object by reference, so later edits by the caller show through
    ''' GetConfiguration.
    ''' </summary>
    Public Sub SetConfiguration(_GeneralConfiguration As tChannelConfiguration)

        ChannelConfiguration = _GeneralConfiguration
        Status = pTI_BoardStatus._IDLE_CONFIGURED

    End Sub

    Public Function GetConfiguration() As tChannelConfiguration


        Return (ChannelConfiguration)

    End Function

    ''' <summary>
    ''' Covers only the channels polled at this moment; channels added later have no entry.
    ''' </summary>
    Public Function GetEmptyConfiguration() As tChannelConfiguration

        Dim channellist As List(Of Channel) = EnumerateConnectedChannels()
        Dim conf As New tChannelConfiguration(channellist)

        Return (conf)

    End Function

    ''' <summary>
    ''' Uses the polled list at the time of the call to write the header; later changes to that list
    ''' do not rewrite it.
    ''' </summary>
    Public Sub StartRecording(filename As String)
        RecorderData.Start(filename, EnumerateConnectedChannels())

    End Sub
    Public Sub StopRecording()

        RecorderData.StopData()

    End Sub
    Private Class RecorderS
        Private enable As Boolean
        Private FileN As String

        ''' <summary>
        ''' Writes ten columns per channel and ends the line with "datetime". For CH1 the columns
        ''' run from "Vset[CH1], " to "TC[CH1],". AppendAllText creates the file if it is missing
        ''' and keeps existing content, so a second Start adds a second header line.
        ''' </summary>
        Public Sub Start(filename As String, lc As List(Of Channel))

            FileN = filename
            For Each c As Channel In lc
                IO.File.AppendAllText(FileN, "Vset[" & c.Name & "], " &
                                      "Vout[" & c.Name & "], " &
                                      "ON_OFF[" & c.Name & "], " &
                                      "Vsetpoint[" & c.Name & "], " &
                                      "Iout[" & c.Name & "], " &
                                      "Vref[" & c.Name & "], " &
                                      "T[" & c.Name & "], " &
                                      "IC[" & c.Name & "], " &
                                      "VC[" & c.Name & "], " &
                                      "TC[" & c.Name & "],")
            Next
            IO.File.AppendAllText(FileN, "datetime" & vbCrLf)
            ' Enabled only after the header is written, so a tick on the timer thread cannot put a
            ' data row before the header.
            enable = True
        End Sub
        ''' <summary>
        ''' Runs on the timer thread from DataTimer, once per tick that has read data.
        ''' </summary>
        Public Sub PostData(UDATA As UiDATA)
            If enable Then
                For Each x In UDATA.Channels
                    ' Values follow the header's column order for each channel, separated by
                    ' commas as the header is. The first value is read from the device at write
                    ' time, so it is a separate reading from the UDATA values. Rows line up with
                    ' the header only while the channel list matches the one passed to Start.
                    IO.File.AppendAllText(FileN,
                                        x.device.PHY.GetBiasVoltageData(x.port.ToString(), x.ch_phy_id, x.ch_phy_id) & ", " &
                                        x.VoltageData(0) & ", " &
                                        x.HVOnOffData(0) & ", " &
                                        x.SetPointData(0) & ", " &
                                        x.CurrentData(0) & ", " &
                                        x.ReferenceVData(0) & ", " &
                                        x.TemperatureData(0) & ", " &
                                        x.ComplIData(0) & ", " &
                                        x.ComplVData(0) & ", " &
                                        x.TemperatureControllerData(0) & ", ")

                Next
                ' One clock reading, its milliseconds padded to three digits (5 ms writes ".005").
                ' Now.ToString follows the current culture.
                Dim stamp As Date = Now
                IO.File.AppendAllText(FileN, stamp.ToString & "." & stamp.Millisecond.ToString("000") & vbCrLf)
            End If
        End Sub
        ''' <summary>
        ''' Later ticks write nothing. Each AppendAllText opens and closes the file, so there is no
        ''' handle left to close.
        ''' </summary>
        Public Sub StopData()
            enable = False
        End Sub
    End Class

    ''' <summary>
    ''' fullPath is the key that every lookup in this class compares. id and Name are only position
    ''' labels and are renumbered when copied.
    ''' </summary>
    Public Class Channel
        Public id As Integer
        Public fullPath As String
        Public Name As String
        Public device As pTI_Device
        Public phy_id As Integer
        Public port_name As String
        Public SN_name As String
        Public Model As String

        Public Sub New(id As Integer, fullpath As String, name As String, model As String, port_name As String, SN_name As String, device As pTI_Device, phy_id As Integer)
            Me.id = id
            Me.fullPath = fullpath
            Me.Name = name
            Me.device = device
            Me.port_name = port_name
            Me.phy_id = phy_id
            Me.SN_name = SN_name
            Me.Model = model
        End Sub

    End Class

    Public Class pTI_Device

        Public Name As String
        Public Description As String
        Public DeviceClass As pTI_DeviceModel
        Public channels As List(Of Channel)
        Public SerialNumber As String
        Public fullPath As String
        Public connectionBus As pTI_ConnectionBus
        Public ipAddress As String
        Public port As String
        Public ports() As String
        Public SNs() As String
        Public Status As pTI_BoardStatus
        Public Lastconfig As tChannelConfiguration
        Public PHY As PHYclass
        Public number_of_channels As Integer

        ''' <summary>
        ''' Builds nch channels that all share the device's port and serial number. With address
        ''' "COM3" and nch 2 the paths are "COM3\\CH0" and "COM3\\CH1"; VB strings have no escapes,
        ''' so both backslashes stay. The names are CH1 and CH2 and the physical ids 0 and 1.
        ''' </summary>
        Sub New(Name As String, DeviceClass As pTI_DeviceModel, model As String, address As String, SerialNumber As String, port As String, nch As Integer)
            Me.Name = Name
            Me.fullPath = address
            Me.SerialNumber = SerialNumber
            Me.channels = New List(Of Channel)
            Me.channels.Clear()
            Me.port = port
            Me.DeviceClass = DeviceClass
            Me.number_of_channels = nch

            ' Models not listed leave PHY as Nothing and connectionBus at its zero value, _USB.
            Select Case DeviceClass
                Case pTI_DeviceModel._DEVICE_PMI_1_CHANNEL
                    Me.PHY = New NIPM12Device
                    Me.connectionBus = pTI_ConnectionBus._USB

                Case pTI_DeviceModel._DEVICE_PM_ETH
                    Me.PHY = New EthPM_Multichannel
                    Me.connectionBus = pTI_ConnectionBus._ETHERNET

                Case pTI_DeviceModel._DEVICE_PM_I2C
                    Me.PHY = New FTDI_I2C_Device
                    Me.connectionBus = pTI_ConnectionBus._I2C
            End Select

            For i = 0 To Me.number_of_channels - 1
                Me.channels.Add(New Channel(i, Me.fullPath + "\\CH" + i.ToString, "CH" + (i + 1).ToString, model, Me.port, Me.SerialNumber, Me, i))
            Next

            Me.Status = pTI_BoardStatus._DISCONNECTED

        End Sub

        ''' <summary>
        ''' Builds one channel per entry, each with its own model, port and serial. The models,
        ''' SN_list and port_list lists must have at least as many entries as the channel count, or
        ''' indexing throws. The port field is not set here; channels get ports from port_list.
        ''' </summary>
        Sub New(Name As String, DeviceClass As pTI_DeviceModel, models As List(Of String), address As String, SerialNumber As String, SN_list As List(Of String), port_list As List(Of String))
            Me.Name = Name
            Me.fullPath = address
            Me.SerialNumber = SerialNumber
            Me.channels = New List(Of Channel)
            Me.DeviceClass = DeviceClass
            Me.channels.Clear()
            Me.ports = port_list.ToArray
            Me.SNs = SN_list.ToArray
            ' This local hides the field of the same name, so Me.number_of_channels stays 0 for
            ' devices built here.
            Dim number_of_channels As Integer = 0

            ' Only _DEVICE_PM_I2C creates a PHY and sets connectionBus, and its channel count
            ' comes from port_list. Any model not listed gets zero channels.
            Select Case DeviceClass
                Case pTI_DeviceModel._DEVICE_PMI_2_CHANNEL
                    number_of_channels = 2
                Case pTI_DeviceModel._DEVICE_PMI_4_CHANNEL
                    number_of_channels = 4
                Case pTI_DeviceModel._DEVICE_PMI_8_CHANNEL
                    number_of_channels = 8
                Case pTI_DeviceModel._DEVICE_PM_I2C
                    Me.PHY = New FTDI_I2C_Device
                    number_of_channels = port_list.Count
                    Me.connectionBus = pTI_ConnectionBus._I2C
            End Select


            For i = 0 To number_of_channels - 1
                ' Channel paths here are built from SerialNumber, not from the address held in
                ' fullPath.
                Me.channels.Add(New Channel(i, Me.SerialNumber + "\\CH" + i.ToString, "CH" + (i + 1).ToString, models(i), Me.ports(i), Me.SNs(i), Me, i))
            Next

            Me.Status = pTI_BoardStatus._DISCONNECTED

        End Sub

        ''' <summary>
        ''' Changes only Status; nothing is sent to the hardware here.
        ''' </summary>
        Public Sub Connect()
            If Not (Me.Status = pTI_BoardStatus._DISCONNECTED) Then
                Throw New Exception("Device Already Connected")
            Else
                Me.Status = pTI_BoardStatus._IDLE_UNCONFIGURED
            End If

        End Sub

        ''' <summary>
        ''' Only resets Status; PHY is not touched.
        ''' </summary>
        Public Sub Disconnect()

            Me.Status = pTI_BoardStatus._DISCONNECTED

        End Sub

        ''' <summary>
        ''' Sets Status without the check Connect makes, so it works from any state.
        ''' </summary>
        Public Sub Reconnect()
            Me.Status = pTI_BoardStatus._IDLE_UNCONFIGURED

        End Sub

        Public Sub Reboot()

        End Sub

        ''' <summary>
        ''' Untyped, so it returns Object. A device whose constructor left PHY as Nothing throws
        ''' NullReferenceException here.
        ''' </summary>
        Public Function ProbeConnection()
            Return PHY.ProbeConnection
        End Function

    End Class

    Public Class UiDATA
        Public Enum tDataContainer
            VOLTAGE
            CURRENT
            TEMPERATURE
            SET_POINT
            STATUS
            REF_V
        End Enum

        Public Class ChannelData
            Public ChannelName As String
            Public VoltageData() As Double
            Public CurrentData() As Double
            Public TemperatureData() As Double
            Public TemperatureControllerData() As Double
            Public SetPointData() As Double
            Public HVOnOffData() As Integer
            Public ReferenceVData() As Double
            Public ComplVData() As Integer
            Public ComplIData() As Integer
            Public fullpath As String
            Public port As String
            Public device As pTI_Device
            Public DataType As tDataContainer
            Public ch_phy_id As Integer
        End Class


        Public Channels() As ChannelData
        Private _iDataType As tDataContainer

        ''' <summary>
        ''' With an empty channel list, ReDim Channels(0 To -1) gives an empty array. binCount sets
        ''' the length of every data array; DataTimer passes 1, so each array holds one reading.
        ''' </summary>
        Sub New(channel_list As List(Of Channel), DataType As tDataContainer, multispectraCount As Integer, binCount As Integer)


            ReDim Channels(0 To channel_list.Count - 1)

            For ich As Integer = 0 To channel_list.Count - 1
                Channels(ich) = New ChannelData
                ReDim Channels(ich).VoltageData(0 To binCount - 1)
                ReDim Channels(ich).CurrentData(0 To binCount - 1)
                ReDim Channels(ich).TemperatureData(0 To binCount - 1)
                ReDim Channels(ich).SetPointData(0 To binCount - 1)
                ReDim Channels(ich).HVOnOffData(0 To binCount - 1)
                ReDim Channels(ich).ReferenceVData(0 To binCount - 1)
                ReDim Channels(ich).ComplVData(0 To binCount - 1)
                ReDim Channels(ich).ComplIData(0 To binCount - 1)
                ReDim Channels(ich).TemperatureControllerData(0 To binCount - 1)

                Channels(ich).ChannelName = channel_list(ich).Name
                Channels(ich).ch_phy_id = channel_list(ich).phy_id
                Channels(ich).fullpath = channel_list(ich).fullPath
                Channels(ich).port = channel_list(ich).port_name
                Channels(ich).device = channel_list(ich).device

            Next

        End Sub

        ''' <summary>
        ''' Each loop stops at upper bound minus one. With the one-element arrays DataTimer builds,
        ''' the bound is 0, so the loops run zero times and the zeros left by ReDim stay in place.
        ''' </summary>
        Public Sub CleanupData()

            For Each C In Channels

                For i_h = 0 To C.VoltageData.GetUpperBound(0) - 1
                    C.VoltageData(i_h) = 0
                Next
                For i_h = 0 To C.CurrentData.GetUpperBound(0) - 1
                    C.CurrentData(i_h) = 0
                Next
                For i_h = 0 To C.TemperatureData.GetUpperBound(0) - 1
                    C.TemperatureData(i_h) = 0
                Next
                For i_h = 0 To C.SetPointData.GetUpperBound(0) - 1
                    C.SetPointData(i_h) = 0
                Next

            Next

        End Sub

    End Class


    ''' <summary>
    ''' One polling pass. Each channel is read in turn, a timed-out device's channels are dropped
    ''' from polling, and the channels read are sent on.
    ''' </summary>
    Public Sub DataTimer(sender As Object, e As EventArgs)
        Dim multi As Integer = 0

        ' Switched off first so a slow pass cannot overlap the next Elapsed on another thread.
        ' Setting Enabled back to True at the end restarts the 1000 ms interval.
        _timerData.Enabled = False


        ' Built from the polled list as it stands now. Channels removed during this pass still
        ' appear in this tick's arrays until the Except below.
        UDATA = New UiDATA(EnumerateConnectedChannels, UiDATA.tDataContainer.CURRENT, 1, 1)

        UDATA.CleanupData()
        ' A channel whose reading fails stays in unread and is left out of this tick's data.
        Dim unread As New List(Of UiDATA.ChannelData)(UDATA.Channels)

        For Each c In UDATA.Channels

            Try

                ' VB allows the loop variable to be reassigned, and the next line writes into the
                ' returned object. unread.Remove compares by reference, so the entry leaves unread
                ' only if GetAllStatus returns the same object held in UDATA.Channels.
                c = c.device.PHY.GetAllStatus(c)
                c.HVOnOffData(multi) = c.device.PHY.GetHVOnOffData(c)
                unread.Remove(c)
            Catch ex As Exception
                ' A "Timeout" drops every channel of that device from polling from the next tick
                ' on. The device stays in ConnectedDevices and its channels stay in
                ' VirtualChannels. Any other exception only leaves this channel out of this tick.
                If ex.Message = "Timeout" Then
                    ' Remove channels from device.
                    Dim fullpaths As New List(Of String)
                    ' Device channel paths match the polled copies, since ConnectVritualChannels
                    ' copies fullPath unchanged from VirtualChannels, which copies it from the
                    ' device.
                    For Each cc In c.device.channels
                        fullpaths.Add(cc.fullPath)
                    Next
                    Me.RemoveVritualChannels(fullpaths)
                    Me.EnumerateConnectedChannels()
                End If
            End Try
        Next
        ' Except uses default reference equality and also drops repeated entries, keeping the
        ' order of the first ones.
        UDATA.Channels = UDATA.Channels.Except(unread).ToArray()

        ' With no channels, or none read, the array is empty. Neither the recorder nor
        ' subscribers hear from such a tick.
        If UDATA.Channels.Length > 0 Then
            ' The row is written before subscribers are told. Both run on the timer thread, so a
            ' handler that touches UI controls has to marshal to the UI thread.
            RecorderData.PostData(UDATA)
            RaiseEvent NewDataAvailable(UDATA)
        End If
        _timerData.Enabled = True

    End Sub


    ''' <summary>
    ''' Sets 115200 baud, 8 data bits, no parity and one stop bit, plus the port name. The port is
    ''' not opened here.
    ''' </summary>
    Public Sub comportConfig(comport As SerialPort, port_name As String)

        comport.BaudRate = 115200
        comport.DataBits = 8
        comport.StopBits = StopBits.One
        comport.Parity = Parity.None
        comport.PortName = port_name


    End Sub

    Public Event ConnectFailed(Reason As Integer)
    Public Event NewDeviceConnected(ByVal newDevice As pTI_Device)
    Public Event DeviceConnected(ByVal newDevice As pTI_Device)
    ''' <summary>
    ''' Raised by AcquisitionStart on the caller's thread.
    ''' </summary>
    Public Event AcquisitionStatusChanged(ByVal AcqStatus As tAcquisitionStatus)
    ''' <summary>
    ''' Raised by DataTimer on a thread-pool thread, and only for ticks that read at least one
    ''' channel.
    ''' </summary>
    Public Event NewDataAvailable(ByVal datavector As UiDATA)

End Class
