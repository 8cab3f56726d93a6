' Abstract contract that every physical-layer device driver must implement, with no behaviour of
' its own. A caller first opens a link with ConnectDevice and can check it with ProbeConnection.
' It then writes settings through the Set members, reads them back through the Get and Read
' members, and uses the System members to persist settings or stop the device. Most members
' address a target by the triple port, ch_id and phy_id. Functions declared without an As clause
' return Object, so each implementation decides what value comes back and callers must cast it.
Imports EvviTia

Public MustInherit Class PHYclass
  ''' <summary>
  ''' Plain value type; copies made on assignment do not change the original.
  ''' </summary>
  Public Structure DeviceConfiguration
    Public HVON As Boolean
    Public Mode As ControlMode
  End Structure
  ''' <summary>
  ''' Snapshot of readings as Doubles plus two Boolean flags; nothing in this class fills or reads
  ''' it.
  ''' </summary>
  Public Structure DeviceStatus
    Public HVONOFF As Boolean
    Public Vin As Double
    Public Vout As Double
    Public Iout As Double
    Public Vref As Double
    Public Tref As Double
    Public Vtarget As Double
    Public Vcompl As Boolean
    Public Icompl As Boolean
  End Structure
  ''' <summary>
  ''' CONNECTION_NONE is the first member and so has the default value 0, which an uninitialised
  ''' ConnectMode also takes.
  ''' </summary>
  Public Enum ConnectMode
    CONNECTION_NONE
    SERIAL_DIRECT
    USB
    LAN
    I2C
  End Enum

  ''' <summary>
  ''' ANALOG is 0 and the default for a new DeviceConfiguration.Mode.
  ''' </summary>
  Public Enum ControlMode
    ANALOG
    DIGITAL
    TEMPERATURE
  End Enum
#Region "Connection Control"


  ''' <summary>
  ''' param is a free-form string, so its expected format for each ConnectMode is set only by the
  ''' implementing class.
  ''' </summary>
  Public MustOverride Function ConnectDevice(ConnectionMode As ConnectMode, param As String)

  Public MustOverride Function DisconnectDevice()

  ''' <summary>
  ''' The only connection member with a declared type, so callers get a Boolean without casting.
  ''' </summary>
  Public MustOverride Function ProbeConnection() As Boolean
#End Region

#Region "SetConfiguration"

  Public MustOverride Sub CheckDevice(port As Integer)
  ''' <summary>
  ''' These three setters share one signature, so an implementation decides which fields of config
  ''' each one sends.
  ''' </summary>
  Public MustOverride Sub SetFullConfiguration(config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Sub SetCalibConfiguration(config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Sub SetMainConfiguration(config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
  ''' <summary>
  ''' Every value, including a mode or a LUT address, passes as Double, so an implementation must
  ''' convert it to whatever the device expects.
  ''' </summary>
  Public MustOverride Function SetMode(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Function SetBias(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Function SetVCompl(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Function SetICompl(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Function SetTCompl(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Function SetSiPMTC(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Function SetLUT_addr(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Function SetLUT_T(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Function SetLUT_V(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Function SetLUT_n(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)

  Public MustOverride Sub SetToZero(v As Double, port As Integer, ch_id As Integer, phy_id As Integer)
  ''' <summary>
  ''' Unlike the Function setters above, these Subs take an Integer value and return nothing.
  ''' </summary>
  Public MustOverride Sub SetHVONOFF(v As Integer, port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Sub SetI2CBaseAddr(v As Integer, port As Integer, ch_id As Integer, phy_id As Integer)

#End Region


#Region "Get Configuration"


  ''' <summary>
  ''' config is ByRef, so an implementation can write the values it reads directly into the caller's
  ''' structure.
  ''' </summary>
  Public MustOverride Function GetAllConfiguration(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)

  ''' <summary>
  ''' Takes no port, ch_id or phy_id, so any addressing must come from data_ch or from the
  ''' implementation itself.
  ''' </summary>
  Public MustOverride Function GetAllStatus(ByRef data_ch As UiDATA.ChannelData)

  Public MustOverride Function GetBiasVoltageData(port As Integer, ch_id As Integer, phy_id As Integer)

  Public MustOverride Function GetHVOnOffData(ByRef data_ch As UiDATA.ChannelData)

  Public MustOverride Function GetIzero(port As Integer, ch_id As Integer, phy_id As Integer)
  ' read the entire calibration table from flahsData and fts the parabole for each temeprature
  ' return the coeff of the parabola fitting
  Public MustOverride Function ReadCalibration(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)

  Public MustOverride Sub GetDeviceInfo(device As pTI_Device)

  ' get the main firmware version
  Public MustOverride Function GetFW(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)

  Public MustOverride Function GetHW(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
  ' Read Serial number of Channel
  Public MustOverride Function ReadSNCh(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
  ' Read tha PD model
  Public MustOverride Function ReadPD(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
  ' read base addr fro chip on looka-through topoolgy
  Public MustOverride Function GetBaseAddr(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
  ' read i2c status
  Public MustOverride Function GetI2CPinStatus(ByRef config As tChannelConfiguration, port As Integer, ch_id As Integer, phy_id As Integer)
#End Region


#Region "System"
  ''' <summary>
  ''' Like the rest of the class, these define only the call shape; what the device does is left to
  ''' the implementation.
  ''' </summary>
  Public MustOverride Sub SaveOnEeprom(port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Sub EmergencyStop(port As Integer, ch_id As Integer, phy_id As Integer)

#End Region


#Region "Lut Configuration"

  ''' <summary>
  ''' Readers matching SetLUT_addr, SetLUT_T, SetLUT_V and SetLUT_n, returning Object without a
  ''' value argument.
  ''' </summary>
  Public MustOverride Function GetLUT_addr(port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Function GetLUT_T(port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Function GetLUT_V(port As Integer, ch_id As Integer, phy_id As Integer)
  Public MustOverride Function GetLUT_n(port As Integer, ch_id As Integer, phy_id As Integer)


#End Region

End Class
