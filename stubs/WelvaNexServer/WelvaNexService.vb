' Stand-in for the remote instrument server: one service instance serves every session. It
' passes each operation to a local instrument made through WelvaNexFactory (over the control
' program's stand-in); the vector field and the cryostat are plain state.
Imports System.ServiceModel
Imports PelroZo.WelvaNex
Imports PelroZo.WelvaNex.PelroZo.WelvaNexServer
Imports PelroZo.WelvaNex.WelvaNexBase

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class WelvaNexService : Implements IRemoteWelvaNex
    Private Instrument As WelvaNexBase
    Private InstrumentType As WelvaNexType
    ' The field vector, in Cartesian form, and its status; the cryostat code.
    Private FieldX, FieldY, FieldZ As Double, VectorStatus As Integer, Cryostat As Integer

    ' Keeps the instrument a reconnecting client had; makes one when the type is new.
    Public Function SetMultiVuType(ByVal IntrumentType As WelvaNexBaseWelvaNexType) As Integer Implements IRemoteWelvaNex.SetMultiVuType
        If Instrument Is Nothing OrElse InstrumentType <> IntrumentType Then
            Instrument = WelvaNexFactory.GetWelvaNex(IntrumentType, False)
            InstrumentType = IntrumentType
        End If
        Return 0
    End Function

    Public Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer Implements IRemoteWelvaNex.SetField
        Return Instrument.SetField(Field, Rate, Approach, Mode)
    End Function

    Public Function GetField(ByRef Field As Double, ByRef Status As Integer) As Integer Implements IRemoteWelvaNex.GetField
        Return Instrument.GetField(Field, Status)
    End Function

    Public Function SetFieldCartesian(ByVal fieldX As Double, ByVal fieldY As Double, ByVal fieldZ As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer Implements IRemoteWelvaNex.SetFieldCartesian
        Me.FieldX = fieldX
        Me.FieldY = fieldY
        Me.FieldZ = fieldZ
        ' Rate and Approach are ignored in this stub and the vector reads as stable at once,
        ' whereas a real vector magnet would ramp at Rate.
        VectorStatus = If(Mode = FieldMode.Driven, FieldStatus.StableDriven, FieldStatus.StablePersistent)
        Return 0
    End Function

    ' Angles in degrees: theta from the z axis, phi from the x axis in the x-y plane.
    Public Function SetFieldSpherical(ByVal fieldMag As Double, ByVal theta As Double, ByVal phi As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer Implements IRemoteWelvaNex.SetFieldSpherical
        Dim t = theta * Math.PI / 180, p = phi * Math.PI / 180
        Return SetFieldCartesian(fieldMag * Math.Sin(t) * Math.Cos(p), fieldMag * Math.Sin(t) * Math.Sin(p), fieldMag * Math.Cos(t), Rate, Approach, Mode)
    End Function

    Public Function GetFieldCartesian(ByRef fieldX As Double, ByRef fieldY As Double, ByRef fieldZ As Double, ByRef Status As Integer) As Integer Implements IRemoteWelvaNex.GetFieldCartesian
        fieldX = Me.FieldX
        fieldY = Me.FieldY
        fieldZ = Me.FieldZ
        Status = VectorStatus
        Return 0
    End Function

    Public Function GetFieldSpherical(ByRef fieldMag As Double, ByRef theta As Double, ByRef phi As Double, ByRef Status As Integer) As Integer Implements IRemoteWelvaNex.GetFieldSpherical
        fieldMag = Math.Sqrt(FieldX * FieldX + FieldY * FieldY + FieldZ * FieldZ)
        theta = If(fieldMag = 0, 0, Math.Acos(FieldZ / fieldMag) * 180 / Math.PI)
        phi = Math.Atan2(FieldY, FieldX) * 180 / Math.PI
        Status = VectorStatus
        Return 0
    End Function

    Public Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As Integer) As Integer Implements IRemoteWelvaNex.SetTemperature
        Return Instrument.SetTemperature(Temperature, Rate, Approach)
    End Function

    Public Function GetTemperature(ByRef Temperature As Double, ByRef Status As Integer) As Integer Implements IRemoteWelvaNex.GetTemperature
        Return Instrument.GetTemperature(Temperature, Status)
    End Function

    Public Function SetChamber(ByVal Code As Integer) As Integer Implements IRemoteWelvaNex.SetChamber
        Return Instrument.SetChamber(Code)
    End Function

    Public Function GetChamber(ByRef Status As Integer) As Integer Implements IRemoteWelvaNex.GetChamber
        Return Instrument.GetChamber(Status)
    End Function

    Public Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As WelvaNexBasePositionMode) As Integer Implements IRemoteWelvaNex.SetPosition
        Return Instrument.SetPosition(Axis, Position, Speed, Mode)
    End Function

    Public Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As WelvaNexBasePositionStatus) As Integer Implements IRemoteWelvaNex.GetPosition
        Return Instrument.GetPosition(Axis, Position, Status)
    End Function

    ''' <summary>
    ''' Any code is stored and read back at once as the status, whereas a real cryostat passes
    ''' through intermediate states before it reaches the one asked for.
    ''' </summary>
    Public Function SetCryostat(ByVal Code As Integer) As Integer Implements IRemoteWelvaNex.SetCryostat
        Cryostat = Code
        Return 0
    End Function

    Public Function GetCryostat(ByRef Status As Integer) As Integer Implements IRemoteWelvaNex.GetCryostat
        Status = Cryostat
        Return 0
    End Function

    Public Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer Implements IRemoteWelvaNex.GetTemperatureSetpoints
        Return Instrument.GetTemperatureSetpoints(Temperature, Rate, Approach)
    End Function

    Public Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer Implements IRemoteWelvaNex.GetTempLimits
        Return Instrument.GetTempLimits(MinTemp, MaxTemp, MinRate, MaxRate)
    End Function

    Public Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer Implements IRemoteWelvaNex.GetFieldSetpoints
        Return Instrument.GetFieldSetpoints(Field, Rate, Approach, Mode)
    End Function

    Public Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer Implements IRemoteWelvaNex.GetMagnetLimits
        Return Instrument.GetMagnetLimits(MaxField, MinRate, MaxRate)
    End Function

    Public Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean Implements IRemoteWelvaNex.WaitConditionReached
        Return Instrument.WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, WaitForChamber)
    End Function

    ' The value travels as text.
    Public Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As String, ByVal Fast As Boolean) As Integer Implements IRemoteWelvaNex.GetPPMSItem
        Dim value As Double
        Dim ret = Instrument.GetPPMSItem(Channel, value, Fast)
        Result = CStr(value)
        Return ret
    End Function

    Public Function SendPpmsCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer Implements IRemoteWelvaNex.SendPpmsCommand
        Return Instrument.SendPPMSCommand(PpmsCommand, PpmsReply, ErrorReply, Device, timeout)
    End Function

    Public Function ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal valType As PelroZo.WelvaNex.PelroZo.WelvaNexServer.TCanType) As Object Implements IRemoteWelvaNex.ReadSDO
        Try
            Return Instrument.ReadSDO(nodeID, sdIndex, sdSubIndex, valType)
        Catch ex As CANException
            Throw New FaultException(Of CANFault)(New CANFault(), New FaultReason(ex.Message))
        End Try
    End Function
End Class
